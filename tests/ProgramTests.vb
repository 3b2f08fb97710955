''' <summary>
''' Runs the built program as its users do, dotnet ArpScan.dll [range], and reads what it prints.
''' </summary>
Public Class ProgramTests

    Private Shared Function Run(ByVal Range As String) As String
        Dim Start As New ProcessStartInfo("dotnet", IO.Path.Combine(AppContext.BaseDirectory, "ArpScan.dll") & " " & Range)
        Start.RedirectStandardOutput = True
        Using Program As Process = Process.Start(Start)
            Dim Output As String = Program.StandardOutput.ReadToEnd()
            Program.WaitForExit()
            Return Output
        End Using
    End Function

    <Fact>
    Sub RefusesBadRange()
        Assert.Contains("Use network range as only argument. For example 192.168.1.0/24", Run("10.99.0.0"))
        Assert.Contains("Scanning range with more than /30 is having no sense.", Run("10.99.0.0/31"))
    End Sub

End Class

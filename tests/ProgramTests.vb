''' <summary>
''' Runs the built program as its users do, dotnet ArpScan.dll [range], inside the scanner namespace
''' of the stand-in LAN (stubs/lan.sh), and reads what it prints.
''' </summary>
Public Class ProgramTests

    Private Shared Function Run(ByVal Range As String) As String
        Dim Start As New ProcessStartInfo("ip", "netns exec arpscan dotnet " & IO.Path.Combine(AppContext.BaseDirectory, "ArpScan.dll") & " " & Range)
        Start.RedirectStandardOutput = True
        Using Program As Process = Process.Start(Start)
            Dim Output As String = Program.StandardOutput.ReadToEnd()
            Program.WaitForExit()
            Return Output
        End Using
    End Function

    ''' <summary>Both hosts of the stand-in LAN are listed with MAC, IP, time, name and vendor, and counted.</summary>
    Private Shared Sub AssertBothHosts(ByVal Output As String)
        Assert.Contains("MAC Address,IP Address,Response time,DNS Name,Vendor", Output)
        Assert.Matches("(?m)^DC-A6-32-00-00-02,10\.99\.0\.2,[0-9.]+ms,pi\.arpscan\.test,Raspberry Pi Trading Ltd\r?$", Output)
        Assert.Matches("(?m)^08-00-27-00-00-03,10\.99\.0\.3,[0-9.]+ms,desk\.arpscan\.test,PCS Systemtechnik GmbH\r?$", Output)
        Assert.EndsWith("Number of detected devices: 2" & vbLf, Output)
    End Sub

    <Fact>
    Sub ScansGivenRange()
        Dim Output As String = Run("10.99.0.0/28")
        Assert.Contains("Network address:10.99.0.0" & vbLf, Output)
        Assert.Contains("Broadcast address:10.99.0.15" & vbLf, Output)
        Assert.Contains("Number of possible addresses:14" & vbLf, Output)
        AssertBothHosts(Output)
    End Sub

    <Fact>
    Sub DetectsRange()
        Dim Output As String = Run("")
        Assert.Contains("Network range parameter is missing, autodetecting", Output)
        Assert.Contains("Detected parameters: 10.99.0.1/24" & vbLf, Output)
        Assert.Contains("Broadcast address:10.99.0.255" & vbLf, Output)
        AssertBothHosts(Output)
    End Sub

    <Fact>
    Sub RefusesBadRange()
        Assert.Contains("Use network range as only argument. For example 192.168.1.0/24", Run("10.99.0.0"))
        Assert.Contains("Scanning range with more than /30 is having no sense.", Run("10.99.0.0/31"))
    End Sub

End Class

Partial Module Module1

    ''' <summary>
    ''' Fills one quarter of Vendors (the indexes whose top two bits equal Quarter) from IEEE's OUI
    ''' list, oui.txt beside the program, whose lines "00-1A-2B   (hex)<tabs>Vendor" name a vendor.
    ''' Without oui.txt Vendors stays empty and the Vendor column blank.
    ''' </summary>
    Sub PopulateVendors(ByVal Quarter As Integer)
        Dim OuiFile As String = IO.Path.Combine(AppContext.BaseDirectory, "oui.txt")
        If Not IO.File.Exists(OuiFile) Then Return
        For Each Line As String In IO.File.ReadLines(OuiFile)
            Dim HexAt As Integer = Line.IndexOf("(hex)")
            If HexAt > 0 Then
                Dim Index As Integer = Convert.ToInt32(Line.Substring(0, HexAt).Trim().Replace("-", ""), 16)
                If Index >> 22 = Quarter Then
                    Vendors(Index) = Line.Substring(HexAt + 5).Trim()
                End If
            End If
        Next
    End Sub

    Sub PopulateVendors1()
        PopulateVendors(0)
    End Sub

    Sub PopulateVendors2()
        PopulateVendors(1)
    End Sub

    Sub PopulateVendors3()
        PopulateVendors(2)
    End Sub

    Sub PopulateVendors4()
        PopulateVendors(3)
    End Sub

End Module

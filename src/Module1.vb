Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net.NetworkInformation
Partial Module Module1


    ''' <summary>
    ''' SendARP takes addresses as UInt32 in the layout IPAddress.Address gives, i.e. the first
    ''' octet in the low byte. PhyAddrLen carries the buffer size in and the MAC length out.
    ''' </summary>
    Declare Function SendARP Lib "iphlpapi.dll" (ByVal DestIP As UInt32, ByVal SrcIP As UInt32, ByVal pMacAddr() As Byte, ByRef PhyAddrLen As Integer) As Int32

    ''' <summary>
    ''' Indexed by the first three MAC bytes (24 bits), so it holds 16,777,216 entries. TestIP reads
    ''' it only after the four populate threads are joined.
    ''' </summary>
    Dim Vendors(0 To 2 ^ 24 - 1) As String
    Dim activethreads As Integer = 0
    Dim DetectedDevices As Long = 0

    Sub Main()
        Console.WriteLine("----------------------------------------")
        Console.WriteLine("   ARPScan by Northwind.example (c) 2016   ")
        Console.WriteLine("----------------------------------------")
        Dim Netmasklength As Byte = 0
        Dim NetmaskNum As UInt32
        Dim NetmaskBytes As Byte()
        Dim InputStr As String = ""
        Dim DefaultIP As String = ""
        Dim DefaultMASK As String = ""

        InputStr = Command()

        If InputStr.Length = 0 Then
            Console.WriteLine("Network range parameter is missing, autodetecting network parameters...")
            Try
                For Each ni As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
                    If ni.NetworkInterfaceType = NetworkInterfaceType.Loopback Then
                        Continue For
                    End If
                    If ni.OperationalStatus = OperationalStatus.Up Then
                        Dim uniCast As UnicastIPAddressInformationCollection = ni.GetIPProperties().UnicastAddresses
                        For Each uni As UnicastIPAddressInformation In uniCast
                            If uni.Address.AddressFamily = AddressFamily.InterNetwork Then
                                ' Each match overwrites the earlier ones, so the last IPv4 address
                                ' on the last interface that is up wins.
                                DefaultIP = uni.Address.ToString()
                                DefaultMASK = uni.IPv4Mask.ToString()
                                Dim ba As Byte() = BitConverter.GetBytes(Convert.ToUInt32(uni.IPv4Mask.Address))
                                Dim netmaskBits As String = Convert.ToString(ba(0), 2) & Convert.ToString(ba(1), 2) & Convert.ToString(ba(2), 2) & Convert.ToString(ba(3), 2)
                                Netmasklength = CByte(netmaskBits.Replace("0", "").Length)
                            End If
                        Next
                    End If
                Next
                Console.WriteLine("Detected parameters: " & DefaultIP & "/" & Netmasklength.ToString())
                InputStr = DefaultIP & "/" & Netmasklength.ToString()
            Catch ex As Exception
                Console.WriteLine("Unable to detect network parameters!")
                Console.WriteLine("You can define it by using network range as only argument in command line.")
                Console.WriteLine(ex.Message)
                End
            End Try
        End If


        Dim NetAddress As System.Net.IPAddress

        Try
            NetAddress = System.Net.IPAddress.Parse(Split(InputStr, "/")(0))
            ' A missing "/" or a value above 255 throws here and falls into the usage message.
            Netmasklength = Split(InputStr, "/")(1)
            If Netmasklength > 30 Then
                Console.WriteLine("Scanning range with more than /30 is having no sense.")
                End
            End If
        Catch ex As Exception
            Console.WriteLine("Use network range as only argument. For example 192.168.1.0/24")
            End
        End Try


        ' In this layout the first octet sits in the low byte. The masks built below use the same
        ' order.
        NetmaskNum = Convert.ToUInt32(NetAddress.Address)

        Dim iv As Integer = 1

        Dim HexNetmask As String = ""
        Dim BinNetmask As String = ""

        For xx As Integer = 0 To 3
            Dim imask As String = ""
            Dim bmask As String = ""
            For xy As Integer = 0 To 7
                If iv > Netmasklength Then
                    imask = imask & "0"
                    bmask = bmask & "1"
                Else
                    imask = imask & "1"
                    bmask = bmask & "0"
                End If
                iv = iv + 1
            Next
            ' Prepending puts mask bits 1-8 in the low byte. For example, /20 gives the binary
            ' string 00000000 11110000 11111111 11111111.
            HexNetmask = imask & HexNetmask
            BinNetmask = bmask & BinNetmask
        Next

        Dim Netmask As UInteger = Convert.ToUInt32(HexNetmask, 2)
        Dim NetmaskComplement As UInteger = Convert.ToUInt32(BinNetmask, 2)

        Dim Subnet As UInteger = NetmaskNum And Netmask
        Dim Broadcast As UInteger = NetmaskNum Or NetmaskComplement

        NetmaskBytes = BitConverter.GetBytes(NetmaskNum)

        Dim EndAddress As Byte() = BitConverter.GetBytes(Subnet)
        Dim BroadcastAddress As Byte() = BitConverter.GetBytes(Broadcast)

        Console.WriteLine("Network address:" & EndAddress(0).ToString() & "." & EndAddress(1).ToString & "." & EndAddress(2).ToString() & "." & EndAddress(3).ToString())
        Console.WriteLine("Broadcast address:" & BroadcastAddress(0).ToString & "." & BroadcastAddress(1).ToString & "." & BroadcastAddress(2).ToString & "." & BroadcastAddress(3).ToString)
        ' Lengths /31 and /32 were rejected above, so the count is never below 2. A /30 gives 2.
        Console.WriteLine("Number of possible addresses:" & ((2 ^ (32 - Netmasklength)) - 2).ToString)
        Console.WriteLine()


        Console.WriteLine("Scanning ...")

        Dim TheThread As Thread = New Thread(AddressOf PopulateVendors1)
        TheThread.Start()

        Dim TheThread1 As Thread = New Thread(AddressOf PopulateVendors2)
        TheThread1.Start()

        Dim TheThread2 As Thread = New Thread(AddressOf PopulateVendors3)
        TheThread2.Start()

        Dim TheThread3 As Thread = New Thread(AddressOf PopulateVendors4)
        TheThread3.Start()


        TheThread.Join()
        TheThread1.Join()
        TheThread2.Join()
        TheThread3.Join()

        Console.WriteLine()
        Console.WriteLine("MAC Address,IP Address,Response time,DNS Name,Vendor")

        Dim Network As Byte() = {EndAddress(3), EndAddress(2), EndAddress(1), EndAddress(0)}
        Dim BroadcastBytes As Byte() = {BroadcastAddress(3), BroadcastAddress(2), BroadcastAddress(1), BroadcastAddress(0)}

        Dim one As UInt32 = BitConverter.ToUInt32(Network, 0)
        Dim two As UInt32 = BitConverter.ToUInt32(BroadcastBytes, 0)


        Dim all As List(Of Thread) = New List(Of Thread)
        For i As UInt32 = one + 1 To two - 1

            ' Limits concurrent probes to about 1000. The count is recomputed from the list after
            ' stopped threads are pruned.
            While activethreads >= 1000
                Thread.Sleep(100)


                For ix As Long = all.Count - 1 To 1 Step -1
                    If all(ix).ThreadState = System.Threading.ThreadState.Stopped Then
                        all.RemoveAt(ix)
                    End If
                Next

                activethreads = all.Count
            End While

            Dim bASD As Byte() = BitConverter.GetBytes(i)

            ' After the reversal, byte 3 holds the first octet.
            Dim aASD As String = bASD(3).ToString & "." & bASD(2).ToString & "." & bASD(1).ToString & "." & bASD(0).ToString

            Dim other As Thread = New Thread(AddressOf TestIP)
            other.Start(aASD)
            all.Add(other)
            activethreads = activethreads + 1
        Next

        ' Waiting for every probe makes the device count final before it is printed.
        For Each mythread As Thread In all
            mythread.Join()
        Next

        Console.WriteLine()
        Console.WriteLine("Number of detected devices: " & DetectedDevices.ToString())

    End Sub

    Public Sub TestIP(ByVal IPAddress As String)
        Dim sw = Stopwatch.StartNew()
        Dim MAC As String = GetMAC(IPAddress)
        sw.Stop()
        Dim hostname As String
        Dim Vendor As String = ""

        ' An empty MAC means PhyAddrLen came back 0, so the host did not answer and nothing is
        ' printed.
        If Not String.IsNullOrEmpty(MAC) Then
            Try
                hostname = System.Net.Dns.GetHostEntry(IPAddress).HostName
            Catch ex As Exception
                hostname = ""
            End Try

            Try
                ' The first six hex digits form the vendor prefix. For example, 00-1A-2B-...
                ' becomes index 0x001A2B. Any failure leaves the vendor blank.
                Vendor = Vendors(Convert.ToInt32(Mid(MAC.Replace("-", ""), 1, 6), 16))
            Catch ex As Exception
                Vendor = ""
            End Try

            ' The time is truncated to 0.1 ms. A decimal comma is replaced with a point so it does
            ' not split the CSV column.
            Console.WriteLine(MAC & "," & IPAddress & "," & (Fix(sw.Elapsed.TotalMilliseconds * 10) / 10).ToString.Replace(",", ".") & "ms," & hostname & "," & Vendor)
            Interlocked.Increment(DetectedDevices)
        End If
    End Sub

    Public Function GetMAC(ByVal IPA As String)
        Dim targetIP As IPAddress = IPAddress.Parse(IPA)
        ' New Byte(6) allocates 7 bytes, indexes 0 to 6.
        Dim pMacAddr() As Byte = New Byte(6) {}
        Dim PhyAddrLen As Integer = pMacAddr.Length
        ' A source address of 0 lets the system choose the outgoing interface.
        SendARP(CType(targetIP.Address, UInt32), 0, pMacAddr, PhyAddrLen)
        Dim MACAddress As String = BitConverter.ToString(pMacAddr, 0, PhyAddrLen)
        Return MACAddress
    End Function

End Module

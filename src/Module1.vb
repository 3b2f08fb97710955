' Scans an IPv4 range on the local network by sending an ARP request to each host address and
' printing one CSV line for every host that answers. Main takes the range from the command line,
' or else from the last IPv4 address found on an up, non-loopback interface, and computes the
' network and broadcast addresses. It then waits for the four PopulateVendors threads before
' starting one TestIP thread per host address, keeping roughly 1000 running at a time. Each TestIP
' calls GetMAC; when a MAC comes back it reads the shared Vendors table and increments the shared
' DetectedDevices counter.
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net.NetworkInformation
Partial Module Module1


    ''' <summary>
    ''' Win32 SendARP: GetMAC passes the buffer size in PhyAddrLen, and on return it holds the
    ''' number of MAC bytes written.
    ''' </summary>
    Declare Function SendARP Lib "iphlpapi.dll" (ByVal DestIP As UInt32, ByVal SrcIP As UInt32, ByVal pMacAddr() As Byte, ByRef PhyAddrLen As Integer) As Int32

    ''' <summary>
    ''' One slot per 24-bit value. TestIP indexes it by the first six hex digits of a MAC, so
    ''' 00-1A-2B-... reads slot &amp;H001A2B.
    ''' </summary>
    Dim Vendors(0 To 2 ^ 24 - 1) As String
    ''' <summary>
    ''' Only Main reads or writes this, as an estimate of probe threads still running.
    ''' </summary>
    Dim activethreads As Integer = 0
    ''' <summary>
    ''' Incremented from many probe threads, so it is changed only through Interlocked.
    ''' </summary>
    Dim DetectedDevices As Long = 0

    Sub Main()
        Console.WriteLine("----------------------------------------")
        Console.WriteLine("   ARPScan by Northwind.example (c) 2016   ")
        Console.WriteLine("----------------------------------------")
        Dim Netmasklength As Byte = 0
        Dim AddressNum As UInt32
        Dim InputStr As String = ""
        Dim DefaultIP As String = ""

        ' Command() returns the raw argument string, expected in the form a.b.c.d/n.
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
                                DefaultIP = uni.Address.ToString()
                                ' IPv4Mask.Address stores the first octet in the lowest byte, so
                                ' on little-endian GetBytes yields the octets in dotted order.
                                Dim MaskBytes As Byte() = BitConverter.GetBytes(Convert.ToUInt32(uni.IPv4Mask.Address))
                                Dim netmaskBits As String = Convert.ToString(MaskBytes(0), 2) & Convert.ToString(MaskBytes(1), 2) & Convert.ToString(MaskBytes(2), 2) & Convert.ToString(MaskBytes(3), 2)
                                Netmasklength = CByte(netmaskBits.Replace("0", "").Length)
                            End If
                        Next
                    End If
                Next
                ' If no address matched, DefaultIP stays empty, the parse below fails and the
                ' usage text is printed.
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
            ' A narrowing string-to-Byte conversion, so a missing, non-numeric or out-of-range
            ' prefix throws into the Catch.
            Netmasklength = Split(InputStr, "/")(1)
            ' /31 and /32 leave no address between network and broadcast, so they are rejected.
            If Netmasklength > 30 Then
                Console.WriteLine("Scanning range with more than /30 is having no sense.")
                End
            End If
        Catch ex As Exception
            Console.WriteLine("Use network range as only argument. For example 192.168.1.0/24")
            End
        End Try


        ' Same layout as the mask bytes above: the first octet is the lowest byte.
        AddressNum = Convert.ToUInt32(NetAddress.Address)

        Dim BitPosition As Integer = 1

        Dim MaskBits As String = ""
        Dim ComplementBits As String = ""

        ' Bits inside an octet stay in address order, but each octet is prepended, so the first
        ' octet ends lowest, matching AddressNum. /20 gives &H00F0FFFF, stored as FF FF F0 00.
        For Octet As Integer = 0 To 3
            Dim OctetMaskBits As String = ""
            Dim OctetComplementBits As String = ""
            For Bit As Integer = 0 To 7
                If BitPosition > Netmasklength Then
                    OctetMaskBits = OctetMaskBits & "0"
                    OctetComplementBits = OctetComplementBits & "1"
                Else
                    OctetMaskBits = OctetMaskBits & "1"
                    OctetComplementBits = OctetComplementBits & "0"
                End If
                BitPosition = BitPosition + 1
            Next
            MaskBits = OctetMaskBits & MaskBits
            ComplementBits = OctetComplementBits & ComplementBits
        Next

        Dim Netmask As UInteger = Convert.ToUInt32(MaskBits, 2)
        Dim NetmaskComplement As UInteger = Convert.ToUInt32(ComplementBits, 2)

        Dim Subnet As UInteger = AddressNum And Netmask
        Dim Broadcast As UInteger = AddressNum Or NetmaskComplement

        Dim NetworkAddress As Byte() = BitConverter.GetBytes(Subnet)
        Dim BroadcastAddress As Byte() = BitConverter.GetBytes(Broadcast)

        Console.WriteLine("Network address:" & NetworkAddress(0).ToString() & "." & NetworkAddress(1).ToString & "." & NetworkAddress(2).ToString() & "." & NetworkAddress(3).ToString())
        Console.WriteLine("Broadcast address:" & BroadcastAddress(0).ToString & "." & BroadcastAddress(1).ToString & "." & BroadcastAddress(2).ToString & "." & BroadcastAddress(3).ToString)
        ' 2^(32-n) minus network and broadcast, e.g. /24 gives 254. Computed as Double.
        Console.WriteLine("Number of possible addresses:" & ((2 ^ (32 - Netmasklength)) - 2).ToString)
        Console.WriteLine()


        Console.WriteLine("Scanning ...")

        ' All four are joined before any probe starts, so TestIP only reads Vendors once it is
        ' filled.
        Dim VendorThread1 As Thread = New Thread(AddressOf PopulateVendors1)
        VendorThread1.Start()

        Dim VendorThread2 As Thread = New Thread(AddressOf PopulateVendors2)
        VendorThread2.Start()

        Dim VendorThread3 As Thread = New Thread(AddressOf PopulateVendors3)
        VendorThread3.Start()

        Dim VendorThread4 As Thread = New Thread(AddressOf PopulateVendors4)
        VendorThread4.Start()


        VendorThread1.Join()
        VendorThread2.Join()
        VendorThread3.Join()
        VendorThread4.Join()

        Console.WriteLine()
        Console.WriteLine("MAC Address,IP Address,Response time,DNS Name,Vendor")

        Dim NetworkBytes As Byte() = {NetworkAddress(3), NetworkAddress(2), NetworkAddress(1), NetworkAddress(0)}
        Dim BroadcastBytes As Byte() = {BroadcastAddress(3), BroadcastAddress(2), BroadcastAddress(1), BroadcastAddress(0)}

        Dim NetworkNum As UInt32 = BitConverter.ToUInt32(NetworkBytes, 0)
        Dim BroadcastNum As UInt32 = BitConverter.ToUInt32(BroadcastBytes, 0)


        Dim ProbeThreads As List(Of Thread) = New List(Of Thread)
        For i As UInt32 = NetworkNum + 1 To BroadcastNum - 1

            ' Throttle: sleep, drop stopped threads and recount until fewer than 1000 remain.
            While activethreads >= 1000
                Thread.Sleep(100)


                ' Walks backward so RemoveAt does not shift entries not yet checked.
                For ix As Long = ProbeThreads.Count - 1 To 1 Step -1
                    If ProbeThreads(ix).ThreadState = System.Threading.ThreadState.Stopped Then
                        ProbeThreads.RemoveAt(ix)
                    End If
                Next

                activethreads = ProbeThreads.Count
            End While

            ' Little-endian bytes, so byte 3 is the first octet.
            Dim HostBytes As Byte() = BitConverter.GetBytes(i)

            Dim HostIP As String = HostBytes(3).ToString & "." & HostBytes(2).ToString & "." & HostBytes(1).ToString & "." & HostBytes(0).ToString

            Dim ProbeThread As Thread = New Thread(AddressOf TestIP)
            ProbeThread.Start(HostIP)
            ProbeThreads.Add(ProbeThread)
            activethreads = activethreads + 1
        Next

        ' Join returns at once for threads that have already stopped.
        For Each ProbeThread As Thread In ProbeThreads
            ProbeThread.Join()
        Next

        Console.WriteLine()
        Console.WriteLine("Number of detected devices: " & DetectedDevices.ToString())

    End Sub

    ''' <summary>
    ''' Only the ARP request is timed; DNS and vendor lookups come after sw.Stop.
    ''' </summary>
    Public Sub TestIP(ByVal IPAddress As String)
        Dim sw = Stopwatch.StartNew()
        Dim MAC As String = GetMAC(IPAddress)
        sw.Stop()
        Dim hostname As String
        Dim Vendor As String = ""

        ' GetMAC returns an empty string when SendARP reports zero bytes, meaning no reply.
        If Not String.IsNullOrEmpty(MAC) Then
            Try
                hostname = System.Net.Dns.GetHostEntry(IPAddress).HostName
            Catch ex As Exception
                hostname = ""
            End Try

            Try
                ' Strips the dashes and parses the first six hex digits as the Vendors index; any
                ' failure leaves Vendor empty.
                Vendor = Vendors(Convert.ToInt32(Mid(MAC.Replace("-", ""), 1, 6), 16))
            Catch ex As Exception
                Vendor = ""
            End Try

            ' The time is truncated to one decimal, and a comma decimal separator becomes a dot so
            ' it does not break the CSV columns.
            Console.WriteLine(MAC & "," & IPAddress & "," & (Fix(sw.Elapsed.TotalMilliseconds * 10) / 10).ToString.Replace(",", ".") & "ms," & hostname & "," & Vendor)
            Interlocked.Increment(DetectedDevices)
        End If
    End Sub

    Public Function GetMAC(ByVal IPA As String) As String
        Dim targetIP As IPAddress = IPAddress.Parse(IPA)
        ' Byte(6) allocates seven bytes (indices 0 to 6), so PhyAddrLen starts at 7.
        Dim pMacAddr() As Byte = New Byte(6) {}
        Dim PhyAddrLen As Integer = pMacAddr.Length
        SendARP(CType(targetIP.Address, UInt32), 0, pMacAddr, PhyAddrLen)
        ' Only the PhyAddrLen bytes SendARP wrote are formatted, as dash-separated hex pairs.
        Return BitConverter.ToString(pMacAddr, 0, PhyAddrLen)
    End Function

End Module

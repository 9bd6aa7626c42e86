''' <summary>
''' Turns user-typed address lists and IPv4 ranges into IPAddress lists, and finds this machine's
''' usable interface addresses and their subnet broadcast addresses. A range is counted by turning
''' both ends into UInteger values via IPv4ToNumber, with the first byte most significant, so a For
''' loop can step across octet boundaries. BroadCastIPs builds on GetLocalIPs, passing
''' Integer.MaxValue so no address is dropped by the count limit.
''' </summary>
Public Module hNetwork

    ''' <summary>
    ''' Comma-separated addresses and IPv4 first-last ranges, fex "10.0.0.20, 192.168.0.2-192.168.0.35".
    ''' </summary>
    Public Function UserIPRangesToIPs(ByVal Text As String) As List(Of IPAddress)

        Dim Output As New List(Of IPAddress)

        For Each Part In Text.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim Ends = Part.Split("-"c)
            If Ends.Length = 1 Then
                Output.Add(IPAddress.Parse(Ends(0).Trim))
            Else
                For Number = IPv4ToNumber(Ends(0)) To IPv4ToNumber(Ends(1))
                    ' The bytes are reversed just as IPv4ToNumber reversed them, so they come back
                    ' in address order.
                    Output.Add(New IPAddress(BitConverter.GetBytes(Number).Reverse.ToArray))
                Next
            End If
        Next

        Return Output

    End Function

    Private Function IPv4ToNumber(ByVal Text As String) As UInteger
        Dim Address = IPAddress.Parse(Text.Trim)
        ' Together with Parse, this makes an IPv6 or malformed range end throw a FormatException
        ' out of UserIPRangesToIPs.
        If Address.AddressFamily <> AddressFamily.InterNetwork Then Throw New FormatException("Ranges are IPv4 only: " & Text)
        Return BitConverter.ToUInt32(Address.GetAddressBytes.Reverse.ToArray, 0)
    End Function

    ''' <summary>
    ''' The IPv4 broadcast address of each up, non-loopback interface's subnet.
    ''' </summary>
    Public Function BroadCastIPs() As List(Of IPAddress)

        Dim Output As New List(Of IPAddress)

        For Each IPAI In GetLocalIPs(Integer.MaxValue, False, AddressFamily.InterNetwork)
            Dim Address = IPAI.Address.GetAddressBytes
            Dim Mask = IPAI.IPv4Mask.GetAddressBytes
            For I = 0 To 3
                Address(I) = Address(I) Or Not Mask(I)
            Next
            Output.Add(New IPAddress(Address))
        Next

        Return Output

    End Function

    ''' <summary>
    ''' The up interfaces' unicast addresses, at most MaxCount, of Family (Unspecified: all).
    ''' </summary>
    Public Function GetLocalIPs(ByVal MaxCount As Integer, ByVal IncludeLoopback As Boolean, ByVal Family As AddressFamily) As List(Of UnicastIPAddressInformation)

        Dim Output As New List(Of UnicastIPAddressInformation)

        For Each NI In NetworkInterface.GetAllNetworkInterfaces
            If NI.OperationalStatus <> OperationalStatus.Up OrElse
               (Not IncludeLoopback AndAlso NI.NetworkInterfaceType = NetworkInterfaceType.Loopback) Then Continue For
            For Each IPAI In NI.GetIPProperties.UnicastAddresses
                ' MaxCount is checked for each address, so once the list is full, the later
                ' addresses are skipped.
                If Output.Count < MaxCount AndAlso (Family = AddressFamily.Unspecified OrElse IPAI.Address.AddressFamily = Family) Then Output.Add(IPAI)
            Next
        Next

        Return Output

    End Function

End Module

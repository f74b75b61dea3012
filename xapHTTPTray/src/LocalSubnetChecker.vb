Imports System.Net
Imports System.Net.NetworkInformation

Public Class LocalSubnetChecker

    ''' <summary>
    ''' The private constructor stops instances from being made, since every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True when remoteIPAddress is on the same subnet as localIPAddress. For IPv4 it uses
    ''' the mask of the matching address on an up network interface. For IPv6 it only checks that
    ''' both addresses are link-local. Any other address family gives False.
    ''' </summary>
    Public Shared Function CheckIsLocalSubnet(ByVal localIPAddress As System.Net.IPAddress, ByVal remoteIPAddress As System.Net.IPAddress) As Boolean
        Try

            If remoteIPAddress.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                'IPV4 - get list of local cards
                Dim networkCards() As System.Net.NetworkInformation.NetworkInterface = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()

                For i As Integer = 0 To networkCards.Length - 1

                    Dim networkCard As System.Net.NetworkInformation.NetworkInterface = networkCards(i)
                    ' Only interfaces that are up are searched, so an address on a card that is
                    ' down never matches and the result is False.
                    If networkCard.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up Then

                        Dim unicastIPAddressCollection As System.Net.NetworkInformation.UnicastIPAddressInformationCollection = networkCard.GetIPProperties().UnicastAddresses

                        If (Not unicastIPAddressCollection Is Nothing) Then

                            'IPV6 local subnet has no subnet mask, so ignore ipv6 link local - will never route
                            For Each unicastIPAddress As System.Net.NetworkInformation.UnicastIPAddressInformation In unicastIPAddressCollection

                                ' Only the unicast entry equal to localIPAddress supplies the
                                ' mask. Other addresses on the same card are skipped.
                                If localIPAddress.Equals(unicastIPAddress.Address) Then

                                    If (Not unicastIPAddress.IPv4Mask Is Nothing) Then
                                        If (Not unicastIPAddress.IPv4Mask.Equals(IPAddress.None)) Then
                                            If IsInSameSubnet(localIPAddress, remoteIPAddress, unicastIPAddress.IPv4Mask) Then
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                            Next unicastIPAddress

                        End If
                    End If
                Next i

            ElseIf remoteIPAddress.AddressFamily = System.Net.Sockets.AddressFamily.InterNetworkV6 Then

                'IPV6
                If localIPAddress.IsIPv6LinkLocal And remoteIPAddress.IsIPv6LinkLocal Then
                    ' No prefix is compared here. Any two link-local IPv6 addresses count as
                    ' local.
                    Return True
                End If
            End If

            'default
            Return False



        Catch ex As Exception
            ' Any exception, such as a null argument or a mask length mismatch, is logged and the
            ' answer becomes False.
            hsWritelogEx(PLUGIN_NAME, "CheckIsLocalSubnet ", ex.Message)
            Return False  'it is safer to assume that we aren't local...
        End Try

    End Function

    ''' <summary>
    ''' Builds a 16-byte IPv6 mask from a prefix length of 0 to 128. Whole bytes become 255 and the
    ''' last partial byte is shifted. Example: 20 gives 255, 255, 240, and the remaining bytes stay
    ''' 0.
    ''' </summary>
    Private Shared Function GetIPv6SubnetMaskFromPrefixLength(ByVal PrefixLength As Integer) As IPAddress

        If PrefixLength > 128 OrElse PrefixLength < 0 Then
            Throw New ArgumentOutOfRangeException("PrefixLength")
        End If

        Dim subnetMask As Byte() = New Byte(15) {}
        Dim octetIndex As Integer = 0
        Dim maskValue As Byte = 0

        While PrefixLength <> 0
            If PrefixLength <= 8 Then
                maskValue = 255

                ' Shifting 255 left by 8 minus the remaining bits leaves that many high bits set.
                ' A remainder of 4 gives 240, and a remainder of 8 gives 255.
                maskValue = CByte(maskValue << (8 - PrefixLength))
                subnetMask(octetIndex) = maskValue
                PrefixLength = 0
            Else
                subnetMask(octetIndex) = 255
                PrefixLength -= 8
            End If
            octetIndex += 1
        End While

        Return New IPAddress(subnetMask)
    End Function

    ''' <summary>
    ''' ANDs the address and mask byte by byte. Both must be the same family, 4 bytes or 16, or an
    ''' ArgumentException is thrown.
    ''' </summary>
    Private Shared Function GetNetworkAddress(ByVal address As IPAddress, ByVal SubnetMask As IPAddress) As IPAddress
        Dim networkAddress As IPAddress

        Dim ipAdressBytes() As Byte = address.GetAddressBytes()
        Dim subnetMaskBytes() As Byte = SubnetMask.GetAddressBytes()

        If ipAdressBytes.Length <> subnetMaskBytes.Length Then
            Throw New ArgumentException("Lengths of IP address and Subnet mask do not match.")
        End If

        Dim networkAddressBytes() As Byte = New Byte(ipAdressBytes.Length - 1) {}
        For i As Integer = 0 To networkAddressBytes.Length - 1
            networkAddressBytes(i) = CByte(ipAdressBytes(i) And subnetMaskBytes(i))
        Next

        networkAddress = New IPAddress(networkAddressBytes)

        Return networkAddress

    End Function
    Private Shared Function IsInSameSubnet(ByVal address As IPAddress, ByVal address2 As IPAddress, ByVal SubnetMask As IPAddress) As Boolean
        If address Is Nothing Then
            Throw New ArgumentNullException("address")
        End If
        If address2 Is Nothing Then
            Throw New ArgumentNullException("address2")
        End If
        If SubnetMask Is Nothing Then
            Throw New ArgumentNullException("SubnetMask")
        End If

        ' Two addresses share a subnet exactly when masking each with the same mask yields equal
        ' network addresses.
        Dim network1 As IPAddress = GetNetworkAddress(address, SubnetMask)
        Dim network2 As IPAddress = GetNetworkAddress(address2, SubnetMask)
        Return network1.Equals(network2)
    End Function

End Class

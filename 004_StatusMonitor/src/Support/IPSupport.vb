' IPv4 helpers for netmasks and network addresses. GetNetworkString checks dotted-quad text with
' ValidIPFormat, parses it, and passes the IPAddress objects to GetNetworkAddress, which ANDs them
' byte by byte. GetAllNetMasks builds the list of /1 to /30 masks through UInt32ToIPString.
' Failures produce an empty list, Nothing or an empty string instead of exceptions.
Imports System
Imports System.Text
Imports System.Net

Namespace Support
Public Class IPSupport

    Public Shared Function GetAllNetMasks() As System.Collections.Generic.List(Of NetMaskDef)
        Dim retVal As New System.Collections.Generic.List(Of NetMaskDef)
        Try
            Dim bitStr As UInt32 = UInt32.MaxValue
            Dim checkVal As UInt32
            Dim details As NetMaskDef
            Dim x As Integer
            For x = 1 To 30
                bitStr = bitStr >> 1
                checkVal = UInt32.MaxValue Xor bitStr

                details = New NetMaskDef
                details.CIDR = x
                details.NetMask = UInt32ToIPString(checkVal)
                retVal.Add(details)
            Next

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return retVal
    End Function

    Public Shared Function GetNetworkAddress(ByVal addr As System.Net.IPAddress, ByVal netmask As System.Net.IPAddress) As System.Net.IPAddress
        Dim retVal As System.Net.IPAddress = Nothing
        Try
            If (addr IsNot Nothing) And (netmask IsNot Nothing) Then
                Dim IPAddrBytes As Byte() = addr.GetAddressBytes()
                Dim NetMaskBytes As Byte() = netmask.GetAddressBytes()

                ' An IPv4 address paired with an IPv6 mask (4 bytes against 16) gives Nothing.
                If (IPAddrBytes.Length = NetMaskBytes.Length) Then
                    Dim lastIdx As Integer = IPAddrBytes.Length - 1
                    Dim subnetIPBytes(lastIdx) As Byte
                    Dim x As Integer
                    For x = 0 To lastIdx
                        subnetIPBytes(x) = IPAddrBytes(x) And NetMaskBytes(x)
                    Next

                    retVal = New System.Net.IPAddress(subnetIPBytes)
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return retVal
    End Function

    Public Shared Function GetNetworkString(ByVal addr As String, ByVal netmask As String) As String
        Dim retVal As String = String.Empty
        Try
            If (ValidIPFormat(netmask)) AndAlso (ValidIPFormat(addr)) Then
                Dim IPAddr As System.Net.IPAddress = System.Net.IPAddress.Parse(addr)
                Dim nm As System.Net.IPAddress = System.Net.IPAddress.Parse(netmask)

                Dim network As System.Net.IPAddress = GetNetworkAddress(IPAddr, nm)
                If (network IsNot Nothing) Then retVal = network.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return retVal
    End Function

    Public Shared Function UInt32ToIPString(ByVal value As UInt32) As String
        Dim arrByte As Byte() = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then
            Array.Reverse(arrByte)
        End If
        Return String.Join(".", arrByte.Select(Function(ByVal n) n.ToString()))
    End Function

    Public Shared Function ValidIPFormat(ByVal addr As String) As Boolean
        Dim retVal As Boolean
        Dim part As Byte

        If Not String.IsNullOrWhiteSpace(addr) Then
            Dim splParts() As String = addr.Split("."c)
            If (splParts.Length = 4) Then
                For x = 0 To 3
                    If Not (Byte.TryParse(splParts(x), part)) Then
                        Exit For
                    Else
                        If x = 3 Then retVal = True
                    End If
                Next
            End If
        End If

        Return retVal
    End Function

End Class
End Namespace

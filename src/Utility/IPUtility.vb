' Computes IPv4 broadcast addresses from dotted address and mask strings, and compares subnets
' through them. Each octet is combined with its mask octet by setting every bit the mask leaves
' clear. The result is then read back from its low eight bits.
Namespace Utility
    Public Class IPUtility

        Private Const IP_SEP As Char = "."c

        ''' <summary>
        ''' ブロードキャストアドレスを得る
        ''' </summary>
        ''' <param name="IP"></param>
        ''' <param name="Subnetmask"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetBroadCastAddress(ByVal IP As String, ByVal Subnetmask As String) As String
            Dim tempIP() As String = IP.Split(IP_SEP)
            Dim tempSubnetmask() As String = Subnetmask.Split(IP_SEP)
            ' A host name, even one of four labels, is no address.
            If tempIP.Length <> 4 OrElse tempSubnetmask.Length <> 4 OrElse Not tempIP.Concat(tempSubnetmask).All(Function(part) Integer.TryParse(part, Nothing)) Then Return ""
            Dim RangeData(3) As String
            For i As Integer = 0 To 3
                RangeData(i) = SetHostBits(Convert.ToInt32(tempIP(i)), Convert.ToInt32(tempSubnetmask(i))).ToString()
            Next

            Return String.Join(IP_SEP, RangeData)
        End Function

        Public Shared Function IsTargetRange(ByVal targetIP As String, ByVal IP As String, ByVal SubnetMask As String) As Boolean
            Dim targetIPRange As String = GetBroadCastAddress(targetIP, SubnetMask)
            Dim currentIPRange As String = GetBroadCastAddress(IP, SubnetMask)

            Return targetIPRange.Equals(currentIPRange)
        End Function

        ''' <summary>
        ''' Each integer becomes a 32-bit BitArray; Not and Or change their array in place and
        ''' return it.
        ''' </summary>
        Private Shared Function SetHostBits(ByVal target As Integer, ByVal mask As Integer) As Integer
            Dim targetBits As New BitArray(New Integer() {target})
            Dim maskBits As New BitArray(New Integer() {mask})

            maskBits = maskBits.Not()

            Dim resultBits As BitArray = targetBits.Or(maskBits)

            Return BitArrayToInteger(resultBits)
        End Function

        ''' <summary>
        ''' Only bits 0 to 7 are summed, so the ones that the inverted mask sets above bit 7 are
        ''' discarded and the result fits one octet.
        ''' </summary>
        Private Shared Function BitArrayToInteger(ByVal bits As BitArray) As Integer
            Dim total As Integer = 0

            For i As Integer = 0 To 7
                If bits.Get(i) Then
                    total += Convert.ToInt32(Math.Pow(2, i))
                End If
            Next
            Return total
        End Function


    End Class
End Namespace

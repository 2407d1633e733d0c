' Stand-in for the vendor SDK (DRADEVIO.OpenAPISDK.BaseLayer.Discovery), which can't be had:
' the BER encoding and decoding that its SNMP messages need.

''' <summary>
''' Builds and splits the type-length-value items of ASN.1 BER.
''' </summary>
Friend Class Ber
    Public Const INTEGER_TAG As Byte = &H2
    Public Const OCTET_STRING_TAG As Byte = &H4
    Public Const NULL_TAG As Byte = &H5
    Public Const OID_TAG As Byte = &H6
    Public Const SEQUENCE_TAG As Byte = &H30

    Public Shared Function Tlv(ByVal tag As Byte, ByVal ParamArray parts As Byte()()) As Byte()
        Dim content As Byte() = parts.SelectMany(Function(p) p).ToArray()
        Dim length As New List(Of Byte)
        Dim n As Integer = content.Length
        Do
            length.Insert(0, CByte(n And &HFF))
            n >>= 8
        Loop While n > 0
        If content.Length >= &H80 Then
            length.Insert(0, CByte(&H80 Or length.Count))
        End If
        Return New Byte() {tag}.Concat(length).Concat(content).ToArray()
    End Function

    Public Shared Function Int(ByVal value As Long) As Byte()
        Dim bytes As List(Of Byte) = BitConverter.GetBytes(value).Reverse().ToList()
        ' Leading bytes that only repeat the sign are dropped.
        While bytes.Count > 1 AndAlso ((bytes(0) = 0 AndAlso bytes(1) < &H80) OrElse (bytes(0) = &HFF AndAlso bytes(1) >= &H80))
            bytes.RemoveAt(0)
        End While
        Return Tlv(INTEGER_TAG, bytes.ToArray())
    End Function

    Public Shared Function Str(ByVal value As String) As Byte()
        Return Tlv(OCTET_STRING_TAG, Text.Encoding.UTF8.GetBytes(If(value, "")))
    End Function

    Public Shared Function Oid(ByVal dotted As String) As Byte()
        Dim arcs As Long() = dotted.Trim("."c).Split("."c).Select(Function(a) Long.Parse(a)).ToArray()
        Dim bytes As New List(Of Byte) From {CByte(arcs(0) * 40 + arcs(1))}
        For Each arc As Long In arcs.Skip(2)
            Dim arcBytes As New List(Of Byte) From {CByte(arc And &H7F)}
            arc >>= 7
            While arc > 0
                arcBytes.Insert(0, CByte((arc And &H7F) Or &H80))
                arc >>= 7
            End While
            bytes.AddRange(arcBytes)
        Next
        Return Tlv(OID_TAG, bytes.ToArray())
    End Function

    ''' <summary>
    ''' The items that follow one another in data.
    ''' </summary>
    Public Shared Function Split(ByVal data As Byte()) As List(Of BerItem)
        Dim items As New List(Of BerItem)
        Dim pos As Integer = 0
        While pos < data.Length
            Dim tag As Byte = data(pos)
            Dim length As Integer = data(pos + 1)
            pos += 2
            If length >= &H80 Then
                Dim count As Integer = length And &H7F
                length = 0
                For i As Integer = 1 To count
                    length = (length << 8) Or data(pos)
                    pos += 1
                Next
            End If
            items.Add(New BerItem With {.Tag = tag, .Content = data.Skip(pos).Take(length).ToArray()})
            pos += length
        End While
        Return items
    End Function

    Public Shared Function ToLong(ByVal content As Byte(), ByVal signed As Boolean) As Long
        Dim value As Long = If(signed AndAlso content.Length > 0 AndAlso content(0) >= &H80, -1, 0)
        For Each b As Byte In content
            value = (value << 8) Or b
        Next
        Return value
    End Function

    Public Shared Function ToOid(ByVal content As Byte()) As String
        Dim first As Long = Math.Min(content(0) \ 40, 2)
        Dim arcs As New List(Of Long) From {first, content(0) - first * 40}
        Dim arc As Long = 0
        For Each b As Byte In content.Skip(1)
            arc = (arc << 7) Or (b And &H7F)
            If b < &H80 Then
                arcs.Add(arc)
                arc = 0
            End If
        Next
        Return String.Join(".", arcs)
    End Function
End Class

Friend Class BerItem
    Public Tag As Byte
    Public Content As Byte()
End Class

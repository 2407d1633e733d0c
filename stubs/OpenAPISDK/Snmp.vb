' Stand-in for the vendor SDK (DRADEVIO.OpenAPISDK.BaseLayer.Discovery), which can't be had:
' SNMPv1 with a community and SNMPv3 noAuthNoPriv with a user and context, over UDP.

''' <summary>
''' Reads single objects from one agent, and finds agents by broadcast.
''' </summary>
Public Class Snmp
    Inherits cSearchBase

    Private Const GET_PDU As Byte = &HA0
    Private Const GETNEXT_PDU As Byte = &HA1
    Private Const RESPONSE_PDU As Byte = &HA2
    Private Const OID_IFPHYSADDRESS As String = "1.3.6.1.2.1.2.2.1.6.1"

    ''' <summary>
    ''' The wait for one answer, in microseconds.
    ''' </summary>
    Public SessionTime As Integer = 500 * 1000
    ''' <summary>
    ''' The UDP port of every request and broadcast.
    ''' </summary>
    Public Port As Integer = 161
    ''' <summary>
    ''' How long a broadcast takes answers, in milliseconds.
    ''' </summary>
    Public BroadCastTime As Integer = 10 * 1000

    Private Shared m_NextId As Integer = New Random().Next(1, 1000000)

    ''' <summary>
    ''' An SNMPv1 GET. Nothing when no answer comes, or the agent has no such object.
    ''' </summary>
    Public Function PingCheckOids(ByVal ip As String, ByVal community As String, ByVal oid As String) As String
        Return getOrFirstUnder(oid, Function(pduType, asked)
                                        Dim id As Integer = nextId()
                                        Dim answer As List(Of BerItem) = exchange(ip, v1Message(community, pduType, id, asked), id)
                                        If answer Is Nothing Then Return Nothing
                                        Return answer(2)
                                    End Function)
    End Function

    ''' <summary>
    ''' An SNMPv3 GET, noAuthNoPriv, after engine discovery. Nothing when no answer comes, the agent
    ''' refuses with a Report, or it has no such object.
    ''' </summary>
    Public Function PingCheckOids(ByVal ip As String, ByVal user As String, ByVal context As String, ByVal oid As String) As String
        Dim discoveryId As Integer = nextId()
        Dim report As List(Of BerItem) = exchange(ip, discoveryMessage(discoveryId), discoveryId)
        If report Is Nothing Then Return Nothing
        ' The engine ID, boots and time, from the security parameters.
        Dim engine As List(Of BerItem) = Ber.Split(Ber.Split(report(2).Content)(0).Content)
        Return getOrFirstUnder(oid, Function(pduType, asked)
                                        Dim id As Integer = nextId()
                                        Dim security As Byte() = Ber.Tlv(Ber.SEQUENCE_TAG, Ber.Tlv(Ber.OCTET_STRING_TAG, engine(0).Content), Ber.Tlv(Ber.INTEGER_TAG, engine(1).Content), Ber.Tlv(Ber.INTEGER_TAG, engine(2).Content), Ber.Str(user), Ber.Str(""), Ber.Str(""))
                                        Dim scoped As Byte() = Ber.Tlv(Ber.SEQUENCE_TAG, Ber.Tlv(Ber.OCTET_STRING_TAG, engine(0).Content), Ber.Str(context), pdu(pduType, id, asked))
                                        Dim answer As List(Of BerItem) = exchange(ip, v3Message(id, security, scoped), id)
                                        If answer Is Nothing Then Return Nothing
                                        Return Ber.Split(answer(3).Content)(2)
                                    End Function)
    End Function

    ''' <summary>
    ''' Asks every address for ifPhysAddress.1 with the community; the MAC of each answer is handed on.
    ''' </summary>
    Public Sub Broadcast(ByVal addresses As String(), ByVal community As String, ByVal isAsync As Boolean)
        StartSearch(endpoints(addresses), v1Message(community, GET_PDU, nextId(), OID_IFPHYSADDRESS), BroadCastTime, isAsync,
                    Function(answer)
                        Dim binding As List(Of BerItem) = varBind(Ber.Split(Ber.Split(answer)(0).Content)(2))
                        If binding Is Nothing Then Return Nothing
                        Return valueText(binding(1))
                    End Function)
    End Sub

    ''' <summary>
    ''' Sends every address an engine discovery request, which any SNMPv3 agent answers.
    ''' </summary>
    Public Sub Broadcast(ByVal addresses As String(), ByVal user As String, ByVal context As String, ByVal isAsync As Boolean)
        StartSearch(endpoints(addresses), discoveryMessage(nextId()), BroadCastTime, isAsync, Nothing)
    End Sub

    ''' <summary>
    ''' An address that is not an IP address (the "" of a malformed setting) is no target.
    ''' </summary>
    Private Function endpoints(ByVal addresses As String()) As IEnumerable(Of IPEndPoint)
        Return addresses.Where(Function(a) IPAddress.TryParse(a, Nothing)).Select(Function(a) New IPEndPoint(IPAddress.Parse(a), Port))
    End Function

    Private Shared Function nextId() As Integer
        Return Threading.Interlocked.Increment(m_NextId)
    End Function

    ''' <summary>
    ''' Where the agent has no object at exactly that OID, the first object under it is taken.
    ''' query sends a PDU for an OID and gives the PDU that answers it, or Nothing when none came.
    ''' </summary>
    Private Shared Function getOrFirstUnder(ByVal oid As String, ByVal query As Func(Of Byte, String, BerItem)) As String
        Dim answer As BerItem = query(GET_PDU, oid)
        If answer Is Nothing OrElse answer.Tag <> RESPONSE_PDU Then Return Nothing
        Dim binding As List(Of BerItem) = varBind(answer)
        Dim value As String = If(binding Is Nothing, Nothing, valueText(binding(1)))
        If value IsNot Nothing Then Return value
        binding = varBind(query(GETNEXT_PDU, oid))
        If binding Is Nothing OrElse Not Ber.ToOid(binding(0).Content).StartsWith(oid.Trim("."c) & ".") Then Return Nothing
        Return valueText(binding(1))
    End Function

    ''' <summary>
    ''' The OID and value of a Response's first binding. A Report, or no answer, gives Nothing, and so
    ''' does an error status (SNMPv1's noSuchName among them).
    ''' </summary>
    Private Shared Function varBind(ByVal answer As BerItem) As List(Of BerItem)
        If answer Is Nothing OrElse answer.Tag <> RESPONSE_PDU Then Return Nothing
        Dim fields As List(Of BerItem) = Ber.Split(answer.Content)
        If Ber.ToLong(fields(1).Content, True) <> 0 Then Return Nothing
        Return Ber.Split(Ber.Split(fields(3).Content)(0).Content)
    End Function

    ''' <summary>
    ''' Text as text, other bytes (a MAC) as hex joined by dots, an OID dotted, numbers in decimal.
    ''' Nothing for NULL and for noSuchObject, noSuchInstance and endOfMibView.
    ''' </summary>
    Private Shared Function valueText(ByVal value As BerItem) As String
        Dim content As Byte() = value.Content
        Select Case value.Tag
            Case Ber.OCTET_STRING_TAG
                If content.All(Function(b) b >= &H20 OrElse b = 9 OrElse b = 10 OrElse b = 13) Then
                    Try
                        Return New Text.UTF8Encoding(False, True).GetString(content)
                    Catch ex As ArgumentException
                    End Try
                End If
                Return String.Join(".", content.Select(Function(b) b.ToString("X2")))
            Case Ber.OID_TAG
                Return Ber.ToOid(content)
            Case Ber.INTEGER_TAG
                Return Ber.ToLong(content, True).ToString()
            Case &H41, &H42, &H43, &H46 ' Counter32, Gauge32, TimeTicks, Counter64
                Return Ber.ToLong(content, False).ToString()
            Case &H40 ' IpAddress
                Return String.Join(".", content)
        End Select
        Return Nothing
    End Function

    Private Shared Function pdu(ByVal pduType As Byte, ByVal id As Integer, ByVal oid As String) As Byte()
        Dim bindings As Byte() = If(oid Is Nothing, New Byte() {}, Ber.Tlv(Ber.SEQUENCE_TAG, Ber.Oid(oid), Ber.Tlv(Ber.NULL_TAG)))
        Return Ber.Tlv(pduType, Ber.Int(id), Ber.Int(0), Ber.Int(0), Ber.Tlv(Ber.SEQUENCE_TAG, bindings))
    End Function

    Private Shared Function v1Message(ByVal community As String, ByVal pduType As Byte, ByVal id As Integer, ByVal oid As String) As Byte()
        Return Ber.Tlv(Ber.SEQUENCE_TAG, Ber.Int(0), Ber.Str(community), pdu(pduType, id, oid))
    End Function

    ''' <summary>
    ''' The msgID is the request ID too.
    ''' </summary>
    Private Shared Function v3Message(ByVal id As Integer, ByVal security As Byte(), ByVal scoped As Byte()) As Byte()
        ' Flags 4: reportable, no authentication, no privacy. Security model 3: USM.
        Dim header As Byte() = Ber.Tlv(Ber.SEQUENCE_TAG, Ber.Int(id), Ber.Int(65507), Ber.Tlv(Ber.OCTET_STRING_TAG, New Byte() {4}), Ber.Int(3))
        Return Ber.Tlv(Ber.SEQUENCE_TAG, Ber.Int(3), header, Ber.Tlv(Ber.OCTET_STRING_TAG, security), scoped)
    End Function

    ''' <summary>
    ''' Empty engine ID, user and context: the agent answers with a Report that carries its engine ID,
    ''' boots and time.
    ''' </summary>
    Private Shared Function discoveryMessage(ByVal id As Integer) As Byte()
        Dim security As Byte() = Ber.Tlv(Ber.SEQUENCE_TAG, Ber.Str(""), Ber.Int(0), Ber.Int(0), Ber.Str(""), Ber.Str(""), Ber.Str(""))
        Return v3Message(id, security, Ber.Tlv(Ber.SEQUENCE_TAG, Ber.Str(""), Ber.Str(""), pdu(GET_PDU, id, Nothing)))
    End Function

    ''' <summary>
    ''' Sends one message and waits SessionTime for the answer with the same ID (the msgID of SNMPv3,
    ''' the request ID of SNMPv1). It gives the answer's fields, or Nothing when none came.
    ''' </summary>
    Private Function exchange(ByVal ip As String, ByVal request As Byte(), ByVal id As Integer) As List(Of BerItem)
        Dim target As New IPEndPoint(IPAddress.Parse(ip), Port)
        Dim deadline As Date = Date.UtcNow.AddMilliseconds(SessionTime / 1000)
        Using client As New UdpClient(target.AddressFamily)
            client.Client.ReceiveTimeout = Math.Max(1, SessionTime \ 1000)
            ' Connected, so that only the agent's answers come in, and a closed port fails at once.
            client.Connect(target)
            client.Send(request, request.Length)
            While Date.UtcNow < deadline
                Dim source As IPEndPoint = Nothing
                Dim answer As List(Of BerItem)
                Try
                    answer = Ber.Split(Ber.Split(client.Receive(source))(0).Content)
                Catch ex As SocketException
                    Return Nothing
                End Try
                Dim idField As BerItem = Ber.Split(answer(If(answer(1).Tag = Ber.SEQUENCE_TAG, 1, 2)).Content)(0)
                If Ber.ToLong(idField.Content, True) = id Then Return answer
            End While
        End Using
        Return Nothing
    End Function
End Class

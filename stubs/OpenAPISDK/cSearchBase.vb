' Stand-in for the vendor SDK (DRADEVIO.OpenAPISDK.BaseLayer.Discovery), which can't be had:
' what its SNMP broadcast and its UPnP search share.

''' <summary>
''' Sends one request to each endpoint, then hands each new answering address to SearchCallback
''' until the time is up or the search is cancelled.
''' </summary>
Public MustInherit Class cSearchBase
    ''' <summary>
    ''' An event can't return a value in Visual Basic; a Function handler binds by relaxed
    ''' conversion.
    ''' </summary>
    Public Event SearchCallback(ByVal sender As Object, ByVal e As cEventArgs_Search)

    Private m_DeviceList As New List(Of String)
    Private m_Cancel As Boolean
    Private m_Running As Boolean

    ''' <summary>
    ''' True from the moment the search call returns until the last answer has been handed on.
    ''' </summary>
    Public ReadOnly Property IsBroadcastRunning As Boolean
        Get
            Return m_Running
        End Get
    End Property

    Public Sub ClearDeviceList()
        m_DeviceList.Clear()
    End Sub

    Public Sub BroadcastCancel()
        m_Cancel = True
    End Sub

    ''' <summary>
    ''' readMac gives the MAC that an answer carries; Nothing where answers carry none.
    ''' </summary>
    Protected Sub StartSearch(ByVal endpoints As IEnumerable(Of IPEndPoint), ByVal request As Byte(), ByVal time As Integer, ByVal isAsync As Boolean, ByVal readMac As Func(Of Byte(), String))
        m_Cancel = False
        m_Running = True
        Dim targets As IPEndPoint() = endpoints.ToArray()
        If isAsync Then
            Dim worker As New Threading.Thread(Sub() runSearch(targets, request, time, readMac))
            worker.IsBackground = True
            worker.Start()
        Else
            runSearch(targets, request, time, readMac)
        End If
    End Sub

    Private Sub runSearch(ByVal endpoints As IPEndPoint(), ByVal request As Byte(), ByVal time As Integer, ByVal readMac As Func(Of Byte(), String))
        Try
            Using client As New UdpClient(AddressFamily.InterNetwork)
                client.EnableBroadcast = True
                For Each endpoint As IPEndPoint In endpoints
                    client.Send(request, request.Length, endpoint)
                Next
                Dim deadline As Date = Date.UtcNow.AddMilliseconds(time)
                While Not m_Cancel AndAlso Date.UtcNow < deadline
                    ' Waits at most 100 ms at a time, so that a cancel is seen soon.
                    If Not client.Client.Poll(100 * 1000, SelectMode.SelectRead) Then Continue While
                    Dim source As IPEndPoint = Nothing
                    Dim answer As Byte()
                    Try
                        answer = client.Receive(source)
                    Catch ex As SocketException
                        Continue While
                    End Try
                    Dim address As String = source.Address.ToString()
                    If m_DeviceList.Contains(address) Then Continue While
                    m_DeviceList.Add(address)
                    Dim e As New cEventArgs_Search
                    e.deviceInfo.IPAddress = address
                    If readMac IsNot Nothing Then e.deviceInfo.MacAddress = readMac(answer)
                    RaiseEvent SearchCallback(Me, e)
                End While
            End Using
        Finally
            m_Running = False
        End Try
    End Sub
End Class

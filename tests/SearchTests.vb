' The tests wait on the stand-in devices with time limits, so no two run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The SNMP broadcast search and the UPnP search, against the stand-in devices.
''' </summary>
Public Class SearchTests
    ''' <summary>
    ''' Collects what one CSnmpSearch raises through its Handles clauses. The tests read the lists
    ''' and EndCount only after waiting on Ended.
    ''' </summary>
    Private Class Recorder
        Public WithEvents Search As New CSnmpSearch()
        Public Found As New List(Of CSNMPDevice)
        ''' <summary>
        ''' Holds the target address and v3 flag of each progress step, in the order they came. The
        ''' percent is not kept.
        ''' </summary>
        Public Progress As New List(Of Tuple(Of String, Boolean))
        ''' <summary>
        ''' Counted so a test can show that the end is raised once for the whole search, not once
        ''' per setting.
        ''' </summary>
        Public EndCount As Integer
        Public Ended As New Threading.ManualResetEventSlim()

        Private Sub onFound(ByVal device As CSNMPDevice) Handles Search.OnFoundEvent
            Found.Add(device)
        End Sub

        Private Sub onProgress(ByVal targetIp As String, ByVal isV3 As Boolean, ByVal percent As Double) Handles Search.OnNextProgress
            Progress.Add(Tuple.Create(targetIp, isV3))
        End Sub

        Private Sub onEnd() Handles Search.OnEndSearch
            EndCount += 1
            Ended.Set()
        End Sub
    End Class

    Private Shared Function setting(ByVal enableV3 As Boolean) As CSnmpSetting
        Return New CSnmpSetting With {.IPAddress = "127.0.0.1", .SubnetAddress = "255.0.0.0", .EnableV3 = enableV3,
            .CommunityName = "public", .UserName = "mfpuser", .ContextName = "", .Port = 161}
    End Function

    ''' <summary>
    ''' The filter and settings are added before Execute, and the settings keep their order. The
    ''' Recorder is returned while the search may still be running, so callers wait on Ended.
    ''' </summary>
    Private Shared Function search(ByVal timeOut As Integer, ByVal filter As String(), ByVal ParamArray settings As CSnmpSetting()) As Recorder
        Dim recorder As New Recorder()
        recorder.Search.SearchTimeOut = timeOut
        recorder.Search.SysOidFilterList.AddRange(filter)
        For Each s As CSnmpSetting In settings
            recorder.Search.SnmpSettingList.Add(s)
        Next
        recorder.Search.Execute()
        Return recorder
    End Function

    <Fact>
    Public Sub Search_BroadcastsEachSettingInOrder_AndReportsDeviceOneOnceWithItsIdentity()
        Dim recorder As Recorder = search(1, {}, setting(True), setting(False))

        Assert.True(recorder.Ended.Wait(20000))
        ' Leaves time for a second end event or a repeated device to arrive before the counts are
        ' checked.
        Threading.Thread.Sleep(700)
        Assert.Equal(1, recorder.EndCount)
        Dim device As CSNMPDevice = Assert.Single(recorder.Found)
        Assert.Equal("127.0.0.1", device.IPAddress)
        Assert.True(device.IsSearchedSnmpV3)
        Assert.Equal("1.3.6.1.4.1.18334.1.2.1.2.1.1", device.SysOID)
        Assert.Equal("mfp-one", device.SysName)
        Assert.Equal("Stand-in MFP one", device.SysDescription)
        Assert.Equal("00:11:22:33:44:55", device.MacAddress)
        Assert.Equal("localhost", device.SmbHostName)
        Assert.Equal("mfpone.example.local", device.DnsHostName)
        Assert.Equal("fd00::11", device.IPv6Global)
        Assert.Equal("fe80::211:22ff:fe33:4455", device.IPv6Local)
        Assert.Equal("http://127.0.0.1:50001/OpenAPI", device.OpenApiUri)
        Assert.Equal("https://127.0.0.1:50003/OpenAPI", device.OpenApiSslUri)
        ' The SMB host name answers a ping, so it becomes the host address.
        Assert.Equal("localhost", device.HostAddress)
        ' The v3 setting's broadcast comes first, then the v1 setting's.
        Assert.Equal(Tuple.Create("127.255.255.255", True), recorder.Progress.First())
        Assert.Equal(Tuple.Create("127.255.255.255", False), recorder.Progress.Last())

        ' A setting's own port: only device two answers on 1162, and only to private.
        Dim two As CSnmpSetting = setting(False)
        two.SubnetAddress = "255.255.255.255"
        two.CommunityName = "private"
        two.Port = 1162
        recorder = search(1, {}, two)
        Assert.True(recorder.Ended.Wait(20000))
        Assert.Equal("mfp-two", Assert.Single(recorder.Found).SysName)
    End Sub

    <Fact>
    Public Sub Search_ReportsOnlyDevicesWhoseSysObjectIdIsInTheFilter()
        ' This is device one's own SysOID. With v3 off the device is found through v1, so
        ' IsSearchedSnmpV3 is False.
        Dim matching As Recorder = search(1, {"1.3.6.1.4.1.18334.1.2.1.2.1.1"}, setting(False))
        Assert.True(matching.Ended.Wait(20000))
        Dim device As CSNMPDevice = Assert.Single(matching.Found)
        Assert.False(device.IsSearchedSnmpV3)
        Assert.Equal("mfp-one", device.SysName)
        Assert.Equal("00:11:22:33:44:55", device.MacAddress)

        ' Device one's SysOID is not in this list, so nothing is reported.
        Dim other As Recorder = search(1, {"1.3.6.1.4.1.18334.9"}, setting(False))
        Assert.True(other.Ended.Wait(20000))
        Assert.Empty(other.Found)
    End Sub

    <Fact>
    Public Sub Search_PassesOverASettingWithAMalformedAddress()
        Dim malformed As CSnmpSetting = setting(False)
        ' This address has only three parts. The search passes over the setting, still finds
        ' device one through the next setting, and ends once.
        malformed.IPAddress = "127.0.0"
        Dim recorder As Recorder = search(1, {}, malformed, setting(False))

        Assert.True(recorder.Ended.Wait(20000))
        Threading.Thread.Sleep(700)
        Assert.Equal(1, recorder.EndCount)
        Assert.Equal("mfp-one", Assert.Single(recorder.Found).SysName)
    End Sub

    <Fact>
    Public Sub CancelSearch_EndsTheSearchBeforeItsTime()
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' Uses a timeout of 30 with two settings and cancels right after Execute. The end must
        ' come within 10 seconds and be raised only once.
        Dim recorder As Recorder = search(30, {}, setting(False), setting(False))
        recorder.Search.CancelSearch()

        Assert.True(recorder.Ended.Wait(10000))
        Assert.True(watch.Elapsed.TotalSeconds < 10)
        Assert.Equal(1, recorder.EndCount)
    End Sub

    <Fact>
    Public Sub UPnPSearch_RaisesOnFoundEventForTheAnsweringDevice()
        Dim upnp As New DRADEVIO.bt.psa.v3.Library.Sdk2UPnP.CSearch()
        ' A BlockingCollection lets the test wait up to 5000 ms for the first device the handler
        ' adds.
        Dim found As New Concurrent.BlockingCollection(Of CSNMPDevice)
        AddHandler upnp.OnFoundEvent, Sub(reported) found.Add(reported)

        upnp.Execute()

        Dim device As CSNMPDevice = Nothing
        Assert.True(found.TryTake(device, 5000))
        Assert.Equal("127.0.0.1", device.IPAddress)
    End Sub
End Class

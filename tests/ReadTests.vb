''' <summary>
''' Reading one device's identity, against the stand-in devices. Device one answers on ports 161
''' and 1161 with community public and v3 user mfpuser; device two on port 1162 with community
''' private only; nothing answers on port 1163.
''' </summary>
Public Class ReadTests
    Private Const HOST As String = "127.0.0.1"
    ''' <summary>
    ''' Longer than any host name may be, so it fails without asking a name server.
    ''' </summary>
    Private Shared ReadOnly UNRESOLVABLE_NAME As New String("x"c, 300)

    Private Shared Function range(ByVal port As Integer, ByVal community As String, Optional ByVal enableV3 As Boolean = True) As CSnmpSetting
        Return New CSnmpSetting With {.IPAddress = HOST, .SubnetAddress = "255.0.0.0", .EnableV3 = enableV3,
            .CommunityName = community, .UserName = "mfpuser", .ContextName = "", .Port = port}
    End Function

    Private Shared Function settings(ByVal ParamArray items As CSnmpSetting()) As CSnmpSettingCollection
        Dim list As New CSnmpSettingCollection()
        For Each item As CSnmpSetting In items
            list.Add(item)
        Next
        Return list
    End Function

    ''' <summary>
    ''' A range for v3 alone, on device one's own port 1161.
    ''' </summary>
    Private Shared Function v3Only() As CSnmpSetting
        Dim setting As CSnmpSetting = range(1161, Nothing)
        setting.EnableV1 = False
        Return setting
    End Function

    ''' <summary>
    ''' A range whose address does not resolve.
    ''' </summary>
    Private Shared Function unresolvable() As CSnmpSetting
        Return New CSnmpSetting With {.IPAddress = UNRESOLVABLE_NAME, .SubnetAddress = "255.0.0.0", .Port = 1163}
    End Function

    Private Shared Sub assertDeviceOne(ByVal device As CSNMPDevice)
        Assert.Equal(HOST, device.IPAddress)
        Assert.Equal("1.3.6.1.4.1.18334.1.2.1.2.1.1", device.SysOID)
        Assert.Equal("mfp-one", device.SysName)
        Assert.Equal("00:11:22:33:44:55", device.MacAddress)
    End Sub

    <Fact>
    Public Sub OnlineCheck_TakesV3WhereTheProbeAnswers_ElseTheCommunity()
        Dim check As New COnlineCheck With {.Port = 161, .UserName = "mfpuser", .ContextName = "", .CommunityName = "public"}
        Dim one As CSNMPDevice = check.GetSnmpDevice(HOST, True)
        assertDeviceOne(one)
        Assert.Equal("copy,print,scan", one.SupportFunction)
        Assert.Equal("http://127.0.0.1:50001/OpenAPI", one.OpenApiUri)

        ' Device two has no v3 user, so its identity is read with the community.
        check = New COnlineCheck With {.Port = 1162, .UserName = "mfpuser", .ContextName = "", .CommunityName = "private"}
        Dim two As CSNMPDevice = check.GetSnmpDevice(HOST, True)
        Assert.Equal("mfp-two", two.SysName)
        Assert.Equal("00:AA:BB:CC:DD:EE", two.MacAddress)
        Assert.Equal("print", two.SupportFunction)
    End Sub

    <Fact>
    Public Sub OnlineCheck_GivesNothingForAHostNameThatDoesNotResolve()
        Dim check As New COnlineCheck With {.Port = 161, .UserName = "mfpuser", .ContextName = "", .CommunityName = "public"}
        Assert.Null(check.GetSnmpDevice(UNRESOLVABLE_NAME, True))
    End Sub

    <Fact>
    Public Sub DeviceMibValue2_TakesCredentialsAndPortFromTheRangeThatHoldsTheHost()
        Dim reader As New CGetDeviceMibValue2 With {.SnmpSettingList = settings(range(1162, "private", False))}
        Dim two As CSNMPDevice = reader.GetSnmpDevice(HOST)
        Assert.Equal("mfp-two", two.SysName)
        Assert.Equal(1162, two.SnmpUdpPort)
        Assert.Equal("private", two.SnmpReadCommunityName)
        Assert.Equal("mfptwo.example.local", two.DnsHostName)

        ' A range whose address does not resolve holds no host, and leaves the others in force.
        reader = New CGetDeviceMibValue2 With {.SnmpSettingList = settings(unresolvable(), range(1162, "private", False))}
        Assert.Equal("mfp-two", reader.GetSnmpDevice(HOST).SysName)

        ' With no settings, public and port 161 read device one.
        Dim one As CSNMPDevice = New CGetDeviceMibValue2().GetSnmpDevice(HOST)
        assertDeviceOne(one)
        Assert.Equal("public", one.SnmpReadCommunityName)
        Assert.Equal(161, one.SnmpUdpPort)

        ' A v3 range is read as its user.
        reader = New CGetDeviceMibValue2 With {.SnmpSettingList = settings(range(161, Nothing))}
        one = reader.GetSnmpDevice(HOST, True)
        assertDeviceOne(one)
        Assert.Equal("mfpuser", one.SnmpV3DiscoveryUserName)

        ' A range for v3 alone gives its port.
        one = New CGetDeviceMibValue2 With {.SnmpSettingList = settings(v3Only())}.GetSnmpDevice(HOST)
        assertDeviceOne(one)
        Assert.Equal(1161, one.SnmpV3UdpPort)
    End Sub

    <Fact>
    Public Sub RegistDevice_ReadsDeviceOne_AndDropsADeviceWhoseOpenApiUriIsUnsupported()
        Dim one As CSNMPDevice = New CGetDeviceMibValueForRegistDevice(HOST, "public", "mfpuser", "", 161).GetSnmpDevice()
        assertDeviceOne(one)
        Assert.True(one.IsSearchedSnmpV3)
        Assert.Equal("Lab one", one.SysLocation)
        Assert.Equal("http://127.0.0.1:50001/OpenAPI", one.OpenApiUri)
        Assert.Equal("https://127.0.0.1:50003/OpenAPI", one.OpenApiSslUri)

        ' Device two reports an OpenAPI URI whose path is just "/".
        Assert.Null(New CGetDeviceMibValueForRegistDevice(HOST, "private", "mfpuser", "", 1162).GetSnmpDevice())
    End Sub

    ''' <summary>
    ''' Runs read as the DoWork of a BackgroundWorker, cancelled first when cancel is True. It gives
    ''' the device read and the e.Cancel that read left.
    ''' </summary>
    Private Shared Function inWorker(ByVal cancel As Boolean, ByVal read As Func(Of BackgroundWorker, DoWorkEventArgs, CSNMPDevice)) As Tuple(Of CSNMPDevice, Boolean)
        Dim worker As New BackgroundWorker With {.WorkerSupportsCancellation = True}
        Dim result As Tuple(Of CSNMPDevice, Boolean) = Nothing
        Dim done As New Threading.ManualResetEventSlim()
        AddHandler worker.DoWork, Sub(sender, e)
                                      If cancel Then worker.CancelAsync()
                                      result = Tuple.Create(read(worker, e), e.Cancel)
                                  End Sub
        AddHandler worker.RunWorkerCompleted, Sub(sender, e) done.Set()
        worker.RunWorkerAsync()
        Assert.True(done.Wait(30000))
        Return result
    End Function

    <Fact>
    Public Sub UpdateHost_ReadsDeviceOneFromABackgroundWorker()
        Dim reader As New CGetDeviceMibValueForUpdateHost With {.SnmpSettingList = settings(range(161, "public"))}
        Dim one As CSNMPDevice = inWorker(False, Function(worker, e) reader.GetSnmpDevice(worker, e, HOST)).Item1
        assertDeviceOne(one)
        Assert.Equal("localhost", one.SmbHostName)
        Assert.Equal("mfpone.example.local", one.DnsHostName)
        Assert.Equal("127.0.0.1", one.IPv4Address)

        ' A range whose address does not resolve is passed over, and a range for v3 alone gives
        ' its port.
        reader = New CGetDeviceMibValueForUpdateHost With {.SnmpSettingList = settings(unresolvable(), v3Only())}
        one = inWorker(False, Function(worker, e) reader.GetSnmpDevice(worker, e, HOST)).Item1
        assertDeviceOne(one)
        Assert.Equal(1161, one.SnmpV3UdpPort)
    End Sub

    <Fact>
    Public Sub UpdateHost_FallsBackToTheCommunity_WhenV3GivesNoMac()
        Dim reader As New CGetDeviceMibValueForUpdateHost With {.SnmpSettingList = settings(range(1162, "private"))}
        Dim two As CSNMPDevice = inWorker(False, Function(worker, e) reader.GetSnmpDevice(worker, e, HOST, True)).Item1
        Assert.Equal("mfp-two", two.SysName)
        Assert.Equal("00:AA:BB:CC:DD:EE", two.MacAddress)
    End Sub

    <Fact>
    Public Sub UpdateHost_GivesNothingWithCancelSet_OnceTheWorkerIsCancelled()
        Dim reader As New CGetDeviceMibValueForUpdateHost()
        Dim result As Tuple(Of CSNMPDevice, Boolean) = inWorker(True, Function(worker, e) reader.GetSnmpDevice(worker, e, HOST, False))
        Assert.Null(result.Item1)
        Assert.True(result.Item2)
    End Sub

    <Fact>
    Public Sub UpdateHost_GivesTheBareDevice_WhenNoMacAnswers()
        Dim reader As New CGetDeviceMibValueForUpdateHost With {.SnmpSettingList = settings(range(1163, "public"))}
        Dim bare As CSNMPDevice = inWorker(False, Function(worker, e) reader.GetSnmpDevice(worker, e, HOST)).Item1
        Assert.Equal(HOST, bare.IPAddress)
        Assert.Equal(1163, bare.SnmpUdpPort)
        Assert.Equal("public", bare.SnmpReadCommunityName)
        Assert.Null(bare.MacAddress)
        Assert.Null(bare.SysName)
    End Sub

    <Fact>
    Public Sub Import_ReadsDeviceOne_WhenSnmpSettingIsLeftUnset()
        Dim reader As New CGetMibValueForImport With {.SnmpSettingList = settings(range(161, "public"))}
        Dim one As CSNMPDevice = reader.GetSnmpDevice(HOST, True)
        assertDeviceOne(one)
        Assert.True(one.IsSearchedSnmpV3)
        Assert.Equal("mfpuser", one.SnmpV3DiscoveryUserName)
        Assert.Equal("http://127.0.0.1:50001/OpenAPI", one.OpenApiUri)
    End Sub

    <Fact>
    Public Sub Import_PassesOverACandidateThatDoesNotAnswer_AndKeepsTheCredentialsOfTheOneThatDid()
        Dim reader As New CGetMibValueForImport With {.SnmpSettingList = settings(range(1163, "public")), .SnmpSetting = range(1162, "private")}
        Dim two As CSNMPDevice = reader.GetSnmpDevice(HOST, True)
        Assert.Equal("mfp-two", two.SysName)
        Assert.False(two.IsSearchedSnmpV3)
        Assert.Equal(1162, two.SnmpUdpPort)
        Assert.Equal("private", two.SnmpReadCommunityName)
    End Sub
End Class

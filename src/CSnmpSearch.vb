' Runs an SNMP broadcast search over each entry of SnmpSettingList in turn and reports devices
' through events. Execute resets state and calls startExecute, which starts one broadcast for the
' current setting plus a timer. OnTimer raises progress on every tick. When the broadcast ends, it
' advances the index and calls startExecute again, until the list is used up or the search is
' cancelled; either case raises OnEndSearch. Each broadcast reply reaches onSEARCH_CALLBACK, which
' reads more values from the device, applies the sysOID filter and the per-search duplicate check,
' and raises OnFoundEvent.
Imports DRADEVIO.OpenAPISDK
Imports DRADEVIO.OpenAPISDK.BaseLayer.Discovery
Imports DRADEVIO.bt.psa.v3.Library.Sdk2Snmp.Setting
Imports DRADEVIO.bt.psa.v3.Library.Sdk2Snmp.Utility

Public Class CSnmpSearch
    Public Event OnFoundEvent(ByVal SNMPDevice As CSNMPDevice)
    Public Event OnEndSearch()
    Public Event OnNextProgress(ByVal TargetIp As String, ByVal IsV3 As Boolean, ByVal Percent As Double)
    ''' <summary>
    ''' Passed to the broadcast as SearchTimeOut * 1000 for each setting, and also used in the
    ''' progress estimate.
    ''' </summary>
    Public SearchTimeOut As Integer = 10

    ''' <summary>
    ''' When non-empty, only devices whose sysOID exactly equals one of these strings are reported;
    ''' when empty, every device is reported.
    ''' </summary>
    Public SysOidFilterList As Collections.Specialized.StringCollection

    Public SnmpSettingList As Setting.CSnmpSettingCollection

    ''' <summary>
    ''' New and Execute both reset it to zero.
    ''' </summary>
    Private nCurrentSearchSettingIndex As Integer = 0
    Const DEFAULT_FILTER_STRING As String = "1.3.6.1.4.1.18334"
    'sysOID
    Const OID_SYSOID As String = "1.3.6.1.2.1.1.2.0"
    'sysName
    Const OID_SYSNAME As String = "1.3.6.1.2.1.1.5.0"
    'sysDescr
    Const OID_SYSDESCR As String = "1.3.6.1.2.1.1.1.0"
    'aczMacAddress
    Const OID_PHYSADDRESS As String = "1.3.6.1.2.1.2.2.1.6.1"

    Const OID_SMBHOSTNAME As String = "1.3.6.1.4.1.18334.1.1.2.1.5.10.1.1.4.1"
    'aczDnsHostName
    Const OID_DNSHOSTNAME As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.12.1"
    'aczDnsDomainName
    Const OID_DNSDOMAINNAME As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.13.1"
    'aczIpv6Stateless 
    Const OID_IPV6GLOBAL As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.4.1.3.1"
    'aczIpv6Link
    Const OID_IPV6LOCAL As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.4.1.4.1"
    'aczIpAddress
    Const OID_IPV4 As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.3.1"

    Const OID_OAPURI As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.8.1.1.5.1"
    Const OID_OAPSSLURI As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.8.1.1.6.1"


    Private m_Sdk2Snmp As Snmp

    Private m_CurrentSearchSetting As CSnmpSetting
    ''' <summary>
    ''' Replaced by a new timer for each setting; OnTimer stops the current one before moving on.
    ''' </summary>
    Private m_AliveTimer As Threading.Timer
    ''' <summary>
    ''' Set by CancelSearch but checked only in startExecute, so a cancel takes effect at the next
    ''' switch between settings.
    ''' </summary>
    Private m_Canceled As Boolean = False
    ''' <summary>
    ''' Timer period in milliseconds, which is also the tick size for the progress estimate.
    ''' </summary>
    Private Const TIMER_INTERVAL = 500
    ''' <summary>
    ''' IPs already reported in this search. A device that answers under two settings is reported
    ''' once, carrying the first setting's credentials.
    ''' </summary>
    Private m_DiscoveredIpList As New Collections.Specialized.StringCollection

    ''' <summary>
    ''' Progress in percent, advanced by m_ProgressIncrementValue on each timer tick.
    ''' </summary>
    Private m_CurrentProgressValue As Double
    Private m_ProgressIncrementValue As Double


    Public Sub New()
        SnmpSettingList = New Setting.CSnmpSettingCollection()
        SysOidFilterList = New Collections.Specialized.StringCollection()
        nCurrentSearchSettingIndex = 0
        m_Sdk2Snmp = New Snmp()
        m_Sdk2Snmp.SessionTime = 500 * 1000
    End Sub

    Public Sub Execute()
        m_Canceled = False
        nCurrentSearchSettingIndex = 0
        ' Removing the handler first keeps a repeated Execute from attaching it twice, which would
        ' deliver each reply twice.
        RemoveHandler m_Sdk2Snmp.SearchCallback, AddressOf onSEARCH_CALLBACK
        AddHandler m_Sdk2Snmp.SearchCallback, AddressOf onSEARCH_CALLBACK
        m_Sdk2Snmp.ClearDeviceList()
        m_DiscoveredIpList.Clear()

        m_CurrentProgressValue = 0
        ' Expected number of ticks for the whole search. For example, SearchTimeOut 10 and two
        ' settings give 10*1000*2/500 = 40 ticks, so each tick adds 100/40 = 2.5 percent.
        Dim nDelayCount As Double = (SearchTimeOut * 1000 * SnmpSettingList.Count) / TIMER_INTERVAL
        If nDelayCount > 0 Then
            m_ProgressIncrementValue = 100 / nDelayCount
        Else
            ' With no settings or a zero timeout, progress stays at 0; with no settings,
            ' startExecute ends the search at once.
            m_ProgressIncrementValue = 0
        End If

        startExecute()
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread every TIMER_INTERVAL ms. The value reported is the one before
    ''' this tick's step, so the first report is 0.
    ''' </summary>
    Private Sub OnTimer(ByVal state As Object)
        RaiseEvent OnNextProgress(m_CurrentSearchSetting.BroadCastAddress, m_CurrentSearchSetting.EnableV3, m_CurrentProgressValue)

        m_CurrentProgressValue += m_ProgressIncrementValue
        ' The estimate overshoots when a broadcast runs longer than expected, so it is capped at
        ' 100.
        If m_CurrentProgressValue > 100 Then
            m_CurrentProgressValue = 100
        End If

        ' While the broadcast runs, only progress is reported. Once it stops, the timer is halted
        ' before the next setting starts.
        If m_Sdk2Snmp.IsBroadcastRunning Then
        Else
            m_AliveTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            nCurrentSearchSettingIndex += 1
            startExecute()
        End If
    End Sub
    ''' <summary>
    ''' Sets the flag and stops the running broadcast. The next timer tick then sees the broadcast
    ''' has ended, and startExecute raises OnEndSearch. Errors from BroadcastCancel are ignored.
    ''' </summary>
    Public Sub CancelSearch()
        If m_Sdk2Snmp Is Nothing Then Exit Sub
        Try
            m_Canceled = True
            m_Sdk2Snmp.BroadcastCancel()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Starts the broadcast for the setting at nCurrentSearchSettingIndex. Raises OnEndSearch
    ''' instead when the index is past the last setting or the search was cancelled.
    ''' </summary>
    Private Sub startExecute()
        If nCurrentSearchSettingIndex > SnmpSettingList.Count - 1 Then
            RaiseEvent OnEndSearch()
        Else
            If m_Canceled Then
                RaiseEvent OnEndSearch()
            Else
                m_CurrentSearchSetting = SnmpSettingList(nCurrentSearchSettingIndex)
                m_Sdk2Snmp.BroadCastTime = SearchTimeOut * 1000
                m_Sdk2Snmp.Port = m_CurrentSearchSetting.Port
                If m_CurrentSearchSetting.EnableV3 Then
                    ' The v3 broadcast uses the user and context names, and the other uses the
                    ' community name. The target is the broadcast address derived from the
                    ' setting's IP and mask.
                    m_Sdk2Snmp.Broadcast(New String() {m_CurrentSearchSetting.BroadCastAddress}, m_CurrentSearchSetting.UserName, m_CurrentSearchSetting.ContextName, True)
                Else
                    m_Sdk2Snmp.Broadcast(New String() {m_CurrentSearchSetting.BroadCastAddress}, m_CurrentSearchSetting.CommunityName, True)
                End If
                ' A due time of 0 fires the first tick at once, so progress 0 is reported right
                ' away.
                m_AliveTimer = New Threading.Timer(AddressOf OnTimer, Nothing, 0, TIMER_INTERVAL)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Handles one broadcast reply: builds a device from the reply's IP and MAC plus the current
    ''' setting's credentials, then queries the device directly. Every exit returns the default 0.
    ''' </summary>
    Private Function onSEARCH_CALLBACK(ByVal sender As Object, ByVal e As cEventArgs_Search) As Integer
        ' Replies without an IP cannot be queried and are dropped.
        If e.deviceInfo.IPAddress Is Nothing Then Exit Function
        Dim SNMPDevice As New CSNMPDevice()
        SNMPDevice.IPAddress = e.deviceInfo.IPAddress
        SNMPDevice.MacAddress = e.deviceInfo.MacAddress

        ' The credentials come from whichever setting is being searched when the reply arrives,
        ' and are stored on the device for later reads.
        SNMPDevice.SnmpReadCommunityName = m_CurrentSearchSetting.CommunityName
        SNMPDevice.SnmpUdpPort = m_CurrentSearchSetting.Port

        SNMPDevice.SnmpV3DiscoveryUserName = m_CurrentSearchSetting.UserName
        SNMPDevice.SnmpV3ContextName = m_CurrentSearchSetting.ContextName
        SNMPDevice.SnmpV3UdpPort = m_CurrentSearchSetting.Port
        SNMPDevice.IsSearchedSnmpV3 = m_CurrentSearchSetting.EnableV3

        Dim CommunityName As String = m_CurrentSearchSetting.CommunityName

        ' Identity values use v3 when the current setting searches with v3, and the community name
        ' otherwise.
        If m_CurrentSearchSetting.EnableV3 Then
            Dim UserName As String = m_CurrentSearchSetting.UserName
            Dim ContextName As String = m_CurrentSearchSetting.ContextName
            SNMPDevice.SysDescription = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, UserName, ContextName, OID_SYSDESCR)

            SNMPDevice.SysOID = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, UserName, ContextName, OID_SYSOID)
            SNMPDevice.SysName = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, UserName, ContextName, OID_SYSNAME)
            ' The MAC from the reply is overwritten by this read, whatever it returns.
            SNMPDevice.MacAddress = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, UserName, ContextName, OID_PHYSADDRESS)

        Else
            SNMPDevice.SysDescription = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, CommunityName, OID_SYSDESCR)

            SNMPDevice.SysOID = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, CommunityName, OID_SYSOID)
            SNMPDevice.SysName = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, CommunityName, OID_SYSNAME)
            SNMPDevice.MacAddress = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, CommunityName, OID_PHYSADDRESS)
        End If


        If SNMPDevice.MacAddress IsNot Nothing Then
            SNMPDevice.MacAddress = SNMPDevice.MacAddress.Replace("."c, ":"c)
        End If
        ' These values are read with the community name, whichever version found the device.
        SNMPDevice.SmbHostName = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, CommunityName, OID_SMBHOSTNAME)
        SNMPDevice.IPv6Global = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, CommunityName, OID_IPV6GLOBAL)
        SNMPDevice.IPv6Local = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, CommunityName, OID_IPV6LOCAL)

        SNMPDevice.OpenApiUri = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, CommunityName, OID_OAPURI)
        SNMPDevice.OpenApiSslUri = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, CommunityName, OID_OAPSSLURI)


        Dim dns_host_name As String = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, CommunityName, OID_DNSHOSTNAME)
        Dim dns_domain_name As String = m_Sdk2Snmp.PingCheckOids(SNMPDevice.IPAddress, CommunityName, OID_DNSDOMAINNAME)
        ' Combines the two DNS parts into DnsHostName; see setDnsHostName.
        setDnsHostName(SNMPDevice, dns_host_name, dns_domain_name)

        ' The filter and duplicate checks run after all reads, so a filtered or repeated device
        ' still costs every query.
        If SysOidFilterList.Count > 0 Then
            If SysOidFilterList.Contains(SNMPDevice.SysOID) = False Then
                Exit Function
            End If
        End If

        If m_DiscoveredIpList.Contains(SNMPDevice.IPAddress) Then
            Exit Function
        End If

        ' HostAddress is set only for devices that will be reported, because setting it may cost a
        ' ping.
        setHostAddress(SNMPDevice)
        m_DiscoveredIpList.Add(SNMPDevice.IPAddress)
        RaiseEvent OnFoundEvent(SNMPDevice)
    End Function
    ''' <summary>
    ''' Joins host and domain with a dot only when both are non-empty. For example, host and corp
    ''' give host.corp, host and an empty domain give host, and two Nothing values give an empty
    ''' string.
    ''' </summary>
    Private Sub setDnsHostName(ByVal oSnmpDevice As CSNMPDevice, ByVal sDnsHostName As String, ByVal sDnsDomainName As String)

        If sDnsHostName Is Nothing OrElse String.Empty.Equals(sDnsHostName) OrElse sDnsDomainName Is Nothing OrElse String.Empty.Equals(sDnsDomainName) Then
            oSnmpDevice.DnsHostName = String.Format("{0}{1}", sDnsHostName, sDnsDomainName)
        Else
            oSnmpDevice.DnsHostName = String.Format("{0}.{1}", sDnsHostName, sDnsDomainName)
        End If
    End Sub


    ''' <summary>
    ''' HostAddress defaults to the IP. It becomes the SMB host name only when a 200 ms ping to that
    ''' name succeeds, which shows the name resolves and the device answers.
    ''' </summary>
    Private Sub setHostAddress(ByVal oSnmpDevice As CSNMPDevice)
        Dim sIPv4 As String = oSnmpDevice.IPAddress
        Dim sHostName As String = oSnmpDevice.SmbHostName

        oSnmpDevice.HostAddress = sIPv4

        Dim oPing As System.Net.NetworkInformation.Ping = New System.Net.NetworkInformation.Ping()
        If sHostName Is Nothing OrElse "".Equals(sHostName.Trim()) Then
            Exit Sub
        End If

        Dim oPingReply As System.Net.NetworkInformation.PingReply = Nothing
        Try
            ' A name that cannot be resolved makes Send throw, and the IP is kept.
            oPingReply = oPing.Send(sHostName, 200)
        Catch ex As Exception
            Exit Sub
        End Try
        If oPingReply.Status = System.Net.NetworkInformation.IPStatus.Success Then
            oSnmpDevice.HostAddress = sHostName
        End If
    End Sub

End Class

''' <summary>
''' Reads identifying MIB values from a network device over SNMP and packs them into a
''' Setting.CSNMPDevice. The one-argument GetSnmpDevice first rewrites each configured setting's
''' address to its resolved IP. It then resolves the target, asks getEnableV3 whether a V3 range
''' covers it, and hands on to the two-argument overload. That overload takes port, community, V3
''' user and context from the first matching entry of SnmpSettingList, or from the defaults. It
''' tries V3 reads when asked, falls back to community reads when no MAC came back, and then fills
''' in address, DNS name and MAC. One Snmp object serves every call, and its Port is reset on each
''' lookup.
''' </summary>
Public Class CGetDeviceMibValue2
    ''' <summary>
    ''' Ranges that choose credentials and port. Every get* helper walks this list in order and the
    ''' first matching entry wins, so entry order decides overlapping ranges.
    ''' </summary>
    Private m_SnmpSettingList As DRADEVIO.bt.psa.v3.Library.Sdk2Snmp.Setting.CSnmpSettingCollection

    Private Const OID_SYSOID As String = "1.3.6.1.2.1.1.2.0"
    Private Const OID_SYSNAME As String = "1.3.6.1.2.1.1.5.0"
    Private Const OID_SYSDESCR As String = "1.3.6.1.2.1.1.1.0"
    Private Const OID_PHYSADDRESS As String = "1.3.6.1.2.1.2.2.1.6.1"
    Private Const OID_SMBHOSTNAME As String = "1.3.6.1.4.1.18334.1.1.2.1.5.10.1.1.4.1"
    Private Const OID_DNSHOSTNAME As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.12.1"
    Private Const OID_DNSDOMAINNAME As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.13.1"
    Private Const OID_IPV6GLOBAL As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.4.1.3.1"
    Private Const OID_IPV6LOCAL As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.4.1.4.1"
    Private Const OID_IPV4 As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.3.1"

    ''' <summary>
    ''' Shared by every lookup; its Port is overwritten per call in GetSnmpDevice, so the port set
    ''' last applies to all reads that follow.
    ''' </summary>
    Private m_Sdk2Snmp As OpenAPISDK.BaseLayer.Discovery.Snmp
    Private Const DEFAULT_V3_USERNAME As String = "public"
    Private Const DEFAULT_V3_CONTEXTNAME As String = ""
    Private Const DEFAULT_V1_COMMUNITYNAME As String = "public"
    Private Const DEFAULT_PORT As Integer = 161

    Public Property SnmpSettingList As DRADEVIO.bt.psa.v3.Library.Sdk2Snmp.Setting.CSnmpSettingCollection
        Get
            Return m_SnmpSettingList
        End Get
        Set(ByVal value As DRADEVIO.bt.psa.v3.Library.Sdk2Snmp.Setting.CSnmpSettingCollection)
            m_SnmpSettingList = value
        End Set
    End Property

    Public Sub New()
        ' Starts empty, so until the caller fills it every lookup uses the DEFAULT_ constants and
        ' the one-argument overload never chooses V3.
        SnmpSettingList = New Setting.CSnmpSettingCollection
        m_Sdk2Snmp = New OpenAPISDK.BaseLayer.Discovery.Snmp()
        m_Sdk2Snmp.SessionTime = 500000
    End Sub


    ''' <summary>
    ''' Resolves hostAddress, decides V3 from the configured ranges and delegates; returns Nothing
    ''' when the name cannot be resolved. The loop below changes the shared settings in place, so
    ''' later range checks compare IP with IP.
    ''' </summary>
    Public Function GetSnmpDevice(ByVal hostAddress As String) As Setting.CSNMPDevice
        '↓ 将hostname转化为ip
        For Each oSnmpSetting As Setting.CSnmpSetting In m_SnmpSettingList
            Dim ips() As Net.IPAddress
            Try
                ips = Net.Dns.GetHostAddresses(oSnmpSetting.IPAddress)
            Catch ex As Exception
                ' A setting whose address cannot be resolved is passed over and holds no host.
                Continue For
            End Try
            If (ips Is Nothing) OrElse (ips.Length = 0) Then
                Continue For
            Else
                ' Only the first resolved address is kept, and the entry stays altered for later
                ' calls.
                oSnmpSetting.IPAddress = ips(0).ToString
            End If
        Next
        '↑ 将hostname转化为ip
        Dim targetIps() As Net.IPAddress
        Try
            targetIps = Net.Dns.GetHostAddresses(hostAddress)
        Catch ex As Exception
            Return Nothing
        End Try


        If (targetIps Is Nothing) OrElse (targetIps.Length = 0) Then
            Return Nothing
        End If

        ' The first resolved address stands for the host; any further addresses of the name are
        ' ignored.
        Dim targetip As String = targetIps(0).ToString
        Dim enableV3 As Boolean = getEnableV3(targetip)

        ' The overload resolves targetip again; for an IP string that gives the same address back.
        Return GetSnmpDevice(targetip, enableV3)
    End Function

    ''' <summary>
    ''' Builds the device record for hostAddress, returning Nothing only when resolution fails or
    ''' yields no address.
    ''' </summary>
    Public Function GetSnmpDevice(ByVal hostAddress As String, ByVal enableV3 As Boolean) As Setting.CSNMPDevice
        Dim oSnmpDevice As New Setting.CSNMPDevice
        Dim ips() As Net.IPAddress
        Try
            ips = Net.Dns.GetHostAddresses(hostAddress)
        Catch ex As Exception
            Return Nothing
        End Try


        If (ips Is Nothing) OrElse (ips.Length = 0) Then
            Return Nothing
        End If
        oSnmpDevice.IPAddress = ips(0).ToString
        ' Set on the shared Snmp object before any read, so every PingCheckOids call below goes to
        ' this host's configured port, or to 161.
        m_Sdk2Snmp.Port = getPort(oSnmpDevice.IPAddress)


        ' All three lookups fall back to defaults when no range matches; an unmatched host gets
        ' community and V3 user public.
        Dim sSnmpCommunity As String = getCommunityName(oSnmpDevice.IPAddress)
        Dim userName As String = getUserName(oSnmpDevice.IPAddress)
        Dim contextName As String = getContextName(oSnmpDevice.IPAddress)

        oSnmpDevice.SnmpV3ContextName = contextName
        oSnmpDevice.SnmpV3DiscoveryUserName = userName
        oSnmpDevice.SnmpV3UdpPort = m_Sdk2Snmp.Port
        oSnmpDevice.SnmpUdpPort = m_Sdk2Snmp.Port
        oSnmpDevice.SnmpReadCommunityName = sSnmpCommunity

        ' With V3 on, the core identity values are read with user and context; a MAC that comes
        ' back empty sends the flow into the community block below.
        If enableV3 Then
            oSnmpDevice.SysDescription = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, userName, contextName, OID_SYSDESCR)
            oSnmpDevice.SysOID = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, userName, contextName, OID_SYSOID)
            oSnmpDevice.SysName = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, userName, contextName, OID_SYSNAME)
            oSnmpDevice.MacAddress = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, userName, contextName, OID_PHYSADDRESS)
            oSnmpDevice.IPv4Address = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, userName, contextName, OID_IPV4)
        End If

        'SnmpV1, OR original community case.
        If ((oSnmpDevice.MacAddress = Nothing) OrElse (oSnmpDevice.MacAddress = "")) AndAlso (sSnmpCommunity IsNot Nothing) Then
            ' This runs whenever no MAC came back and a community is known, which includes
            ' every such call with V3 off. Values from the V3 reads above are replaced here.
            oSnmpDevice.SysDescription = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, sSnmpCommunity, OID_SYSDESCR)
            oSnmpDevice.SysOID = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, sSnmpCommunity, OID_SYSOID)
            oSnmpDevice.SysName = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, sSnmpCommunity, OID_SYSNAME)
            oSnmpDevice.MacAddress = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, sSnmpCommunity, OID_PHYSADDRESS)

            oSnmpDevice.IPv4Address = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, sSnmpCommunity, OID_IPV4)
        End If
        ' These three reads always use the community form, even for a host handled over V3.
        oSnmpDevice.SmbHostName = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, sSnmpCommunity, OID_SMBHOSTNAME)
        oSnmpDevice.IPv6Global = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, sSnmpCommunity, OID_IPV6GLOBAL)
        oSnmpDevice.IPv6Local = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, sSnmpCommunity, OID_IPV6LOCAL)

        'if oid not get well, try snmpv1
        If oSnmpDevice.IPv4Address Is Nothing Then
            ' When the community block above was skipped, this is the first community read of the
            ' IPv4 OID; otherwise it repeats the same read.
            oSnmpDevice.IPv4Address = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, sSnmpCommunity, OID_IPV4)
        End If

        If oSnmpDevice.IPv4Address Is Nothing Then
            ' Last resort: the resolved address, so IPv4Address is never Nothing on return.
            oSnmpDevice.IPv4Address = oSnmpDevice.IPAddress
        End If
        'dns host, domain
        Dim sDnsHostName As String
        Dim sDnsDomainName As String
        ' Both DNS parts are read with the community, whichever protocol filled the core values.
        sDnsHostName = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, sSnmpCommunity, OID_DNSHOSTNAME)
        sDnsDomainName = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, sSnmpCommunity, OID_DNSDOMAINNAME)
        setDnsHostName(oSnmpDevice, sDnsHostName, sDnsDomainName)

        If oSnmpDevice.MacAddress IsNot Nothing Then
            ' Dots become colons, e.g. 00.1A.2B turns into 00:1A:2B; a Nothing MAC is left as it
            ' is.
            oSnmpDevice.MacAddress = oSnmpDevice.MacAddress.Replace("."c, ":"c)
        End If

        Return oSnmpDevice

    End Function
    Private Sub setDnsHostName(ByVal oSnmpDevice As Setting.CSNMPDevice,
                       ByVal sDnsHostName As String,
                       ByVal sDnsDomainName As String)
        ' The dot goes in only when both parts are non-empty. Host printer with domain corp.local
        ' gives printer.corp.local, host printer with no domain gives printer, and two Nothing
        ' parts give an empty name because String.Format writes Nothing as nothing.
        If sDnsHostName IsNot Nothing AndAlso Not String.Empty.Equals(sDnsHostName) AndAlso sDnsDomainName IsNot Nothing AndAlso Not String.Empty.Equals(sDnsDomainName) Then
            oSnmpDevice.DnsHostName = String.Format("{0}.{1}", sDnsHostName, sDnsDomainName)
        Else
            oSnmpDevice.DnsHostName = String.Format("{0}{1}", sDnsHostName, sDnsDomainName)
        End If
    End Sub
    ''' <summary>
    ''' Only entries with EnableV3 count; the first covering range supplies the user, otherwise
    ''' DEFAULT_V3_USERNAME.
    ''' </summary>
    Private Function getUserName(ByVal hostAddress As String) As String
        For Each oSnmpSetting As Setting.CSnmpSetting In SnmpSettingList
            If oSnmpSetting.EnableV3 AndAlso Utility.IPUtility.IsTargetRange(hostAddress, oSnmpSetting.IPAddress, oSnmpSetting.SubnetAddress) Then
                Return oSnmpSetting.UserName
            End If
        Next
        Return DEFAULT_V3_USERNAME
    End Function
    ''' <summary>
    ''' Same test as getUserName, so user and context always come from the same entry.
    ''' </summary>
    Private Function getContextName(ByVal hostAddress As String) As String
        For Each oSnmpSetting As Setting.CSnmpSetting In SnmpSettingList
            If oSnmpSetting.EnableV3 AndAlso Utility.IPUtility.IsTargetRange(hostAddress, oSnmpSetting.IPAddress, oSnmpSetting.SubnetAddress) Then
                Return oSnmpSetting.ContextName
            End If
        Next
        Return DEFAULT_V3_CONTEXTNAME
    End Function
    ''' <summary>
    ''' Uses the same test as getUserName and getContextName, so True here means those two return
    ''' the matched entry's values rather than the defaults.
    ''' </summary>
    Private Function getEnableV3(ByVal hostAddress As String) As Boolean
        For Each oSnmpSetting As Setting.CSnmpSetting In SnmpSettingList
            If oSnmpSetting.EnableV3 AndAlso Utility.IPUtility.IsTargetRange(hostAddress, oSnmpSetting.IPAddress, oSnmpSetting.SubnetAddress) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Only entries with EnableV1 count, so a host covered solely by a V3 entry still gets the
    ''' default community, which keeps the community reads in GetSnmpDevice going.
    ''' </summary>
    Private Function getCommunityName(ByVal hostAddress As String) As String
        For Each oSnmpSetting As Setting.CSnmpSetting In SnmpSettingList
            If oSnmpSetting.EnableV1 AndAlso Utility.IPUtility.IsTargetRange(hostAddress, oSnmpSetting.IPAddress, oSnmpSetting.SubnetAddress) Then
                Return oSnmpSetting.CommunityName
            End If
        Next
        Return DEFAULT_V1_COMMUNITYNAME
    End Function
    ''' <summary>
    ''' The first entry with either protocol enabled whose range covers the host supplies the port;
    ''' otherwise 161.
    ''' </summary>
    Private Function getPort(ByVal hostAddress As String) As Integer
        For Each oSnmpSetting As Setting.CSnmpSetting In SnmpSettingList
            ' A range configured for V3 alone gives its port too.
            If (oSnmpSetting.EnableV1 OrElse oSnmpSetting.EnableV3) AndAlso Utility.IPUtility.IsTargetRange(hostAddress, oSnmpSetting.IPAddress, oSnmpSetting.SubnetAddress) Then
                Return oSnmpSetting.Port
            End If
        Next
        Return DEFAULT_PORT
    End Function

End Class


''' <summary>
''' Reads the same identity values for one fixed host, plus location and the OpenAPI URIs, using the
''' credentials and port given to the constructor instead of a settings list. GetSnmpDevice chooses
''' V3 or community reads by probing the device, and drops the device when isUrlNotSupported reports
''' True for its URI.
''' </summary>
Public Class CGetDeviceMibValueForRegistDevice
    Private Const OID_SYSOID As String = "1.3.6.1.2.1.1.2.0"
    Private Const OID_SYSNAME As String = "1.3.6.1.2.1.1.5.0"
    Private Const OID_SYSLOCATION As String = "1.3.6.1.2.1.1.6.0"
    Private Const OID_SYSDESCR As String = "1.3.6.1.2.1.1.1.0"
    Private Const OID_PHYSADDRESS As String = "1.3.6.1.2.1.2.2.1.6.1"
    Private Const OID_SMBHOSTNAME As String = "1.3.6.1.4.1.18334.1.1.2.1.5.10.1.1.4.1"
    Private Const OID_DNSHOSTNAME As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.12.1"
    Private Const OID_DNSDOMAINNAME As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.13.1"
    Private Const OID_IPV6GLOBAL As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.4.1.3.1"
    Private Const OID_IPV6LOCAL As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.4.1.4.1"
    Private Const OID_IPV4 As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.3.1"
    Private Const OID_OAPURI As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.8.1.1.5.1"
    Private Const OID_OAPSSLURI As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.8.1.1.6.1"
    Private m_Sdk2Snmp As OpenAPISDK.BaseLayer.Discovery.Snmp
    Private m_HostAddress As String
    Private m_Community As String
    Private m_V3User As String
    Private m_V3Context As String
    Private m_Port As Integer
    ''' <summary>
    ''' Stores the parameters for GetSnmpDevice; the port goes both to the Snmp object, where it
    ''' stays for every read, and to the record's two port fields.
    ''' </summary>
    Public Sub New(ByVal hostAddress As String, ByVal community As String, ByVal v3user As String, ByVal v3context As String, ByVal port As Integer)
        m_Sdk2Snmp = New OpenAPISDK.BaseLayer.Discovery.Snmp()
        m_Sdk2Snmp.SessionTime = 500000
        m_Sdk2Snmp.Port = port
        m_HostAddress = hostAddress
        m_Community = community
        m_V3User = v3user
        m_V3Context = v3context
        m_Port = port
    End Sub
    Public Function GetSnmpDevice() As Setting.CSNMPDevice
        ' Connection parameters are copied first so they appear on the record whichever branch
        ' runs; Nothing is still returned when the host cannot be resolved.
        Dim oSnmpDevice As New Setting.CSNMPDevice
        oSnmpDevice.SnmpReadCommunityName = m_Community
        oSnmpDevice.SnmpUdpPort = m_Port
        oSnmpDevice.SnmpV3DiscoveryUserName = m_V3User
        oSnmpDevice.SnmpV3ContextName = m_V3Context
        oSnmpDevice.SnmpV3UdpPort = m_Port
        '↓ 将hostname转化为ip
        Dim ips() As Net.IPAddress
        Try
            ips = Net.Dns.GetHostAddresses(m_HostAddress)
        Catch ex As Exception
            Return Nothing
        End Try


        If (ips Is Nothing) OrElse (ips.Length = 0) Then
            Return Nothing
        Else
            oSnmpDevice.IPAddress = ips(0).ToString
        End If
        '↑ 将hostname转化为ip
        Dim searchOptV3 As Boolean = False
        'if SnmpV3 parameter exists and SnmpV3 is supported then use SnmpV3
        Dim oidval As String = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_V3User, m_V3Context, OID_SYSOID)
        If (oidval IsNot Nothing) AndAlso (oidval.Length <> 0) Then
            searchOptV3 = True
        End If
        If searchOptV3 Then
            ' IsSearchedSnmpV3 records which branch filled the core values; SysOID is read again
            ' even though the probe already returned it.
            oSnmpDevice.IsSearchedSnmpV3 = True
            oSnmpDevice.SysDescription = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_V3User, m_V3Context, OID_SYSDESCR)
            oSnmpDevice.SysOID = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_V3User, m_V3Context, OID_SYSOID)
            oSnmpDevice.SysName = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_V3User, m_V3Context, OID_SYSNAME)
            oSnmpDevice.SysLocation = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_V3User, m_V3Context, OID_SYSLOCATION)
            oSnmpDevice.MacAddress = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_V3User, m_V3Context, OID_PHYSADDRESS)
            oSnmpDevice.IPv4Address = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_V3User, m_V3Context, OID_IPV4)
        Else
            oSnmpDevice.IsSearchedSnmpV3 = False
            oSnmpDevice.SysDescription = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_Community, OID_SYSDESCR)
            oSnmpDevice.SysOID = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_Community, OID_SYSOID)
            oSnmpDevice.SysName = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_Community, OID_SYSNAME)
            oSnmpDevice.SysLocation = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_Community, OID_SYSLOCATION)
            oSnmpDevice.MacAddress = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_Community, OID_PHYSADDRESS)
            oSnmpDevice.IPv4Address = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_Community, OID_IPV4)
        End If

        ' From here on every read uses the community, whichever branch ran above.
        oSnmpDevice.SmbHostName = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_Community, OID_SMBHOSTNAME)
        'dns host, domain
        Dim sDnsHostName As String
        Dim sDnsDomainName As String
        sDnsHostName = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_Community, OID_DNSHOSTNAME)
        sDnsDomainName = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_Community, OID_DNSDOMAINNAME)
        setDnsHostName(oSnmpDevice, sDnsHostName, sDnsDomainName)
        oSnmpDevice.IPv6Global = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_Community, OID_IPV6GLOBAL)
        oSnmpDevice.IPv6Local = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_Community, OID_IPV6LOCAL)
        ' A device whose OpenAPI URI parses but lacks a port or a path is dropped after all the
        ' reads so far; a missing or unparsable URI keeps the device.
        oSnmpDevice.OpenApiUri = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_Community, OID_OAPURI)
        If isUrlNotSupported(oSnmpDevice.OpenApiUri) Then
            Return Nothing
        End If

        oSnmpDevice.OpenApiSslUri = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_Community, OID_OAPSSLURI)

        'if oid not get well, try snmpv1
        If oSnmpDevice.IPv4Address Is Nothing Then oSnmpDevice.IPv4Address = m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, m_Community, OID_IPV4)
        ' The resolved address fills in when both IPv4 reads gave Nothing, so IPv4Address is never
        ' Nothing on return.
        If oSnmpDevice.IPv4Address Is Nothing Then oSnmpDevice.IPv4Address = oSnmpDevice.IPAddress
        ' Dots in the MAC become colons, the same rule CGetDeviceMibValue2 applies.
        If oSnmpDevice.MacAddress IsNot Nothing Then oSnmpDevice.MacAddress = oSnmpDevice.MacAddress.Replace("."c, ":"c)
        Return oSnmpDevice
    End Function
    ''' <summary>
    ''' Returns True only for a URI that parses yet fails the port and path test; Nothing, blank or
    ''' unparsable input gives False.
    ''' </summary>
    Private Shared Function isUrlNotSupported(ByVal url As String) As Boolean
        If (url Is Nothing) OrElse (url.Trim.Length = 0) Then
            Return False
        End If
        Try
            Dim uri As New UriBuilder(url)
            If uri.Port > 0 AndAlso uri.Path.Trim.Length >= 2 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same joining rule as in CGetDeviceMibValue2: the dot goes in only when host and domain are
    ''' both non-empty.
    ''' </summary>
    Private Sub setDnsHostName(ByVal oSnmpDevice As Setting.CSNMPDevice,
                       ByVal sDnsHostName As String,
                       ByVal sDnsDomainName As String)
        If sDnsHostName IsNot Nothing AndAlso Not String.Empty.Equals(sDnsHostName) AndAlso sDnsDomainName IsNot Nothing AndAlso Not String.Empty.Equals(sDnsDomainName) Then
            oSnmpDevice.DnsHostName = String.Format("{0}.{1}", sDnsHostName, sDnsDomainName)
        Else
            oSnmpDevice.DnsHostName = String.Format("{0}{1}", sDnsHostName, sDnsDomainName)
        End If
    End Sub
End Class

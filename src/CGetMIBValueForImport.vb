' Reads identifying values from one device over SNMP by trying candidate settings in turn until
' one returns a non-empty sysObjectID, and returns the device built from that candidate.
' GetSnmpDevice resolves the host and asks getSnmpSettingList for candidates: settings whose range
' holds the address, then SnmpSetting, then a default from getDefaultSnmpSetting. For each
' candidate it reads the core values over v3 or v1 and the remaining ones over v1. The successful
' candidate's version, user, context, port and community are stored on the device, and all reads
' go through one Snmp instance whose Port is switched per candidate.
Imports DRADEVIO.bt.psa.v3.Library.Sdk2Snmp.Setting
Imports DRADEVIO.bt.psa.v3.Library.Sdk2Snmp.Utility
Imports DRADEVIO.OpenAPISDK.BaseLayer.Discovery

Public Class CGetMibValueForImport
#Region " Member "
    Private m_Sdk2Snmp As OpenAPISDK.BaseLayer.Discovery.Snmp
    ''' <summary>
    ''' A public field filled by the caller; every entry whose range holds the host becomes a
    ''' candidate, whatever its EnableV1 and EnableV3 flags.
    ''' </summary>
    Public SnmpSettingList As CSnmpSettingCollection
    ''' <summary>
    ''' An optional extra candidate, tried after the matching list entries and before the default.
    ''' </summary>
    Private m_SnmpSetting As CSnmpSetting
    Public Property SnmpSetting() As CSnmpSetting
        Get
            Return Me.m_SnmpSetting
        End Get
        Set(ByVal value As CSnmpSetting)
            Me.m_SnmpSetting = value
        End Set
    End Property
#End Region

#Region " Constant "
    Private Const OID_SYSOID As String = "1.3.6.1.2.1.1.2.0"
    Private Const OID_SYSNAME As String = "1.3.6.1.2.1.1.5.0"
    Private Const OID_SYSDESCR As String = "1.3.6.1.2.1.1.1.0"
    Private Const OID_PHYSADDRESS As String = "1.3.6.1.2.1.2.2.1.6.1"
    ''' <summary>
    ''' Read together with the system values over the candidate's chosen version, whereas the SMB,
    ''' DNS, IPv6 and both URI OIDs below are always read over v1.
    ''' </summary>
    Private Const OID_kmSysGeneralFunctionInfo As String = "1.3.6.1.4.1.18334.1.1.1.5.2.8.0"
    Private Const OID_SMBHOSTNAME As String = "1.3.6.1.4.1.18334.1.1.2.1.5.10.1.1.4.1"
    Private Const OID_DNSHOSTNAME As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.12.1"
    Private Const OID_DNSDOMAINNAME As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.13.1"
    Private Const OID_IPV6GLOBAL As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.4.1.3.1"
    Private Const OID_IPV6LOCAL As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.4.1.4.1"
    Private Const OID_IPV4 As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.3.1"
    Private Const OID_OAPURI As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.8.1.1.5.1"
    Private Const OID_OAPSSLURI As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.8.1.1.6.1"
#End Region

#Region " Constructor(s) "
    Public Sub New()
        Me.SnmpSettingList = New CSnmpSettingCollection
        Me.m_Sdk2Snmp = New OpenAPISDK.BaseLayer.Discovery.Snmp
        Me.m_Sdk2Snmp.SessionTime = 500000
    End Sub
#End Region

#Region " Operations "
    ''' <summary>
    ''' Returns Nothing only when the host cannot be resolved; exceptions from the reads are not
    ''' caught here. Otherwise a device is returned, and its connection fields are filled only if
    ''' some candidate gave a non-empty SysOID.
    ''' </summary>
    Public Function GetSnmpDevice(ByVal hostAddress As String, ByVal enableV3 As Boolean) As CSNMPDevice

        ' SnmpDeviceインスタンスを生成
        Dim oSnmpDevice As New CSNMPDevice

        ' IPAddressを設定
        Dim ipAddresses As Net.IPAddress() = Nothing
        Try
            ipAddresses = System.Net.Dns.GetHostAddresses(hostAddress)
        Catch ex As Exception
            Return Nothing
        End Try
        If ipAddresses Is Nothing OrElse ipAddresses.Length = 0 Then
            Return Nothing
        End If

        ' Only the first resolved address is queried and matched against the setting ranges.
        oSnmpDevice.IPAddress = ipAddresses(0).ToString

        ' Get snmp information.
        Dim searchedV3 As Boolean = False

        ' SnmpSettingListを取得
        Dim targetSettingList As CSnmpSettingCollection = Me.getSnmpSettingList(oSnmpDevice.IPAddress)

        ' Candidates are tried in this order: matching entries of SnmpSettingList in list order,
        ' then SnmpSetting when it is set, then the "public"/161 default. Any port outside 1 to
        ' 65535 is skipped here.
        For Each setting As CSnmpSetting In targetSettingList
            ' For example, Port 0 or 70000 skips the candidate without any read; the default
            ' candidate's 161 always passes.
            If setting Is Nothing OrElse setting.Port <= 0 OrElse setting.Port > 65535 Then
                Continue For
            End If

            Me.m_Sdk2Snmp.Port = setting.Port

            ' With enableV3, every candidate is first asked for sysObjectID over v3 with its user
            ' and context. Only if that comes back empty are all values read over v1 with its
            ' community.
            If enableV3 Then oSnmpDevice.SysOID = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                              setting.UserName, _
                                                              setting.ContextName, _
                                                             OID_SYSOID)
            ' Entered when the v3 probe was skipped or came back empty; v1 then reads SysOID
            ' itself, and that value decides below whether this candidate succeeds.
            If oSnmpDevice.SysOID Is Nothing OrElse String.Empty.Equals(oSnmpDevice.SysOID) Then
                oSnmpDevice.SysDescription = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                        setting.CommunityName, _
                                                                        OID_SYSDESCR)
                oSnmpDevice.SysOID = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                    setting.CommunityName, _
                                                                    OID_SYSOID)
                oSnmpDevice.SysName = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                    setting.CommunityName, _
                                                                    OID_SYSNAME)

                oSnmpDevice.MacAddress = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                     setting.CommunityName, _
                                                                    OID_PHYSADDRESS)
                oSnmpDevice.IPv4Address = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                        setting.CommunityName, _
                                                                        OID_IPV4)
                oSnmpDevice.SupportFunction = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                          setting.CommunityName, _
                                                                          OID_kmSysGeneralFunctionInfo)

                ' SnmpV1で検索した.
                searchedV3 = False
            Else
                ' v3 path: the probe's SysOID is read again along with the other values, all with
                ' the candidate's user and context.
                oSnmpDevice.SysDescription = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                        setting.UserName, _
                                                                        setting.ContextName, _
                                                                        OID_SYSDESCR)
                oSnmpDevice.SysOID = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                   setting.UserName, _
                                                                   setting.ContextName, _
                                                                   OID_SYSOID)
                oSnmpDevice.SysName = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                  setting.UserName, _
                                                                  setting.ContextName, _
                                                                  OID_SYSNAME)
                oSnmpDevice.MacAddress = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                    setting.UserName, _
                                                                     setting.ContextName, _
                                                                     OID_PHYSADDRESS)
                oSnmpDevice.IPv4Address = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                         setting.UserName, _
                                                                         setting.ContextName, _
                                                                         OID_IPV4)
                oSnmpDevice.SupportFunction = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                          setting.UserName, _
                                                                          setting.ContextName, _
                                                                          OID_kmSysGeneralFunctionInfo)
                ' SnmpV3で検索した.
                searchedV3 = True
            End If

            ' Only Nothing triggers the v1 retry, which in the v1 branch repeats the same read
            ' with the same community; a result that is still Nothing falls back to the resolved
            ' address.
            If oSnmpDevice.IPv4Address Is Nothing Then
                oSnmpDevice.IPv4Address = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                        setting.CommunityName, _
                                                                        OID_IPV4)
            End If
            If oSnmpDevice.IPv4Address Is Nothing Then
                oSnmpDevice.IPv4Address = oSnmpDevice.IPAddress
            End If

            ' These reads always use the community, so after a v3 search they depend on the device
            ' also answering v1.
            oSnmpDevice.SmbHostName = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                               setting.CommunityName, _
                                               OID_SMBHOSTNAME)

            Dim sDnsHostName As String = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                         setting.CommunityName, _
                                                         OID_DNSHOSTNAME)
            Dim sDnsDomainName As String = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                         setting.CommunityName, _
                                                         OID_DNSDOMAINNAME)

            Me.setDnsHostName(oSnmpDevice, sDnsHostName, sDnsDomainName)

            oSnmpDevice.IPv6Global = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                              setting.CommunityName, _
                                                              OID_IPV6GLOBAL)

            ' SET value for IPv6 local link address.
            oSnmpDevice.IPv6Local = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                setting.CommunityName, _
                                                                OID_IPV6LOCAL)
            oSnmpDevice.OpenApiUri = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                setting.CommunityName, _
                                                                OID_OAPURI)

            oSnmpDevice.OpenApiSslUri = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                setting.CommunityName, _
                                                                OID_OAPSSLURI)


            ' MACアドレスのセパレータは":"に統一する
            If oSnmpDevice.MacAddress IsNot Nothing Then
                ' For example "00.11.22.33.44.55" becomes "00:11:22:33:44:55".
                oSnmpDevice.MacAddress = oSnmpDevice.MacAddress.Replace("."c, ":"c)
            End If

            ' This is the success test: the first non-empty SysOID ends the search, and only then
            ' are version, credentials and port stored, with both port fields set to the
            ' candidate's port.
            If oSnmpDevice.SysOID IsNot Nothing AndAlso _
                        Not String.Empty.Equals(oSnmpDevice.SysOID) Then
                oSnmpDevice.IsSearchedSnmpV3 = searchedV3
                oSnmpDevice.SnmpV3ContextName = setting.ContextName
                oSnmpDevice.SnmpV3DiscoveryUserName = setting.UserName
                oSnmpDevice.SnmpV3UdpPort = setting.Port

                oSnmpDevice.SnmpUdpPort = setting.Port

                oSnmpDevice.SnmpReadCommunityName = setting.CommunityName
                Return oSnmpDevice
            End If
        Next

        ' Reached only when no candidate gave a SysOID; the device keeps the values read with the
        ' last candidate tried, but none of the connection fields.
        Return oSnmpDevice
    End Function

    ''' <summary>
    ''' Uses the same joining rule as the import-side reads need: a dot only when both parts are
    ''' non-empty, otherwise the plain concatenation.
    ''' </summary>
    Private Sub setDnsHostName(ByVal oSnmpDevice As CSNMPDevice, ByVal sDnsHostName As String, ByVal sDnsDomainName As String)
        If sDnsHostName Is Nothing OrElse String.Empty.Equals(sDnsHostName) OrElse sDnsDomainName Is Nothing OrElse String.Empty.Equals(sDnsDomainName) Then
            oSnmpDevice.DnsHostName = String.Format("{0}{1}", sDnsHostName, sDnsDomainName)
        Else
            oSnmpDevice.DnsHostName = String.Format("{0}.{1}", sDnsHostName, sDnsDomainName)
        End If
    End Sub

    ''' <summary>
    ''' Values of the default candidate built by getDefaultSnmpSetting: community and user "public",
    ''' an empty context, port 161.
    ''' </summary>
    Private Const DEFAULT_V3_USERNAME As String = "public"
    Private Const DEFAULT_V3_CONTEXTNAME As String = ""
    Private Const DEFAULT_V1_COMMUNITYNAME As String = "public"
    Private Const DEFAULT_PORT As Integer = 161

    ''' <summary>
    ''' A new collection is built on every call, so SnmpSettingList itself is never reordered or
    ''' changed by the search.
    ''' </summary>
    Private Function getSnmpSettingList(ByVal hostAddress As String) As CSnmpSettingCollection

        Dim settingCollection As New CSnmpSettingCollection

        For Each setting As CSnmpSetting In SnmpSettingList
            If IPUtility.IsTargetRange(hostAddress, setting.IPAddress, setting.SubnetAddress) Then
                settingCollection.Add(setting)
            End If
        Next

        ' The collection refuses Nothing, so an unset SnmpSetting is left out.
        If Me.m_SnmpSetting IsNot Nothing Then settingCollection.Add(Me.m_SnmpSetting)
        ' Appended last on every call, so the loop always has at least one candidate whose port
        ' passes the range check.
        settingCollection.Add(Me.getDefaultSnmpSetting())

        Return settingCollection
    End Function
    ''' <summary>
    ''' A new instance on each call; only the four fields the loop reads are set, and the enable
    ''' flags are left alone because the loop does not test them.
    ''' </summary>
    Private Function getDefaultSnmpSetting() As CSnmpSetting
        Dim oSnmpSetting As New CSnmpSetting

        oSnmpSetting.CommunityName = DEFAULT_V1_COMMUNITYNAME
        oSnmpSetting.ContextName = DEFAULT_V3_CONTEXTNAME
        oSnmpSetting.UserName = DEFAULT_V3_USERNAME
        oSnmpSetting.Port = DEFAULT_PORT

        Return oSnmpSetting
    End Function

#End Region

End Class

' Reads identifying values from one network device over SNMP, choosing v3 or v1 credentials for
' its address from SnmpSettingList. The three-argument GetSnmpDevice resolves every setting's
' address and the host, decides from the settings whether v3 applies, and hands off to the
' four-argument overload. That overload takes port, community, user and context from the get*
' helpers, reads the MAC first, and stops early when none comes back. Each helper takes the first
' setting that has the needed version enabled and whose range holds the address, and falls back to
' a constant default. All reads share one Snmp instance whose Port is set on each call, and a
' pending BackgroundWorker cancellation is checked between reads.
Imports DRADEVIO.bt.psa.v3.Library.Sdk2Snmp.Setting
Imports DRADEVIO.bt.psa.v3.Library.Sdk2Snmp.Utility
Imports DRADEVIO.OpenAPISDK.BaseLayer.Discovery

Public Class CGetDeviceMibValueForUpdateHost
#Region " Member "
    ''' <summary>
    ''' Settings are matched in list order, so an earlier entry wins over a later overlapping range;
    ''' the three-argument GetSnmpDevice also rewrites their IPAddress values in place.
    ''' </summary>
    Private m_SnmpSettingList As CSnmpSettingCollection
    Public Property SnmpSettingList() As CSnmpSettingCollection
        Get
            Return Me.m_SnmpSettingList
        End Get
        Set(ByVal value As CSnmpSettingCollection)
            Me.m_SnmpSettingList = value
        End Set
    End Property
#End Region

#Region " Constant "
    ''' <summary>
    ''' The first four OIDs are standard MIB-II objects (sysObjectID, sysName, sysDescr, and
    ''' ifPhysAddress of interface index 1); the rest sit under one private enterprise subtree and
    ''' are used only as their names label them.
    ''' </summary>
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
    ''' One Snmp instance serves every query; its Port is overwritten on each call of the
    ''' four-argument GetSnmpDevice, so between calls it holds the last host's port.
    ''' </summary>
    Private m_Sdk2Snmp As OpenAPISDK.BaseLayer.Discovery.Snmp

    ''' <summary>
    ''' Fallbacks returned by the get* helpers when no setting matches; the v3 user default is the
    ''' same string as the v1 community default, and 161 is the standard SNMP agent port.
    ''' </summary>
    Private Const DEFAULT_V3_USERNAME As String = "public"
    Private Const DEFAULT_V3_CONTEXTNAME As String = ""
    Private Const DEFAULT_V1_COMMUNITYNAME As String = "public"
    Private Const DEFAULT_PORT As Integer = 161
#End Region

#Region " Constructor "
    Public Sub New()
        ' The list starts empty; with no settings every helper returns its default and getEnableV3
        ' returns False, so only v1 with "public" on port 161 is tried.
        Me.SnmpSettingList = New CSnmpSettingCollection
        Me.m_Sdk2Snmp = New OpenAPISDK.BaseLayer.Discovery.Snmp
        Me.m_Sdk2Snmp.SessionTime = 500000
    End Sub
#End Region

#Region " Method "

    ''' <summary>
    ''' Returns Nothing on cancellation, on a failed or empty lookup of the host, or on a failure inside
    ''' the second overload. The caller can tell a cancellation apart only through e.Cancel.
    ''' </summary>
    Public Function GetSnmpDevice(ByVal oBackgroundWorker As System.ComponentModel.BackgroundWorker, _
        ByVal e As System.ComponentModel.DoWorkEventArgs, ByVal hostAddress As String) As CSNMPDevice

        ' Reused for every setting lookup and then for the host; only the host's result reaches
        ' the hand-off below, because any failure on the host returns first.
        Dim deviceIpAddresses As Net.IPAddress() = Nothing

        Try
            ' A setting whose address cannot be resolved is passed over and holds no host.
            For Each oSnmpSetting As CSnmpSetting In Me.m_SnmpSettingList
                Try
                    If oBackgroundWorker.CancellationPending Then
                        e.Cancel = True
                        Return Nothing
                    Else
                        deviceIpAddresses = Net.Dns.GetHostAddresses(oSnmpSetting.IPAddress)
                    End If

                Catch ex As Exception
                    Continue For
                End Try

                If deviceIpAddresses Is Nothing OrElse deviceIpAddresses.Length = 0 Then
                    Continue For
                End If

                ' Only the first resolved address is kept, so a name with several addresses is
                ' matched by whichever one the resolver lists first; the rewritten value stays in
                ' the shared collection for later calls.
                oSnmpSetting.IPAddress = deviceIpAddresses(0).ToString
            Next

            Try
                If oBackgroundWorker.CancellationPending Then
                    e.Cancel = True
                    Return Nothing
                Else
                    ' hostAddress may be a name or an address literal; a literal resolves to
                    ' itself, so deviceIpAddress below becomes the text form of the first address
                    ' either way.
                    deviceIpAddresses = Net.Dns.GetHostAddresses(hostAddress)
                End If

            Catch ex As Exception
                Return Nothing
            End Try

            If deviceIpAddresses Is Nothing OrElse deviceIpAddresses.Length = 0 Then
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try

        Dim deviceIpAddress As String = deviceIpAddresses(0).ToString

        ' v3 is attempted only when some setting with EnableV3 covers the resolved address;
        ' otherwise the overload goes straight to v1.
        Dim enableV3 As Boolean = getEnableV3(deviceIpAddress)

        ' The overload resolves the address again; an address literal resolves to itself, so the
        ' same address is used.
        Return Me.GetSnmpDevice(oBackgroundWorker, e, deviceIpAddress, enableV3)

    End Function

    ''' <summary>
    ''' Fills a CSNMPDevice in a fixed order: credentials from the settings, then the MAC (v3 first,
    ''' then v1), then system values over the version that produced the MAC, then SMB name, IPv6,
    ''' IPv4 and DNS names over v1. A device holding only address, ports and credentials comes back
    ''' when no MAC is read.
    ''' </summary>
    Public Function GetSnmpDevice(ByVal oBackgroundWorker As System.ComponentModel.BackgroundWorker, _
        ByVal e As System.ComponentModel.DoWorkEventArgs, ByVal hostAddress As String, ByVal enableV3 As Boolean) As CSNMPDevice
        Try

            '通信結果格納用変数の初期化
            Dim oSnmpDevice As New CSNMPDevice

            ' IPアドレスを設定
            Dim deviceIpAddresses As Net.IPAddress() = Nothing

            Try
                deviceIpAddresses = System.Net.Dns.GetHostAddresses(hostAddress)

            Catch ex As Exception
                Return Nothing
            End Try

            If deviceIpAddresses Is Nothing OrElse deviceIpAddresses.Length = 0 Then
                Return Nothing
            Else
                oSnmpDevice.IPAddress = deviceIpAddresses(0).ToString
            End If

            ' The port is taken from a setting with EnableV1 or EnableV3, so a range configured
            ' for v3 alone uses its own port.
            Me.m_Sdk2Snmp.Port = Me.getPort(oSnmpDevice.IPAddress)
            ' getCommunityName yields "public" when no EnableV1 setting covers the address, so
            ' communityName is Nothing only when a matching setting itself holds Nothing.
            Dim communityName As String = Me.getCommunityName(oSnmpDevice.IPAddress)
            ' User and context come from the first EnableV3 setting in range, which need not be
            ' the setting the port came from; the defaults are "public" and an empty context.
            Dim username As String = Me.getUserName(oSnmpDevice.IPAddress)
            Dim contextName As String = Me.getContextName(oSnmpDevice.IPAddress)

            oSnmpDevice.SnmpV3ContextName = contextName
            oSnmpDevice.SnmpV3DiscoveryUserName = username
            ' Both port fields get the same value because one port serves both versions for this
            ' host.
            oSnmpDevice.SnmpV3UdpPort = Me.m_Sdk2Snmp.Port

            oSnmpDevice.SnmpUdpPort = Me.m_Sdk2Snmp.Port

            oSnmpDevice.SnmpReadCommunityName = communityName
            If oBackgroundWorker.CancellationPending Then
                e.Cancel = True
                Return Nothing
            End If

            Dim searchedV3 As Boolean = False

            ' get MAC Adress
            If enableV3 = True Then
                ' The MAC read doubles as a reachability probe: the later reads run only if it
                ' gives a non-empty value.
                oSnmpDevice.MacAddress = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                    username, _
                                                                    contextName, _
                                                                    OID_PHYSADDRESS)
            End If

            ' In VB, comparing a String with = Nothing is also True for "", so v1 is tried
            ' whenever the v3 read gave no MAC and a community is known.
            If (oSnmpDevice.MacAddress = Nothing OrElse oSnmpDevice.MacAddress = "") AndAlso communityName IsNot Nothing Then
                oSnmpDevice.MacAddress = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                    communityName, _
                                                                    OID_PHYSADDRESS)
            Else
                ' SNMPv3で検索した.
                searchedV3 = True
            End If


            ' Past this return, searchedV3 being True means the v3 read produced the MAC, because
            ' the other way into the Else branch (community Nothing with no MAC) also ends here.
            If oSnmpDevice.MacAddress = Nothing OrElse oSnmpDevice.MacAddress = "" Then
                Return oSnmpDevice
            End If

            ' SnmpV3で検索したとき
            If enableV3 = True AndAlso searchedV3 = True Then
                If oBackgroundWorker.CancellationPending Then
                    e.Cancel = True
                    Return Nothing
                End If

                ' Each v3 read reuses the user and context that produced the MAC; a cancellation
                ' between reads discards the partly filled device.
                oSnmpDevice.SysDescription = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                username, _
                                                                contextName, _
                                                OID_SYSDESCR)
                If oBackgroundWorker.CancellationPending Then
                    e.Cancel = True
                    Return Nothing
                End If

                oSnmpDevice.SysOID = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                 username, _
                                                                 contextName, _
                                                                 OID_SYSOID)

                If oBackgroundWorker.CancellationPending Then
                    e.Cancel = True
                    Return Nothing
                End If

                oSnmpDevice.SysName = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                  username, _
                                                                  contextName, _
                                                                  OID_SYSNAME)

                If oBackgroundWorker.CancellationPending Then
                    e.Cancel = True
                    Return Nothing
                End If

                oSnmpDevice.IPv4Address = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                  username, _
                                                                  contextName, _
                                                                  OID_IPV4)

            End If

            ' SnmpV1で検索したとき
            If searchedV3 = False Then

                If oBackgroundWorker.CancellationPending Then
                    e.Cancel = True
                    Return Nothing
                End If

                ' v1 path: the same four values are read with the community that produced the MAC.
                oSnmpDevice.SysDescription = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                communityName, _
                                                OID_SYSDESCR)
                If oBackgroundWorker.CancellationPending Then
                    e.Cancel = True
                    Return Nothing
                End If

                oSnmpDevice.SysOID = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                 communityName, _
                                                                 OID_SYSOID)

                If oBackgroundWorker.CancellationPending Then
                    e.Cancel = True
                    Return Nothing
                End If

                oSnmpDevice.SysName = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                  communityName, _
                                                                  OID_SYSNAME)

                If oBackgroundWorker.CancellationPending Then
                    e.Cancel = True
                    Return Nothing
                End If

                oSnmpDevice.IPv4Address = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                  communityName, _
                                                                  OID_IPV4)
            End If

            If oBackgroundWorker.CancellationPending Then
                e.Cancel = True
                Return Nothing
            End If

            ' From here every read uses the v1 community, whichever version gave the MAC, so after
            ' a v3 search these fields depend on the device also answering v1 with that community.
            oSnmpDevice.SmbHostName = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                          communityName, _
                                                          OID_SMBHOSTNAME)

            If oBackgroundWorker.CancellationPending Then
                e.Cancel = True
                Return Nothing
            End If

            oSnmpDevice.IPv6Global = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                 communityName, _
                                                                 OID_IPV6GLOBAL)

            If oBackgroundWorker.CancellationPending Then
                e.Cancel = True
                Return Nothing
            End If

            oSnmpDevice.IPv6Local = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                communityName, _
                                                                OID_IPV6LOCAL)
            If oBackgroundWorker.CancellationPending Then
                e.Cancel = True
                Return Nothing
            End If

            ' Only Nothing triggers the v1 retry and the fallback; an empty string from the
            ' earlier read is kept. If both attempts give Nothing, the resolved address is used,
            ' e.g. 192.0.2.10.
            If oSnmpDevice.IPv4Address Is Nothing Then
                oSnmpDevice.IPv4Address = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                            communityName, _
                                                                            OID_IPV4)
            End If
            If oSnmpDevice.IPv4Address Is Nothing Then
                oSnmpDevice.IPv4Address = oSnmpDevice.IPAddress
            End If

            If oBackgroundWorker.CancellationPending Then
                e.Cancel = True
                Return Nothing
            End If

            ' Host and domain parts are read separately and then joined by setDnsHostName.
            Dim dnshostname As String = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                            communityName, _
                                                                            OID_DNSHOSTNAME)

            If oBackgroundWorker.CancellationPending Then
                e.Cancel = True
                Return Nothing
            End If

            Dim dnsdomainname As String = Me.m_Sdk2Snmp.PingCheckOids(oSnmpDevice.IPAddress, _
                                                                            communityName, _
                                                                            OID_DNSDOMAINNAME)

            Me.setDnsHostName(oSnmpDevice, dnshostname, dnsdomainname)

            ' MACアドレスのセパレータは":"に統一する
            If oSnmpDevice.MacAddress IsNot Nothing Then
                ' For example "00.11.22.33.44.55" becomes "00:11:22:33:44:55"; a value that
                ' already uses colons is unchanged.
                oSnmpDevice.MacAddress = oSnmpDevice.MacAddress.Replace("."c, ":"c)
            End If

            Return oSnmpDevice

        Catch ex As Exception
            ' Any exception, including one from PingCheckOids, yields Nothing, which is the same
            ' result as a cancellation or an unresolved host.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Joins with a dot only when both parts are non-empty: "printer" and "example.local" give
    ''' "printer.example.local", "printer" and "" give "printer", and Nothing with Nothing gives ""
    ''' because String.Format writes Nothing as empty.
    ''' </summary>
    Private Sub setDnsHostName(ByVal oSnmpDevice As CSNMPDevice, ByVal sDnsHostName As String, ByVal sDnsDomainName As String)
        If sDnsHostName Is Nothing OrElse String.Empty.Equals(sDnsHostName) OrElse sDnsDomainName Is Nothing OrElse String.Empty.Equals(sDnsDomainName) Then
            oSnmpDevice.DnsHostName = String.Format("{0}{1}", sDnsHostName, sDnsDomainName)
        Else
            oSnmpDevice.DnsHostName = String.Format("{0}.{1}", sDnsHostName, sDnsDomainName)
        End If
    End Sub

    ''' <summary>
    ''' The first EnableV3 setting whose range holds hostAddress wins, and its UserName is returned
    ''' as is, even when empty.
    ''' </summary>
    Private Function getUserName(ByVal hostAddress As String) As String
        For Each oSnmpSetting As CSnmpSetting In Me.SnmpSettingList
            If oSnmpSetting.EnableV3 AndAlso _
                IPUtility.IsTargetRange(hostAddress, oSnmpSetting.IPAddress, oSnmpSetting.SubnetAddress) Then
                Return oSnmpSetting.UserName
            End If
        Next
        ' UserName 以外でも、対象項目があればdefaultは有効
        Return DEFAULT_V3_USERNAME
    End Function

    Private Function getContextName(ByVal hostAddress As String) As String
        For Each oSnmpSetting As CSnmpSetting In Me.SnmpSettingList
            If oSnmpSetting.EnableV3 AndAlso _
                IPUtility.IsTargetRange(hostAddress, oSnmpSetting.IPAddress, oSnmpSetting.SubnetAddress) Then
                Return oSnmpSetting.ContextName
            End If
        Next
        ' ContextName以外でも、対象項目があればdefaultは有効
        Return DEFAULT_V3_CONTEXTNAME
    End Function
    ''' <summary>
    ''' Uses the same match as getUserName and getContextName, so when it returns True those two
    ''' return a configured setting's values rather than the defaults.
    ''' </summary>
    Private Function getEnableV3(ByVal hostAddress As String) As Boolean

        For Each oSnmpSetting As CSnmpSetting In Me.SnmpSettingList
            If oSnmpSetting.EnableV3 AndAlso _
                IPUtility.IsTargetRange(hostAddress, oSnmpSetting.IPAddress, oSnmpSetting.SubnetAddress) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Matches on EnableV1 only, so a range configured for v3 alone falls through to "public".
    ''' </summary>
    Private Function getCommunityName(ByVal hostAddress As String) As String
        For Each oSnmpSetting As CSnmpSetting In Me.SnmpSettingList
            If oSnmpSetting.EnableV1 AndAlso _
                IPUtility.IsTargetRange(hostAddress, oSnmpSetting.IPAddress, oSnmpSetting.SubnetAddress) Then
                Return oSnmpSetting.CommunityName
            End If
        Next
        ' CommunityName以外でも、対象項目があればdefaultは有効
        Return DEFAULT_V1_COMMUNITYNAME
    End Function
    ''' <summary>
    ''' Because either flag qualifies, the port can come from an earlier setting than the one that
    ''' supplies the community or the user for the same address.
    ''' </summary>
    Private Function getPort(ByVal hostAddress As String) As Integer
        For Each oSnmpSetting As CSnmpSetting In Me.SnmpSettingList
            If (oSnmpSetting.EnableV1 OrElse oSnmpSetting.EnableV3) AndAlso _
                    IPUtility.IsTargetRange(hostAddress, oSnmpSetting.IPAddress, oSnmpSetting.SubnetAddress) Then
                Return oSnmpSetting.Port
            End If
        Next
        ' port以外でも、対象項目があればdefaultは有効

        Return DEFAULT_PORT
    End Function
#End Region

End Class

' Reads one device's identity over SNMP after resolving its host address. GetSnmpDevice resolves
' the name, keeps the first address, and queries sysObjectID, sysDescr, sysName, a MAC address and
' a function-info value. It uses the v3 user and context when the v3 probe returns a value, and
' the community name otherwise. The two OpenAPI URI values are always read with the community
' name. Port, UserName, ContextName and CommunityName are read on each call, so they must be set
' before it.
Imports DRADEVIO.OpenAPISDK
Imports DRADEVIO.OpenAPISDK.BaseLayer.Discovery
Imports DRADEVIO.bt.psa.v3.Library.Sdk2Snmp.Setting
Imports DRADEVIO.bt.psa.v3.Library.Sdk2Snmp.Utility

Public Class COnlineCheck
    ''' <summary>
    ''' Standard MIB-II scalars, where the instance suffix .0 selects the single value.
    ''' </summary>
    Private Const OID_SYSOID As String = "1.3.6.1.2.1.1.2.0"
    Private Const OID_SYSNAME As String = "1.3.6.1.2.1.1.5.0"
    Private Const OID_SYSDESCR As String = "1.3.6.1.2.1.1.1.0"

    ''' <summary>
    ''' Instance 1 of the ifPhysAddress column, so only the first interface's address is read.
    ''' </summary>
    Private Const OID_PHYSADDRESS As String = "1.3.6.1.2.1.2.2.1.6.1"

    Private Const OID_kmSysGeneralFunctionInfo As String = "1.3.6.1.4.1.18334.1.1.1.5.2.8.0"

    Private Const OID_OAPURI As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.8.1.1.5.1"
    Private Const OID_OAPSSLURI As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.8.1.1.6.1"

    ''' <summary>
    ''' One Snmp instance serves every call, and GetSnmpDevice overwrites its Port each time.
    ''' </summary>
    Private m_Sdk2Snmp As Snmp

    Private m_Port As Integer
    Public Property Port As Integer
        Get
            Return m_Port
        End Get
        Set(ByVal value As Integer)
            m_Port = value
        End Set
    End Property

    Private m_ContextName As String
    Public Property ContextName As String
        Get
            Return m_ContextName
        End Get
        Set(ByVal value As String)
            m_ContextName = value
        End Set
    End Property

    Private m_UserName As String
    Public Property UserName As String
        Get
            Return m_UserName
        End Get
        Set(ByVal value As String)
            m_UserName = value
        End Set
    End Property

    Private m_Community As String
    Public Property CommunityName() As String
        Get
            Return m_Community
        End Get
        Set(ByVal value As String)
            m_Community = value
        End Set
    End Property


    Public Sub New()
        m_Sdk2Snmp = New Snmp()
        m_Sdk2Snmp.SessionTime = 500 * 1000
    End Sub

    ''' <summary>
    ''' Returns Nothing when the host cannot be resolved or resolves to no address; otherwise
    ''' returns a device filled from the reads below.
    ''' </summary>
    Public Function GetSnmpDevice(ByVal hostAddress As String, ByVal enableV3 As Boolean) As CSNMPDevice
        Dim devInfo As CSNMPDevice = New CSNMPDevice()
        Dim ipList() As Net.IPAddress

        Try
            ' A literal IP address resolves to itself. Any resolution error is swallowed and
            ' turned into Nothing.
            ipList = Net.Dns.GetHostAddresses(hostAddress)
        Catch ex As Exception
            Return Nothing
        End Try

        If ipList Is Nothing OrElse ipList.Length = 0 Then
            Return Nothing
        End If

        ' Only the first resolved address is queried and any further records are ignored; that
        ' first address may be IPv6.
        devInfo.IPAddress = ipList(0).ToString()
        m_Sdk2Snmp.Port = m_Port

        ' With enableV3, this v3 read doubles as a probe. A non-empty sysObjectID keeps v3 for the
        ' identity fields; otherwise they are all read again with the community name.
        If enableV3 Then devInfo.SysOID = m_Sdk2Snmp.PingCheckOids(devInfo.IPAddress, UserName, ContextName, OID_SYSOID)

        ' SysOID is still Nothing here when enableV3 is False, so that case always takes the
        ' community branch.
        If devInfo.SysOID IsNot Nothing AndAlso Not String.Empty.Equals(devInfo.SysOID) Then
            devInfo.SysDescription = m_Sdk2Snmp.PingCheckOids(devInfo.IPAddress, UserName, ContextName, OID_SYSDESCR)
            devInfo.SysName = m_Sdk2Snmp.PingCheckOids(devInfo.IPAddress, UserName, ContextName, OID_SYSNAME)
            devInfo.MacAddress = m_Sdk2Snmp.PingCheckOids(devInfo.IPAddress, UserName, ContextName, OID_PHYSADDRESS)
            devInfo.SupportFunction = m_Sdk2Snmp.PingCheckOids(devInfo.IPAddress, UserName, ContextName, OID_kmSysGeneralFunctionInfo)
        Else
            ' sysOID is read again here because the v3 probe was either skipped or returned
            ' nothing.
            devInfo.SysDescription = m_Sdk2Snmp.PingCheckOids(devInfo.IPAddress, CommunityName, OID_SYSDESCR)
            devInfo.SysOID = m_Sdk2Snmp.PingCheckOids(devInfo.IPAddress, CommunityName, OID_SYSOID)
            devInfo.SysName = m_Sdk2Snmp.PingCheckOids(devInfo.IPAddress, CommunityName, OID_SYSNAME)
            devInfo.MacAddress = m_Sdk2Snmp.PingCheckOids(devInfo.IPAddress, CommunityName, OID_PHYSADDRESS)
            devInfo.SupportFunction = m_Sdk2Snmp.PingCheckOids(devInfo.IPAddress, CommunityName, OID_kmSysGeneralFunctionInfo)
        End If

        ' These two values are read with the community name even when v3 answered above.
        devInfo.OpenApiUri = m_Sdk2Snmp.PingCheckOids(devInfo.IPAddress, CommunityName, OID_OAPURI)
        devInfo.OpenApiSslUri = m_Sdk2Snmp.PingCheckOids(devInfo.IPAddress, CommunityName, OID_OAPSSLURI)

        If devInfo.MacAddress IsNot Nothing Then
            ' Rewrites dotted separators as colons, so 00.1a.2b.3c.4d.5e becomes
            ' 00:1a:2b:3c:4d:5e.
            devInfo.MacAddress = devInfo.MacAddress.Replace("."c, ":"c)
        End If

        Return devInfo
    End Function

End Class

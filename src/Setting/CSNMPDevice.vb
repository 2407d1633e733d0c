Namespace Setting
''' <summary>
''' SNMPオブジェクト
''' </summary>
''' <remarks></remarks>
Public Class CSNMPDevice
    ''' <summary>
    ''' 接続用IPアドレス
    ''' </summary>
    ''' <remarks></remarks>
    Public IPAddress As String
    ''' <summary>
    ''' Compared by exact string match against CSnmpSearch.SysOidFilterList.
    ''' </summary>
    Public SysOID As String
    ''' <summary>
    ''' システム名
    ''' </summary>
    ''' <remarks></remarks>
    Public SysName As String
    ''' <summary>
    ''' システム説明
    ''' </summary>
    ''' <remarks></remarks>
    Public SysDescription As String
    ''' <summary>
    ''' MACアドレス
    ''' </summary>
    ''' <remarks></remarks>
    Public MacAddress As String

    ''' <summary>
    ''' MibID & Value Pair
    ''' </summary>
    ''' <remarks></remarks>
    Public MibData As New Hashtable


    Public OapPortNo As Integer
    Public OapIsSsl As Boolean
    Public OpenApiVersionList As String
    Public OpenApiUri As String
    Public OpenApiSslUri As String
    Public SysLocation As String
    ''' <summary>
    ''' スマートUIサーバーに登録/変更を行う装置のホスト名
    ''' ※SMBホスト名とする
    ''' </summary>
    ''' <remarks>スマートUIサーバーに登録/変更を行う装置のホスト名を指す</remarks>
    Public HostAddress As String
    ''' <summary>
    ''' Filled only by the broadcast search; COnlineCheck does not set it.
    ''' </summary>
    Public SmbHostName As String
    ''' <summary>
    ''' Host and domain are joined with a dot when both are known; otherwise whichever one is
    ''' present is used.
    ''' </summary>
    Public DnsHostName As String
    Public IPv4Address As String
    Public IPv6Global As String
    Public IPv6Local As String
    ''' <summary>
    ''' 機能情報
    ''' </summary>
    ''' <remarks>絞込機能用に装置情報取得時に取得する。</remarks>
    Public SupportFunction As String
    Public SnmpReadCommunityName As String

    ''' <summary>
    ''' Records EnableV3 of the setting that found the device. The community, user, context and port
    ''' fields are copied from that same setting.
    ''' </summary>
    Public IsSearchedSnmpV3 As Boolean

    Public SnmpUdpPort As Integer
    Public SnmpV3DiscoveryUserName As String
    Public SnmpV3ContextName As String
    Public SnmpV3UdpPort As Integer

    Public Sub New()

    End Sub

    Public Function ToString2() As String
        Return String.Format("{0}({1})", IPAddress, MacAddress)
    End Function

End Class
End Namespace

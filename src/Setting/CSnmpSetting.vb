Imports DRADEVIO.bt.psa.v3.Library.Sdk2Snmp.Utility

Namespace Setting
''' <summary>
''' One search target: a subnet plus the credentials for one broadcast in CSnmpSearch.
''' </summary>
Public Class CSnmpSetting
    Public EnableV1 As Boolean = True
    Public EnableV3 As Boolean = True
    Public UserName As String
    Public CommunityName As String
    Public ContextName As String = ""
    Public IPAddress As String
    Public SubnetAddress As String
    Public Port As Integer
    Public GetConfiguration As Boolean = False
    Public SearchAutpIp As Boolean = False

    ''' <summary>
    ''' Computed on every read. It is empty when either address is not four dotted numbers.
    ''' </summary>
    Public ReadOnly Property BroadCastAddress() As String
        Get
            Return IPUtility.GetBroadCastAddress(IPAddress, SubnetAddress)
        End Get
    End Property

End Class
End Namespace

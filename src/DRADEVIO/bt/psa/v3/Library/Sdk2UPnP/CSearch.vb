' Runs a UPnP search and reports each reply as a device holding only its IP and MAC address.
' Execute creates a new Upnp object for each search and attaches the callback. The callback drops
' replies without an IP and raises OnFoundEvent for the rest.
Imports DRADEVIO.bt.psa.v3.Library.Sdk2Snmp
Imports DRADEVIO.OpenAPISDK
Imports DRADEVIO.OpenAPISDK.BaseLayer.Discovery

Namespace Global.DRADEVIO.bt.psa.v3.Library.Sdk2UPnP
Public Class CSearch
    Public Event OnFoundEvent(ByVal SNMPDevice As Setting.CSNMPDevice)

    Private m_Sdk2Search As Upnp

    Public Sub New()

    End Sub
    Public Sub Execute()

        m_Sdk2Search = New Upnp
        AddHandler m_Sdk2Search.SearchCallback, AddressOf m_Sdk2Search_SearchCallback
        m_Sdk2Search.Search(20, 20 * 1000, True)
    End Sub

    Private Function m_Sdk2Search_SearchCallback(ByVal sender As Object, ByVal e As cEventArgs_Search) As Integer
        If e.deviceInfo.IPAddress Is Nothing Then Exit Function
        Dim SNMPDevice As New Setting.CSNMPDevice()
        SNMPDevice.IPAddress = e.deviceInfo.IPAddress
        SNMPDevice.MacAddress = e.deviceInfo.MacAddress
        RaiseEvent OnFoundEvent(SNMPDevice)
    End Function

End Class
End Namespace

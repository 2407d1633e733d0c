' Stand-in for the vendor SDK (DRADEVIO.OpenAPISDK.BaseLayer.Discovery), which can't be had:
' an SSDP search.

''' <summary>
''' Sends one SSDP M-SEARCH and hands each answering address on once. The environment variable
''' UPNP_SEARCH_ADDRESS, where set, replaces the SSDP multicast address (stubs/device/run points it
''' at this machine).
''' </summary>
Public Class Upnp
    Inherits cSearchBase

    Private Const SSDP_ADDRESS As String = "239.255.255.250"
    Private Const SSDP_PORT As Integer = 1900

    ''' <summary>
    ''' mx: the MX seconds of the request; timeout: how long answers are taken, in milliseconds.
    ''' </summary>
    Public Sub Search(ByVal mx As Integer, ByVal timeout As Integer, ByVal isAsync As Boolean)
        Dim address As String = If(Environment.GetEnvironmentVariable("UPNP_SEARCH_ADDRESS"), SSDP_ADDRESS)
        Dim request As String = String.Format("M-SEARCH * HTTP/1.1{0}HOST: {1}:{2}{0}MAN: ""ssdp:discover""{0}MX: {3}{0}ST: ssdp:all{0}{0}", vbCrLf, SSDP_ADDRESS, SSDP_PORT, mx)
        ClearDeviceList()
        StartSearch({New IPEndPoint(IPAddress.Parse(address), SSDP_PORT)}, Text.Encoding.ASCII.GetBytes(request), timeout, isAsync, Nothing)
    End Sub
End Class

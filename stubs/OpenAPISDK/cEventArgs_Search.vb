' Stand-in for the vendor SDK (DRADEVIO.OpenAPISDK.BaseLayer.Discovery), which can't be had.

''' <summary>
''' One answer to a search: the address that answered and, where the answer carries it, its MAC.
''' </summary>
Public Class cEventArgs_Search
    Inherits EventArgs

    Public deviceInfo As New cDeviceInfo
End Class

Public Class cDeviceInfo
    Public IPAddress As String
    Public MacAddress As String
End Class

Namespace MELDAREL.velneVia.L4ToGrpc

    ''' <summary>
    ''' A device found on a Core's network: the fields every discovery reports.
    ''' </summary>
    Public Class DiscoveredDeviceV1
        Public Property IP As String
        Public Property MAC As String
        Public Property FW As String
        Public Property SN As String
        Public Property Model As String
        Public Property LastSeen As String
    End Class

End Namespace

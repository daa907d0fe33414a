Namespace MELDAREL.velneVia.L4ToGrpc

    ''' <summary>
    ''' The Core system a connection is made to, as the systems list describes it, and the user and
    ''' profile it is made for.
    ''' </summary>
    Public Class ConnectionInfo
        Public Property SerialNumber As String
        Public Property CoreName As String
        Public Property Location As String
        Public Property Country As String
        Public Property Project As String
        Public Property SystemId As String
        Public Property Version As String
        Public Property SystemAccount As String
        Public Property UserAccount As String
        Public Property User As String
        Public Property Profile As String
        Public Property Model As String
        Public Property Connected As Boolean
    End Class

End Namespace

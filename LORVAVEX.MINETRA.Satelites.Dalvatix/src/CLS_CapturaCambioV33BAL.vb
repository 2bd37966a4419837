''' <summary>
''' Business-layer entry point that forwards a CLS_CapturaCambioV33INFO to a new
''' CLS_CapturaCambioV33DAO and returns its Boolean result unchanged.
''' </summary>
Public Class CLS_CapturaCambioV33BAL

    Public Function SendInfo(ByVal CapturaInfo As CLS_CapturaCambioV33INFO) As Boolean
        Dim DAO As New CLS_CapturaCambioV33DAO
        Return DAO.SendInfo(CapturaInfo)
    End Function

End Class

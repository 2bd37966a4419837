' Passes the given capture info straight to a new CLS_CapturaCambioV33DAO and returns its Boolean
' result.
Imports System

Public Class CLS_CapturaCambioV33BAL

    Public Function SendInfo(ByVal CapturaInfo As CLS_CapturaCambioV33INFO) As Boolean
        Dim objFacturaDAO As New CLS_CapturaCambioV33DAO

        Return objFacturaDAO.SendInfo(CapturaInfo)
    End Function

End Class

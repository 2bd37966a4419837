' Provides lookups of stored comprobantes and the entry points for sending one by mail. Most query
' methods pass their arguments straight to the shared m_ComprobanteDAO field. Several of them
' first replace that field with a new CLS_ComprobanteDAO, so any later call made through the field
' uses the new instance. GetComprobantesToReportTable builds a monthly report: it takes that
' month's rows and adds cancelled rows whose CancelledOn falls in the same year and month. The
' SendByMail overloads fill each omitted argument with a typed Nothing and pass through one
' another until they reach the overload that also takes a CLS_DatabaseConnectionInfo.
Imports LORVAVEX.MINETRA.CoreFoundation.Utils
Imports LORVAVEX.MINETRA.CoreFoundation.Log
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataAccessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityLayer
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.CFDLib.v3_3
Imports LORVAVEX.CFDI.CFDLib
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityLayer.CfdEntities.CfdSeccionesEntidades

Namespace BusinessLayer
    Partial Public Class CLS_ComprobanteBAL

#Region "Select methods"

#Region "CFD"

#Region "IMPRESION Y ENVIO POR CORREO"

        ''' <summary>
        ''' Filtro defaults to an empty string and is passed unchanged to the DAO along with the
        ''' operation type.
        ''' </summary>
        Public Function GetComprobantesEmitidos33Table( _
                                                ByVal ClientRFC As String, _
                                                ByVal EbookDB As String, _
                                                ByVal TipoOperacion As TipoOperacion, _
                                                Optional ByVal Filtro As String = "") As DataTable
            Return m_ComprobanteDAO.GetComprobantesEmitidos33Table(ClientRFC, EbookDB, TipoOperacion, Filtro)
        End Function

        ''' <summary>
        ''' Calls the DAO's own two-argument overload rather than the four-argument form with
        ''' defaults, so the DAO decides what an unfiltered query returns.
        ''' </summary>
        Public Function GetComprobantesEmitidos33Table(ByVal ClientRFC As String, ByVal EbookDB As String) As DataTable
            Return m_ComprobanteDAO.GetComprobantesEmitidos33Table(ClientRFC, EbookDB)
        End Function

        Public Function GetComprobantesEmitidosTable_ByClaveCliente(ByVal ClaveCliente As String) As DataTable
            Return m_ComprobanteDAO.GetComprobantesEmitidosTable_ByClaveCliente(ClaveCliente)
        End Function

        ''' <summary>
        ''' Anio and Mes are passed through without any range check, so invalid months reach the DAO
        ''' as they are.
        ''' </summary>
        Public Function GetComprobantesEmitidosTable_ByClaveCliente(ByVal ClaveCliente As String, ByVal Anio As Integer, ByVal Mes As Integer) As DataTable
            Return m_ComprobanteDAO.GetComprobantesEmitidosTable_ByClaveCliente(ClaveCliente, Anio, Mes)
        End Function

        Public Function GetComprobantesEmitidosTable_ByRFCCliente(ByVal RFCCliente As String) As DataTable
            Return m_ComprobanteDAO.GetComprobantesEmitidosTable_ByRFCCliente(RFCCliente)
        End Function

        Public Function GetComprobantesEmitidosByFecha(ByVal Fecha As Date) As DataTable
            Return m_ComprobanteDAO.GetComprobantesEmitidosByFecha(Fecha)
        End Function


#End Region

        ''' <summary>
        ''' Replaces the shared m_ComprobanteDAO before querying, so later forwarding calls in this
        ''' class use this fresh instance.
        ''' </summary>
        Public Function GetComprobantesCanceladosTable() As DataTable
            Try
                m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return m_ComprobanteDAO.GetComprobantesCanceladosTable()
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function GetComprobantesCanceladosTableSS() As DataTable
            Try
                m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return m_ComprobanteDAO.GetComprobantesCanceladosTableSS()
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function GetCFDIsCanceladosPdtesSATTable() As DataTable
            Try
                m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return m_ComprobanteDAO.GetCFDIsCanceladosPdtesSATTable()
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function GetComprobantesTables() As DataTable
            Try
                m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return m_ComprobanteDAO.GetComprobantesTables()
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Unlike its neighbours, this method does not create a DAO. It uses whatever instance the
        ''' field holds, which may be one created by an earlier call.
        ''' </summary>
        Public Function GetAllComprobantesTable() As DataTable
            Try
                Return m_ComprobanteDAO.GetAllComprobantesTable()
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function GetComprobantesbyInitialDate(ByVal initialDate As Date) As DataTable
            Try
                m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return m_ComprobanteDAO.GetComprobantesbyFecha(initialDate)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' The result is the month's comprobantes plus cancelled rows from the same year and month.
        ''' </summary>
        Public Function GetComprobantesToReportTable(ByVal Anio As Integer, ByVal Mes As Integer) As DataTable
            Dim dtComprobantes As DataTable
            Dim dtCancelados As DataTable
            Dim dtReportComprobantes As DataTable
            Dim drCancelado As DataRow

            Try
                m_ComprobanteDAO = New CLS_ComprobanteDAO
                dtComprobantes = m_ComprobanteDAO.GetComprobantesToReportTable(Anio, Mes)

                ' Every fetched row starts marked as not cancelled. The DAO's table must have a
                ' writable IsCancelled column, or this assignment throws.
                For Each drComprobante As DataRow In dtComprobantes.Rows
                    drComprobante("IsCancelled") = False
                Next

                ' Cancelled rows are fetched for all dates, and the month is filtered in memory
                ' below.
                dtCancelados = m_ComprobanteDAO.GetComprobantesCanceladosTable()
                ' This assigns the same DataTable object, so rows imported below extend
                ' dtComprobantes itself.
                dtReportComprobantes = dtComprobantes

                For Each drCancelado In dtCancelados.Rows
                    ' Rows with a null CancelledOn never enter the report.
                    If Not IsDBNull(drCancelado("CancelledOn")) Then
                        ' Both the year and the month must match. For example, with Anio 2020 and
                        ' Mes 3, a row cancelled in March 2020 is added, but one cancelled in
                        ' March 2021 or in April 2020 is not. The non-short-circuit And still
                        ' evaluates both conversions.
                        If Anio = Year(CDate(drCancelado("CancelledOn"))) And Mes = Month(CDate(drCancelado("CancelledOn"))) Then
                            ' ImportRow copies values only into columns whose names exist in the
                            ' report table. This loop does not set IsCancelled on the imported
                            ' row.
                            dtReportComprobantes.ImportRow(drCancelado)
                        End If
                    End If
                Next

                Return dtReportComprobantes

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' These single-line lookups do not create a DAO, so they depend on m_ComprobanteDAO
        ''' already holding an instance.
        ''' </summary>
        Public Function GetComprobante(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobante(ComprobanteInfo)
        End Function

        Public Function GetComprobante(ByVal SerieName As String, ByVal OperationId As Integer) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobante(SerieName, OperationId)
        End Function

        Public Function GetComprobanteByBookIdNum_Doc(ByVal Num_Doc As String, ByVal BookId As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteByBookIdNum_Doc(Num_Doc, BookId)
        End Function

        ''' <summary>
        ''' MesesConsulta is forwarded unchanged and is interpreted only by the DAO.
        ''' </summary>
        Public Function GetComprobante(ByVal SerieName As String, ByVal OperationId As Integer, ByVal MesesConsulta As Integer) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobante(SerieName, OperationId, MesesConsulta)
        End Function

        Public Function GetComprobanteBySerieFolio(ByVal SerieName As String, ByVal FolioNumber As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteBySerieFolio(SerieName, FolioNumber)
        End Function

        Public Function GetComprobanteByUUID(ByVal UUID As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteByUUID(UUID)
        End Function

        Public Function GetComprobanteByNoControl(ByVal SerieName As String, ByVal NoControl As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteByNoControl(SerieName, NoControl)
        End Function

        Public Function GetComprobanteBySerieFolioFecha(ByVal SerieName As String, ByVal FolioNumber As String, ByVal Fecha As Date) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteBySerieFolioFecha(SerieName, FolioNumber, Fecha)
        End Function
        Public Function GetComprobanteByUuidFecha(ByVal UUID As String, ByVal Fecha As Date) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteByUuidFecha(UUID, Fecha)
        End Function

        ''' <summary>
        ''' The UUID-only overload and the overload that takes UUID with BookName call different DAO
        ''' overloads, so the book name is an extra criterion that only the DAO applies.
        ''' </summary>
        Public Function GetComprobante(ByVal UUID As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobante(UUID)
        End Function

        ''' <summary>
        ''' The operation id is passed on as a string to the DAO's GetComprobantebyOPID, with no
        ''' conversion to a number.
        ''' </summary>
        Public Function GetComprobanteByOpId(ByVal OpId As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobantebyOPID(OpId)
        End Function

        Public Function GetNotaVenta(ByVal filtro As String) As DataTable
            Return m_ComprobanteDAO.GetNotaVenta(filtro)
        End Function

        Public Function GetComprobante(ByVal UUID As String, ByVal BookName As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobante(UUID, BookName)
        End Function

#End Region

#End Region

#Region "Send methods"

#Region "EMAIL"

        ''' <summary>
        ''' Each shorter overload fills missing arguments with Nothing cast to the parameter's type,
        ''' which binds the call to the intended overload. Because the overloads are Overridable and
        ''' call one another, a subclass that overrides a longer form also changes every shorter
        ''' form that passes through it.
        ''' </summary>
        Public Overridable Function SendByMail(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            Return SendByMail(ComprobanteInfo, CType(Nothing, CLS_EstuderConfigurationInfo), CType(Nothing, CLS_PrintTemplateInfo))
        End Function


        Public Overridable Function SendByMail(ByVal ComprobanteInfo As CLS_ComprobanteInfo, ByVal PrintTemplateInfo As CLS_PrintTemplateInfo) As Integer
            Return SendByMail(ComprobanteInfo, CType(Nothing, CLS_EstuderConfigurationInfo), PrintTemplateInfo)
        End Function

        Public Overridable Function SendByMail(ByVal ComprobanteInfo As CLS_ComprobanteInfo, ByVal GeneralCfg As CLS_EstuderConfigurationInfo) As Integer
            Return SendByMail(ComprobanteInfo, GeneralCfg, CType(Nothing, CLS_PrintTemplateInfo))
        End Function

        ''' <summary>
        ''' Adds a Nothing database connection argument and passes everything to the four-argument
        ''' overload, where the work is done. The result is that overload's Integer.
        ''' </summary>
        Public Overridable Function SendByMail(ByVal ComprobanteInfo As CLS_ComprobanteInfo, ByVal GeneralCfg As CLS_EstuderConfigurationInfo, ByVal PrintTemplateInfo As CLS_PrintTemplateInfo) As Integer
            Return SendByMail(ComprobanteInfo, GeneralCfg, PrintTemplateInfo, CType(Nothing, CLS_DatabaseConnectionInfo))
        End Function

#End Region

#End Region

    End Class
End Namespace

' Resolves database settings for two projects and adjusts folio numbering for certain issuers, as
' part of CLS_OperacionBAL. FindProjectSinfGuardata scans the deserialized project list for the
' project whose Id matches a configured id, or the global project code when that id is 0.
' GetModificacionesEspecialesXCliente strips a series prefix from an operation's control number
' and stores the numeric remainder as the next folio. The two methods share no state.
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Net.Mail

Imports LORVAVEX.PROCNASA.DataAccess

Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.MOD_General
Imports LORVAVEX.MINETRA.CoreFoundation.Reports

Partial Public Class CLS_OperacionBAL
    ''' <summary>
    ''' Returns Nothing when the project list is null or empty, when Proyecto is neither "Sinf" nor
    ''' "Guardata", when no project matches, or when any exception occurs, because the Catch block
    ''' discards it.
    ''' </summary>
    Public Function FindProjectSinfGuardata(ByVal Proyecto As String) As String
        Dim ConnectionString As String = Nothing

        Try
            Dim BalProjects As New Chk_Net.BusinessLayer.CLS_Project
            Dim Projects As List(Of CHK_NET.EntityObjects.CLS_ProjectInfo) = BalProjects.DeserializeProjects()

            If Projects IsNot Nothing AndAlso Projects.Count > 0 Then
                Select Case Proyecto
                    Case "Sinf"
                        For Each Project As CHK_NET.EntityObjects.CLS_ProjectInfo In Projects
                            ' A configured id of 0 falls back to the global project code. The loop
                            ' does not stop at a match, so if several projects share an Id, the
                            ' last one wins.
                            If gGeneralConfig.IdSINFProject = 0 Then
                                If Project.Id = PROCNASA.[GLOBAL].CONFIG.ProjectCode Then
                                    ' For Sinf only the database name is returned, not a full
                                    ' connection string.
                                    ConnectionString = Project.EbookDatabase
                                End If
                            Else
                                If Project.Id = gGeneralConfig.IdSINFProject Then
                                    ConnectionString = Project.EbookDatabase
                                End If
                            End If
                        Next
                    Case "Guardata"
                        For Each Project As CHK_NET.EntityObjects.CLS_ProjectInfo In Projects
                            If gGeneralConfig.IdGuardataProject = 0 Then
                                If Project.Id = PROCNASA.[GLOBAL].CONFIG.ProjectCode Then
                                    ' For Guardata a full connection string is built from the
                                    ' server, user, password and database.
                                    ConnectionString = SqlHelper.BuildSQLConnectionString(Project.EbookServer, Project.EbookUser, Project.EbookPassword, Project.EbookDatabase)
                                End If
                            Else
                                If Project.Id = gGeneralConfig.IdGuardataProject Then
                                    ConnectionString = SqlHelper.BuildSQLConnectionString(Project.EbookServer, Project.EbookUser, Project.EbookPassword, Project.EbookDatabase)
                                End If
                            End If
                        Next
                End Select
            End If
        Catch ex As Exception

        End Try

        Return ConnectionString
    End Function


#Region "ModificacionesEspecialesXCliente"
    ''' <summary>
    ''' Issuers not listed leave NextFolio unchanged.
    ''' </summary>
    Private Sub GetModificacionesEspecialesXCliente(ByVal RFCEmisor As String, ByVal Serie As String, ByVal mLorvavexFolios As CFDLib.Entities.FoliosEntity, ByVal OperacionInfo As CLS_OperacionInfo)
        Dim rfcClienteA As String = "VPA920617QZ3"
        Dim rfcClienteB As String = "VAL840709GC2"
        Dim rfcClienteC As String = "VDE920306EX0"
        Dim rfcClienteD As String = "ASY150122859"


        ' Both the RFC and the series are trimmed and upper-cased, so surrounding spaces or
        ' lowercase input still match.
        Select Case RFCEmisor.Trim.ToUpper
            Case rfcClienteA
                Select Case Serie.Trim.ToUpper
                    Case "F"
                        'las facturas inician con F000000330
                        mLorvavexFolios.NextFolio = Val(OperacionInfo.NumeroControl.Substring(1))
                    Case "CRF" 'Credito de Factura
                        mLorvavexFolios.NextFolio = Val(OperacionInfo.NumeroControl.Substring(3))
                    Case Else
                        ' Unrecognized series keep the control number as it is.
                        mLorvavexFolios.NextFolio = OperacionInfo.NumeroControl
                End Select
            Case rfcClienteB
                Select Case Serie.Trim.ToUpper
                    Case "V"
                        mLorvavexFolios.NextFolio = Val(OperacionInfo.NumeroControl.Substring(1))
                    Case "NCV"
                        mLorvavexFolios.NextFolio = Val(OperacionInfo.NumeroControl.Substring(3))
                    Case "MV"
                        mLorvavexFolios.NextFolio = Val(OperacionInfo.NumeroControl.Substring(2))
                    Case "CRMV"
                        ' Four characters are skipped, so "CRMV0012" gives 12.
                        mLorvavexFolios.NextFolio = Val(OperacionInfo.NumeroControl.Substring(4))
                    Case Else
                        mLorvavexFolios.NextFolio = OperacionInfo.NumeroControl
                End Select
            Case rfcClienteC, rfcClienteD
                ' These two issuers use the control number unchanged for every series.
                mLorvavexFolios.NextFolio = OperacionInfo.NumeroControl
        End Select
    End Sub

#End Region

End Class

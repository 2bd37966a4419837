' Keeps the alert titled by TituloAlerta in step with the process month and year stored as project
' variables. UpdateProcessMonth reads both variables, formats them as month name "de" year, then
' updates the existing alert or builds an active one, and saves it.
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

Namespace BusinessLayer
Public Class CLS_AlertasBAL
    ''' <summary>
    ''' Program and section under which both process variables are looked up.
    ''' </summary>
    Const ProgramName As String = "Polizas"
    Const SectionName As String = "Polizas"
    ''' <summary>
    ''' Variable de mes proceso
    ''' </summary>
    Public Const ActualMonth = "MesProceso"
    ''' <summary>
    ''' Variable de año proceso
    ''' </summary>
    Public Const ActualYear = "AnioProceso"
    ''' <summary>
    ''' Titulo de la alerta
    ''' </summary>
    Public Const TituloAlerta = "SINF - Mes Proceso"

    ''' <summary>
    ''' Actualiza el periodo de proceso.
    ''' </summary>
    Public Function UpdateProcessMonth() As Boolean
        Dim odtVariableBal As New CLS_ProjectVariableBAL
        Dim odtVariableInfoActualMonth As CLS_ProjectVariableInfo = odtVariableBal.GetProjectVariable(ProgramName, SectionName, ActualMonth)
        Dim odtVariableInfoActualYear As CLS_ProjectVariableInfo = odtVariableBal.GetProjectVariable(ProgramName, SectionName, ActualYear)

        ' Both variables are required; if either is missing nothing is saved and the function ends
        ' without a Return, yielding False.
        If odtVariableInfoActualMonth IsNot Nothing AndAlso odtVariableInfoActualYear IsNot Nothing Then
            Dim odtAlertasConfigBAL As New CLS_AlertasConfigBAL
            Dim odtAlertasConfigInfo As CLS_AlertasConfigInfo = odtAlertasConfigBAL.GetEntityObject(TituloAlerta)
            If Not odtAlertasConfigInfo Is Nothing Then
                ' An existing alert keeps its current Activo flag; only its text changes.
                odtAlertasConfigInfo.Valor = String.Format("{0} de {1}", CLS_DateTime.GetMonthName_ESMX(odtVariableInfoActualMonth.NumeroValue), odtVariableInfoActualYear.NumeroValue)
            Else
                odtAlertasConfigInfo = New CLS_AlertasConfigInfo With {.Titulo = TituloAlerta}
                odtAlertasConfigInfo.Valor = String.Format("{0} de {1}", CLS_DateTime.GetMonthName_ESMX(odtVariableInfoActualMonth.NumeroValue), odtVariableInfoActualYear.NumeroValue)

                odtAlertasConfigInfo.Activo = True
            End If
            ' Saves either the updated or the new entity, so every call rewrites the text.
            odtAlertasConfigBAL.Save(odtAlertasConfigInfo)

            Return True
        Else

        End If
    End Function

End Class
End Namespace

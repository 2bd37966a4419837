' Reads the process month and year from project variables and saves them as text such as "<month
' name> de <year>" into the alert configuration entry whose title is TituloAlerta, creating and
' activating that entry if none exists.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.PROCNASA.BusinessLayer

Namespace BusinessLayer

	Public Class CLS_AlertasBAL

#Region "Constantes"

        Private Const ProgramName As String = "Polizas"
        Private Const SectionName As String = "Polizas"
        Public Const ActualMonth As String = "MesProceso"
		Public Const ActualYear As String = "AnioProceso"

		Public Const TituloAlerta As String = "SINF - Mes Proceso"

#End Region ' Constantes

#Region "Métodos"

        Public Function UpdateProcessMonth() As Boolean

            Dim IsUpdated As Boolean
        
            Dim VariableBAL As New CLS_ProjectVariableBAL

            ' Both values are read under the same program and section names; if either is missing,
            ' nothing is saved and the function returns False.
            Dim MesProceso As CLS_ProjectVariableInfo = VariableBAL.GetProjectVariable(ProgramName, SectionName, ActualMonth)
            Dim AnioProceso As CLS_ProjectVariableInfo = VariableBAL.GetProjectVariable(ProgramName, SectionName, ActualYear)

            If Not MesProceso Is Nothing _
                AndAlso Not AnioProceso Is Nothing _
                Then

                Dim ConfigBAL As New CLS_AlertasConfigBAL
                Dim Config As CLS_AlertasConfigInfo = ConfigBAL.GetEntityObject(TituloAlerta)

                If Not Config Is Nothing Then
                    ' An existing entry only has its Valor replaced, so its Activo flag stays as
                    ' it was.
                    Config.Valor = String.Format("{0} de {1}", CLS_DateTime.GetMonthName_ESMX(CInt(MesProceso.NumeroValue)), AnioProceso.NumeroValue)
                Else
                    ' A new entry is created with the alert title and marked active.
                    Config = New CLS_AlertasConfigInfo With {.Titulo = TituloAlerta}
                    Config.Valor = String.Format("{0} de {1}", CLS_DateTime.GetMonthName_ESMX(CInt(MesProceso.NumeroValue)), AnioProceso.NumeroValue)
                    Config.Activo = True
                End If

                ConfigBAL.Save(Config)

                IsUpdated = True

            End If

            ' This is True only once Save has completed without throwing.
            Return IsUpdated

        End Function

#End Region ' Métodos

    End Class

End Namespace

' Holds the name of the "Tipo De Datos" book and a connection string copied from the global
' configuration when an instance is created; it runs no queries of its own.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.General
Imports LORVAVEX.MINETRA.CoreFoundation.Common.EntityObjects

Namespace DataLayer
Public Class CLS_TipoDeDatosDAL

    Public Const BookName As String = "Tipo De Datos"

#Region "Propiedades"
    Private m_ConnectionString As String
    Public Property ConnectionString As String
        Get
            Return m_ConnectionString
        End Get
        Set(value As String)
            m_ConnectionString = value
        End Set
    End Property

#End Region

#Region "Contructor"
    Public Sub New()
        ' The copy happens only when PROCNASA.GLOBAL.CONFIG exists and its SystemConnectionString
        ' is non-empty; otherwise ConnectionString stays Nothing.
        If PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso (Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString)) Then
            Me.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
        End If
    End Sub
#End Region

End Class
End Namespace

' Exposes the BookName and HeaderTableName constants, both "eDepartamentoContable", plus an empty
' constructor; the class has no other members.
Option Explicit On
Option Strict On

Namespace DataLayer
Public Class CLS_DepartamentoDAL

    Public Const BookName As String = "eDepartamentoContable"
    Public Const HeaderTableName As String = "eDepartamentoContable"

#Region " Miembros"


#End Region

#Region " Constructores "
    Public Sub New()
    End Sub
#End Region

#Region " Propiedades "

#End Region

#Region " Metodos "

#End Region

End Class
End Namespace

' Exposes only the BookName constant, "DriverEstadoDeCuenta", and an empty constructor, so callers
' can refer to that book by one shared name.
Option Explicit On
Option Strict On

Namespace DataLayer
Public Class CLS__DriverEstadoDeCuentaDAL

    Public Const BookName As String = "DriverEstadoDeCuenta"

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

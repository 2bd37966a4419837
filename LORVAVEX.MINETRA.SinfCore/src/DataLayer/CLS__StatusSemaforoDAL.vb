' Holds only BookName, the constant naming the StatusCobranza book.
Imports System.Data.SqlClient
Namespace DataLayer

Public Class CLS__StatusSemaforoDAL
    Public Const BookName As String = "StatusCobranza"
End Class

End Namespace

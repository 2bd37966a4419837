' Stand-in for the missing LORVAVEX.PROCNASA framework: the program's users (table USUARIOS of the
' password database, see Schema.sql).
Imports System.Data.SqlClient

Namespace LORVAVEX.PROCNASA.Classes
    Public Class CLS_USUARIO
        Public Property ID As Integer
        Public Property Login As String = ""
        Public Property Password As String = ""
        Public Property Nombre As String = ""
        Public Property Iniciales As String = ""

        Private Shared Function FindRow(ByVal login As String) As DataRow
            Using cn As New SqlConnection([GLOBAL].CONFIG.PassConnectionString)
                Using cmd As New SqlCommand("SELECT ID, Login, Password, Nombre, Iniciales FROM USUARIOS WHERE UPPER(Login) = UPPER(@Login)", cn)
                    cmd.Parameters.AddWithValue("@Login", If(login, "").Trim())
                    Dim dt As New DataTable()
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                    Return If(dt.Rows.Count > 0, dt.Rows(0), Nothing)
                End Using
            End Using
        End Function

        ''' <summary>True when the login exists and the password matches it.</summary>
        Public Shared Function ExistUsuario_(ByVal login As String, ByVal password As String) As Boolean
            Dim row = FindRow(login)
            Return row IsNot Nothing AndAlso String.Equals(If(row("Password"), "").ToString(), If(password, ""), StringComparison.Ordinal)
        End Function

        ''' <summary>The user of that login, or Nothing.</summary>
        Public Shared Function GetUsuaurioByLogin_(ByVal login As String) As CLS_USUARIO
            Dim row = FindRow(login)
            If row Is Nothing Then Return Nothing
            Return New CLS_USUARIO With {
                .ID = Convert.ToInt32(row("ID")),
                .Login = row("Login").ToString(),
                .Password = row("Password").ToString(),
                .Nombre = If(IsDBNull(row("Nombre")), "", row("Nombre").ToString()),
                .Iniciales = If(IsDBNull(row("Iniciales")), "", row("Iniciales").ToString())}
        End Function
    End Class

    ''' <summary>Declared (as a field type) by the received-invoices form; no member of it is used.</summary>
    Public Class CLS_PERMISOS
    End Class
End Namespace

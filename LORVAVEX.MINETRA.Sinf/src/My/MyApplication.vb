' Prepares the application at startup: it sets the culture and product identity, loads
' configuration into the shared [GLOBAL] state when none is present, and confirms the database can
' be reached. When no user is logged in yet, it signs one in from command-line arguments. It can
' then run one menu option and exit. Every failure shows a message and ends the process.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.Classes
Imports LORVAVEX.MINETRA.Sinf.Classes

Namespace My
    Partial Class MyApplication

        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            Try
                ' Culture is set first so later date and number formatting follows es-MX
                ' conventions.
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-MX")
                [GLOBAL].SateliteProductName = "Sinf"

                [GLOBAL].SateliteProductVersion = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileVersion
                ' Configuration is read only when it is missing or its system connection string is
                ' blank, so an already-populated CONFIG is kept.
                If [GLOBAL].CONFIG Is Nothing OrElse [GLOBAL].CONFIG.SystemConnectionString.Trim = "" Then
                    [GLOBAL].CONFIG = New CLS_Config99("Lorvavex", Environment.CurrentDirectory)
                    With [GLOBAL].CONFIG
                        .Read()
                        .CONN_STRING_SIST = .EstuderConnectionString
                        .CONN_STRING_PASS = .PassConnectionString
                        .CONN_STRING_BOOK = .SystemConnectionString
                        .CLAVE_SISTEMA = My.Resources.SystemName
                    End With
                End If

                ' Every later step needs the database, so a failed check ends the application
                ' here.
                If SqlHelper.VerifyDatabaseConnection([GLOBAL].CONFIG.SystemConnectionString) Then
                    If [GLOBAL].gUsuario Is Nothing OrElse [GLOBAL].gUsuario.Login.Trim = "" Then
                        ' Argument 0 is the login and argument 1 the password; with no arguments,
                        ' startup simply continues.
                        If e.CommandLine.Count > 0 Then
                            If e.CommandLine.Count < 2 Then
                                MessageBox.Show("Falta la contraseña del usuario", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                End
                            End If
                            If CLS_USUARIO.ExistUsuario_(e.CommandLine(0), e.CommandLine(1)) Then
                                [GLOBAL].gUsuario = CLS_USUARIO.GetUsuaurioByLogin_(e.CommandLine(0))

                            Else
                                MessageBox.Show("No existe el usuario", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                End
                            End If
                            ' A third argument names a menu option, and arguments from index 3 on
                            ' become its parameters. For example, "user pass X a b" runs X with
                            ' parameters a and b, then ends.
                            If e.CommandLine.Count > 2 Then
                                Dim opcion As String = e.CommandLine(2)
                                Dim opt As New CLS_MenuOption(opcion)
                                If e.CommandLine.Count > 3 Then
                                    For p As Integer = 3 To e.CommandLine.Count - 1
                                        opt.ParameterList.Add(e.CommandLine(p))
                                    Next
                                End If
                                opt.PerformOption()
                                End
                            End If
                        End If
                    End If
                Else
                    MessageBox.Show("No hay conexión a la base de datos, o verificar lorvavex.sys", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End
                End If

            Catch ex As Exception
                ' Any exception shows the failing method's name and message, then ends the
                ' process.
                MessageBox.Show(String.Format("{0} ::: {1}", ex.TargetSite.Name, ex.Message))
                End
            End Try
        End Sub

    End Class
End Namespace

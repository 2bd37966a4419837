' Part of xFEC640110 that no copy holds: the Crear BD and Verificar CFDI 3.3 buttons of the interface database.
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Interfase

Partial Public Class xFEC640110
    Private Function InterfaseConnectionString() As String
        Dim info = InterfaseCtrL_SQLDatabaseConnectionXtraUserControl.ConnectionInfo
        Return PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(info.Server, info.UserName, info.Password, info.Database)
    End Function

    ''' <summary>Creates the interface tables in the database entered (the database must exist).</summary>
    Private Sub CreateDatabaseSimpleButton_Click(sender As Object, e As EventArgs) Handles CreateDatabaseSimpleButton.Click
        RunDatabaseAction("CreateDatabaseSimpleButton_Click", "Base de datos de la interfaz creada correctamente.", Function(cs) CLS_InterfaseGenericSQLBAL.CreateDatabaseTables(cs))
    End Sub

    ''' <summary>Checks that the interface database has the CFDI 3.3 fields and creates those it lacks.</summary>
    Private Sub VerifyCFDI33SimpleButton1_Click(sender As Object, e As EventArgs) Handles VerifyCFDI33SimpleButton1.Click
        RunDatabaseAction("VerifyCFDI33SimpleButton1_Click", "La base de datos cuenta con los campos de CFDI 3.3.", Function(cs) CLS_InterfaseGenericSQLBAL.VerifyDatabaseTables33(cs))
    End Sub

    Private Sub RunDatabaseAction(ByVal name As String, ByVal okMessage As String, ByVal action As Func(Of String, Boolean))
        If Not bEnableEvents Then Return
        bEnableEvents = False
        Cursor = Cursors.WaitCursor
        Try
            If Not InterfaseCtrL_SQLDatabaseConnectionXtraUserControl.ValidateDatabaseConnection Then
                MessageBox.Show("No fue posible realizar la conexión con la base de datos especificada.")
            ElseIf action(InterfaseConnectionString()) Then
                MessageBox.Show(okMessage, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("No fue posible completar el proceso en la base de datos especificada.")
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("{0}: {1}", name, ex.Message))
        Finally
            SetProgramMessage("")
            bEnableEvents = True
            Cursor = Cursors.Default
        End Try
    End Sub
End Class

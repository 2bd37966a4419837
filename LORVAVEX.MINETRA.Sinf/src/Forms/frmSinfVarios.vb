' Small screens and helpers that Sinf's forms use, written from their callers.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

''' <summary>The wait window that SplashScreenManager shows.</summary>
Public Class WaitForm1
    Inherits DevExpress.XtraWaitForm.WaitForm
End Class

''' <summary>Shows the result of the month-close validation.</summary>
Public Class frmCierreValidacResult
    Inherits frmSinfProceso
    Public Property msjeValidacion As String = ""
    Public Sub New()
        MyBase.New("Resultado de la validación del cierre")
        Grid.Visible = False
        Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Both})
        AddHandler Load, Sub() Controls.OfType(Of TextBox)().First().Text = msjeValidacion
    End Sub
End Class

Public Class CLS_Email
    Public Shared Function IsValidEmailAddress(ByVal address As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(address) AndAlso Text.RegularExpressions.Regex.IsMatch(address.Trim, "^[^@\s]+@[^@\s]+\.[^@\s]+$")
    End Function
End Class

''' <summary>Privemex request: the depositors file already lies in the bank's entrada folder; this waits (up to
''' CMResponseWaitTime seconds) for the bank's reply of the same name in the salida folder and stores it.</summary>
Public Class xSIP110010
    Inherits frmSinfProceso
    Public Property ResponseInfo As CLS_PrivemexRespuestasInfo
    Public Property ConfigGralInfo As CLS_GeneralConfigInfo
    Public Property SelectedClients As DataTable
    Public Property FullFileName As String = ""
    Public Property ErrorMessage As String
    Public Property WasProcessed As Boolean
    Public Property TimeOut As Boolean
    Private WithEvents Reloj As New Timer With {.Interval = 1000}
    Private Inicio As Date

    Public Sub New()
        MyBase.New("Solicitud al banco")
        Size = New Size(700, 400)
    End Sub

    Private Sub xSIP110010_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Muestra(SelectedClients)
        Inicio = Now
        Reloj.Start()
    End Sub

    Private Function Respuesta() As String
        Dim carpeta = IO.Path.Combine(ConfigGralInfo.CMDirectorio, ConfigGralInfo.CMRefBancaria, "altadepositantes", "salida")
        If Not IO.Directory.Exists(carpeta) Then Return Nothing
        Return IO.Directory.GetFiles(carpeta, IO.Path.GetFileNameWithoutExtension(FullFileName) & "*").FirstOrDefault()
    End Function

    Private Sub Reloj_Tick(sender As Object, e As EventArgs) Handles Reloj.Tick
        Try
            Dim archivo = Respuesta()
            If archivo IsNot Nothing Then
                Reloj.Stop()
                Dim bal As New CLS_PrivemexRespuestasBAL()
                ResponseInfo = bal.GetEntityObject(archivo, ResponseInfo)
                ' The bank answers each depositor by its alias (the client's num_doc); its RFC comes from the clients sent.
                For Each d In If(ResponseInfo.Depositantes, New List(Of CLS_PrivemexDepositantesInfo))
                    d.RFC = SelectedClients.Select("num_doc = " & d.ClientId).Select(Function(r) r("RFC").ToString).FirstOrDefault()
                Next
                bal.Save(ResponseInfo)
                WasProcessed = True
                Close()
            ElseIf (Now - Inicio).TotalSeconds > Math.Max(ConfigGralInfo.CMResponseWaitTime, 1) Then
                Reloj.Stop()
                TimeOut = True
                ErrorMessage = "El banco no respondió en el tiempo de espera."
                Close()
            Else
                Estado.Text = String.Format("Esperando respuesta del banco… {0:0} s", (Now - Inicio).TotalSeconds)
            End If
        Catch ex As Exception
            Reloj.Stop()
            ErrorMessage = ex.Message
            Close()
        End Try
    End Sub
End Class

''' <summary>Zips the SAT electronic-accounting XML files.</summary>
Public Class CLS_Zip
    ''' <summary>Writes zipFile holding the file fileToAdd under the name entryName.</summary>
    Public Shared Sub CompressFileByPath(ByVal fileToAdd As String, ByVal entryName As String, ByVal zipFile As String)
        If IO.File.Exists(zipFile) Then IO.File.Delete(zipFile)
        Using zip = IO.Compression.ZipFile.Open(zipFile, IO.Compression.ZipArchiveMode.Create)
            IO.Compression.ZipFileExtensions.CreateEntryFromFile(zip, fileToAdd, IO.Path.GetFileName(entryName))
        End Using
    End Sub
End Class

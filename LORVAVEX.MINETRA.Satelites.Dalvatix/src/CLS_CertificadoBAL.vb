' Written from the callers: the CSD certificates of the issuer (book eFact_Certificates).
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects

''' <summary>
''' Holds one certificate row. The string properties start as "", so RestoreCertificadoFileFromDb
''' can trim SerialNumber on a fresh instance, while the byte arrays start as Nothing.
''' </summary>
Public Class CLS_CertificadoInfo
    Public Property Id As Integer
    Public Property SerialNumber As String = ""
    Public Property ValidFrom As Date
    Public Property ValidTo As Date
    Public Property Active As Boolean
    Public Property Data As String = ""
    Public Property PfxFile As Byte()
    Public Property PfxPassword As String = ""
    Public Property Password As String = ""
    Public Property KeyFileBytes As Byte()
    Public Property CetificateFileBytes As Byte()
    Public Property PrivateKeyLength As Integer
    ''' <summary>Path of the key file restored from the database (KeyConfigFile).</summary>
    Public Property ResultKeyFile As String = ""
End Class

''' <summary>
''' Every data call goes through a new CLS_CertificadoDAO, so no DAO state is kept between calls.
''' </summary>
Public Class CLS_CertificadoBAL
    Public Property ConnectionString As String = ""
    ''' <summary>Folder where RestoreCertificadoFileFromDb writes the key file (the temp folder when empty).</summary>
    Public Property TempPath As String = ""

    ''' <summary>
    ''' The DAO is built on each call with the current ConnectionString, so a changed
    ''' ConnectionString applies from the next call on.
    ''' </summary>
    Private Function Dao() As CLS_CertificadoDAO
        Return New CLS_CertificadoDAO With {.ConnectionString = ConnectionString}
    End Function

    Public Function GetCertificadoActivo(InvoiceDate As Date) As CLS_CertificadoInfo
        Return Dao().GetCertificadoActivo(InvoiceDate)
    End Function

    Public Function GetCertificadosTable() As DataTable
        Return Dao().GetCetificadosTable()
    End Function

    Public Sub AlterTableCertificateTable()
        Dao().AlterTableCertificateTable()
    End Sub

    Public Function CheckFields() As Integer
        Return Dao().CheckFields()
    End Function

    Public Function CheckIfBookExists() As Boolean
        Return New CLS_Book With {.ConnectionString = ConnectionString}.ChkifBookExists(CLS_CertificadoDAO.BookName)
    End Function

    ''' <summary>Creates the certificate book, its columns and its file columns.</summary>
    Public Function CreateBook() As Integer
        ' The book is created first, then its columns are checked and the table altered. The
        ' result of CheckFields is discarded and only the book id is returned.
        Dim id As Integer = MOD_Funciones.CreateBook(CLS_CertificadoDAO.BookName, "Certificados de sello digital", True, True, 0, ConnectionString)
        CheckFields()
        AlterTableCertificateTable()
        Return id
    End Function

    Public Function GetCertificateBookStructure(AssemblyName As String) As CLS_BookStructure
        Dim book As New CLS_BookInfo With {.Name = CLS_CertificadoDAO.BookName, .Description = "Certificados de sello digital", .IsInternalBook = True, .IsForModule = True, .ModuleName = AssemblyName}
        Dim tpl As New CLS_Template With {.Description = "Certificados de sello digital"}
        Dim i As Integer = 0
        ' Each entry is "name|type|length". For example, "Data|TEXTO|8000" gives FieldName and
        ' Description "Data", FieldType TEXTO and Length 8000. CInt throws if the length part is
        ' not numeric.
        For Each f In {"SerialNumber|TEXTO|20", "ValidFrom|FECHA|0", "ValidTo|FECHA|0", "Active|NUMERO|0", "Data|TEXTO|8000", "PfxPassword|TEXTO|50", "Password|TEXTO|50", "PrivateKeyLength|NUMERO|0",
                       "KeyFileBytes|ARCHIVO|0", "CetificateFileBytes|ARCHIVO|0", "KeyConfigFile|ARCHIVO|0", "PfxFile|ARCHIVO|0"}
            Dim p = f.Split("|"c)
            ' TabIndex follows list order, so the twelve fields get positions 0 to 11.
            tpl.Fields.Add(New CLS_Template_Fields With {.FieldName = p(0), .Description = p(0), .FieldType = p(1), .Length = CInt(p(2)), .SectionType = "E", .TabIndex = i})
            i += 1
        Next
        Return New CLS_BookStructure(AssemblyName, book, "Certificados de sello digital", tpl)
    End Function

    ''' <summary>Writes the certificate's key file (KeyConfigFile) to TempPath and returns its path ("" when none is stored).</summary>
    Public Function RestoreCertificadoFileFromDb(CertificadoInfo As CLS_CertificadoInfo) As String
        Dim bytes As Byte() = Dao().GetCertificadoFileFromDb(CertificadoInfo)
        ' Only Nothing counts as "no file". An empty array still writes an empty file.
        If bytes Is Nothing Then Return ""
        Dim folder As String = If(String.IsNullOrEmpty(TempPath), IO.Path.GetTempPath(), TempPath)
        ' CreateDirectory does nothing when the folder already exists.
        IO.Directory.CreateDirectory(folder)
        ' The name depends only on the trimmed serial number, so each restore of the same
        ' certificate overwrites the same file.
        Dim path As String = IO.Path.Combine(folder, CertificadoInfo.SerialNumber.Trim() & ".key.xml")
        IO.File.WriteAllBytes(path, bytes)
        Return path
    End Function

    ''' <summary>Mails the administrator when the certificate expires within 30 days.</summary>
    Public Sub NotifyCertificateExpiration(CertificadoInfo As CLS_CertificadoInfo, Config As CLS_EstuderConfigurationInfo)
        If CertificadoInfo Is Nothing OrElse Config Is Nothing OrElse String.IsNullOrEmpty(Config.AdministratorEmail) OrElse String.IsNullOrEmpty(Config.SmtpServer) Then Exit Sub
        ' Whole days between today and the expiry date. Example: expiry ten days ahead gives 10
        ' and a mail is sent, while 31 returns at the next check. An expired certificate gives a
        ' negative number and is mailed too.
        Dim days As Integer = CInt((CertificadoInfo.ValidTo.Date - Date.Today).TotalDays)
        If days > 30 Then Exit Sub
        Try
            ' A port of 0 or less falls back to 25.
            Using smtp As New System.Net.Mail.SmtpClient(Config.SmtpServer, If(Config.SmtpPort > 0, Config.SmtpPort, 25))
                smtp.EnableSsl = Config.SmtpSSL
                ' In Visual Basic, Nothing compares equal to "", so a missing login also leaves
                ' the client without credentials.
                If Config.SmtpLogin <> "" Then smtp.Credentials = New System.Net.NetworkCredential(Config.SmtpLogin, Config.SmtpPass)
                ' The administrator address is both sender and recipient.
                smtp.Send(Config.AdministratorEmail, Config.AdministratorEmail, "Certificado de sello digital por vencer",
                          String.Format("El certificado {0} vence el {1:dd/MM/yyyy} ({2} días).", CertificadoInfo.SerialNumber, CertificadoInfo.ValidTo, days))
            End Using
        Catch ex As Exception
            ' Send failures go only to the console and are not rethrown, so the caller cannot tell
            ' whether the mail went out.
            Console.WriteLine("CLS_CertificadoBAL.NotifyCertificateExpiration: " & ex.Message)
        End Try
    End Sub
End Class

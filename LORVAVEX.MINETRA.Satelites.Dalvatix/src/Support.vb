' Written from the callers: small helpers of the Dalvatix BALs (mail, paths, projects, signature cycles, settings).
Imports System.IO
Imports System.Net.Mail
Imports System.Xml.Serialization
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Partial Public Module MOD_Funciones_Extra
    ''' <summary>The folder with a trailing separator.</summary>
    Public Function mod_path_(path As String) As String
        ' Null or empty input gives "" rather than a lone separator.
        If String.IsNullOrEmpty(path) Then Return ""
        ' Either separator is accepted as a trailing one. For example, "C:\data" becomes
        ' "C:\data\" on Windows, while "C:\data/" is returned unchanged.
        Return If(path.EndsWith("\") OrElse path.EndsWith("/"), path, path & IO.Path.DirectorySeparatorChar)
    End Function

    ''' <summary>Old name of the settings loader: the Estuder configuration (SMTP and company data).</summary>
    <Runtime.CompilerServices.Extension>
    Public Function GetConfig(config As LORVAVEX.PROCNASA.BusinessLayer.CLS_Config99) As LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_EstuderConfigurationInfo
        ' The config argument is not used. Each call builds a new CLS_ClientConfiguration and
        ' reads the settings again, and the extension form lets callers write x.GetConfig().
        Return New LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer.CLS_ClientConfiguration().GetConfig()
    End Function
End Module

Public Class CLS_Email
    Public Shared Function IsValidEmailAddress(address As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(address) AndAlso Text.RegularExpressions.Regex.IsMatch(address.Trim(), "^[^@\s]+@[^@\s]+\.[^@\s]+$")
    End Function

    Public Shared Sub SendEmailMessage(server As String, port As Integer, login As String, password As String, fromAddress As String, displayName As String,
                                       recipients As List(Of String), subject As String, body As String, highPriority As Boolean, isHtml As Boolean,
                                       attachments As List(Of String), ssl As Boolean)
        ' A blank fromAddress falls back to login as the sender. The Using block disposes the
        ' message together with its attachments once the send finishes or fails.
        Using msg As New MailMessage() With {.From = New MailAddress(If(String.IsNullOrWhiteSpace(fromAddress), login, fromAddress), displayName), .Subject = subject, .Body = body,
                                             .IsBodyHtml = isHtml, .Priority = If(highPriority, MailPriority.High, MailPriority.Normal)}
            ' recipients is iterated without a check, so it must be a list.
            For Each r In recipients : msg.To.Add(r) : Next
            For Each a In If(attachments, New List(Of String))
                ' Attachment paths that do not exist are skipped without error.
                If File.Exists(a) Then msg.Attachments.Add(New Attachment(a))
            Next
            ' A port of 0 or below falls back to 25.
            Using smtp As New SmtpClient(server, If(port > 0, port, 25)) With {.EnableSsl = ssl}
                ' Credentials are set only when login is non-empty. Otherwise the client sends
                ' without them.
                If Not String.IsNullOrEmpty(login) Then smtp.Credentials = New Net.NetworkCredential(login, password)
                smtp.Send(msg)
            End Using
        End Using
    End Sub
End Class

Public Class CLS_Funciones
    ''' <summary>Path of the icon file (png/ico) of that name in the program's Resources folder; "" when there is none.</summary>
    Public Function GetResourceIcon_Path(name As String) As String
        ' The folder is resolved from the program's base directory, not the current directory.
        Dim dir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources")
        If Not Directory.Exists(dir) Then Return ""
        ' The pattern name & ".*" matches any extension. If several files share the name, which
        ' one is returned depends on the order GetFiles yields.
        Return If(Directory.GetFiles(dir, name & ".*").FirstOrDefault(), "")
    End Function
End Class

Public Class CoreException
    Inherits Exception
    Public Property EventName As String = ""
    Public Sub New(message As String, Optional eventName As String = "")
        MyBase.New(message)
        Me.EventName = eventName
        ' The console line is written as soon as the exception is constructed, whether or not it
        ' is ever thrown.
        Console.WriteLine("{0}: {1}", eventName, message)
    End Sub
    ''' <summary>Logs that an import's files went to the error folder.</summary>
    Public Shared Sub CoreException_MoverArchivosImportacion_AError(fileName As String, destination As String)
        Console.WriteLine("Archivo {0} movido a {1}", fileName, destination)
    End Sub
    ''' <summary>Mails the error to the administrator of the Estuder configuration (when mail is set up).</summary>
    Public Shared Sub CoreException_EnviarCorreoError(subject As String, body As String)
        Try
            Dim cfg = New LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer.CLS_ClientConfiguration().GetConfig()
            ' The method returns silently when there is no configuration, no SMTP server, or an
            ' invalid administrator address.
            If cfg Is Nothing OrElse String.IsNullOrEmpty(cfg.SmtpServer) OrElse Not CLS_Email.IsValidEmailAddress(cfg.AdministratorEmail) Then Exit Sub
            ' The SMTP login is also the sender. The mail is plain text, high priority and has no
            ' attachments.
            CLS_Email.SendEmailMessage(cfg.SmtpServer, cfg.SmtpPort, cfg.SmtpLogin, cfg.SmtpPass, cfg.SmtpLogin, "Dalvatix", New List(Of String) From {cfg.AdministratorEmail}, subject, body, True, False, Nothing, cfg.SmtpSSL)
        Catch ex As Exception
            ' Mail failures are only written to the console and never rethrown, so reporting one
            ' error cannot raise another.
            Console.WriteLine("CoreException_EnviarCorreoError: " & ex.Message)
        End Try
    End Sub
End Class

''' <summary>Base of the small entity BALs kept in a book of their own: one header row per object, its columns
''' the object's simple properties (Id = NUM_DOC); the book is made on first use.</summary>
Public MustInherit Class CLS_BookEntityBAL(Of T As {Class, New})
    Public Property ConnectionString As String = ""
    ''' <summary>
    ''' BookName is used both to create the book and to resolve its header table. KeyField is placed
    ''' inside brackets in the SELECT, so it must be a column name.
    ''' </summary>
    Protected MustOverride ReadOnly Property BookName As String
    Protected MustOverride ReadOnly Property KeyField As String

    Private Shared Function Props() As IEnumerable(Of Reflection.PropertyInfo)
        ' Only writable properties that are value types or String take part, and Id is excluded in
        ' any letter case. Lists and nested objects are therefore never stored.
        Return GetType(T).GetProperties().Where(Function(p) p.CanWrite AndAlso Not String.Equals(p.Name, "Id", StringComparison.OrdinalIgnoreCase) AndAlso (p.PropertyType.IsValueType OrElse p.PropertyType Is GetType(String)))
    End Function

    Private Function Table() As String
        Dim bk As New CLS_Book With {.ConnectionString = ConnectionString}
        ' The book is created only when it does not exist. A property added to T later is not
        ' added to an existing book by this method.
        If Not bk.ChkifBookExists(BookName) Then
            Dim tpl As New CLS_Template With {.Description = BookName}
            For Each p In Props()
                ' String maps to TEXTO and Date to FECHA. Everything else, including Boolean,
                ' enums and Decimal, maps to NUMERO, and every field gets length 250.
                tpl.Fields.Add(New CLS_Template_Fields With {.FieldName = p.Name, .Description = p.Name, .SectionType = "E"c, .Length = 250,
                    .FieldType = If(p.PropertyType Is GetType(String), "TEXTO", If(p.PropertyType Is GetType(Date), "FECHA", "NUMERO"))})
            Next
            bk.VerifyBookStruct(New CLS_BookStructure(My.Resources.AssemblyName, New CLS_BookInfo With {.Name = BookName, .Description = BookName, .IsInternalBook = True, .IsForModule = True}, BookName, tpl))
        End If
        Return DataLayer.Functions.GetHeaderTableName(BookName, ConnectionString)
    End Function

    Public Function GetEntityObject(key As Object) As T
        ' Table() runs on every lookup, which checks the book each time. The key is passed as
        ' parameter @k, and rows with NUM_DOC of 0 or below are ignored.
        Dim dt = New CLS_BaseDataObject With {.ConnectionString = ConnectionString}.ExecuteDatatable("SELECT * FROM [" & Table() & "] WHERE NUM_DOC > 0 AND [" & KeyField & "] = @k", {"@k"}, {key})
        ' With no matching row the result is Nothing. With several matches the first returned row
        ' is used, and there is no ORDER BY.
        If dt.Rows.Count = 0 Then Return Nothing
        Dim r = dt.Rows(0), o As New T
        ' Id is filled from NUM_DOC only when T has an Id property, and ?. skips the assignment
        ' otherwise.
        GetType(T).GetProperty("Id", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)?.SetValue(o, CInt(r("NUM_DOC")), Nothing)
        For Each p In Props()
            ' Null or missing columns leave the property at its default. Enums go through CInt
            ' first because they are stored as numbers.
            If dt.Columns.Contains(p.Name) AndAlso Not IsDBNull(r(p.Name)) Then p.SetValue(o, CTypeDynamic(If(p.PropertyType.IsEnum, CInt(r(p.Name)), r(p.Name)), p.PropertyType), Nothing)
        Next
        Return o
    End Function

    ''' <summary>Inserts (Id 0) or updates the object; returns its Id.</summary>
    Public Function Save(info As T) As Integer
        ' The call makes sure the book exists before inserting or updating. Its result is not
        ' needed here.
        Table()
        ' Enums and Booleans are stored as integers. In VB, CInt(True) is -1 and False is 0, and
        ' reading back converts any non-zero value to True.
        Dim f = Props().Select(Function(p) New CLS_FieldValues(p.Name, If(p.PropertyType.IsEnum OrElse p.PropertyType Is GetType(Boolean), CInt(p.GetValue(info, Nothing)), p.GetValue(info, Nothing)))).ToList()
        ' Save needs T to have an Id property. Without one, idProp is Nothing and the next line
        ' throws.
        Dim idProp = GetType(T).GetProperty("Id", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
        Dim id As Integer = CInt(idProp.GetValue(info, Nothing))
        ' An Id above 0 updates that NUM_DOC. An Id of 0 or below inserts a new row.
        If id > 0 Then
            DataLayer.Functions.UpdateinBook(BookName, f, Nothing, id, ConnectionString)
        Else
            id = DataLayer.Functions.InsertinBook(BookName, f, Nothing, ConnectionString)
            ' The new number is written back into info, so a second Save of the same object
            ' updates the row instead of inserting again.
            idProp.SetValue(info, id, Nothing)
        End If
        Return id
    End Function
End Class

Public Class CLS_CicloDeFirmasInfo
    ''' <summary>
    ''' The enum has a single member, FacturacionNormal, with value 0, and that is what gets stored.
    ''' </summary>
    Public Enum eTipoDeCiclo
        FacturacionNormal
    End Enum
    Public Property Id As Integer
    Public Property BookId As Integer
    Public Property Clave As String = ""
    Public Property Nombre As String = ""
    Public Property Descripcion As String = ""
    Public Property TipodeCiclo As eTipoDeCiclo
End Class

Public Class CLS_CicloDeFirmasBAL
    Inherits CLS_BookEntityBAL(Of CLS_CicloDeFirmasInfo)
    Protected Overrides ReadOnly Property BookName As String = "iCicloDeFirmas"
    ''' <summary>
    ''' GetEntityObject on this BAL takes a Clave value.
    ''' </summary>
    Protected Overrides ReadOnly Property KeyField As String = "Clave"
End Class

Public Class CLS_GruposFirmantesInfo
    Public Property Id As Integer
    Public Property CicloId As Integer
    Public Property Clave As String = ""
    Public Property Nombre As String = ""
    Public Property Descripcion As String = ""
    Public Property OrdenJerarquico As Integer
End Class

Public Class CLS_GruposFirmantesBAL
    Inherits CLS_BookEntityBAL(Of CLS_GruposFirmantesInfo)
    Protected Overrides ReadOnly Property BookName As String = "iGruposFirmantes"
    Protected Overrides ReadOnly Property KeyField As String = "Clave"
End Class

Public Class CLS_UsuariosFirmantesInfo
    Public Property Id As Integer
    Public Property IdGrupo As Integer
    Public Property IdUsuario As Integer
    Public Property Iniciales As String = ""
    Public Property Nombre As String = ""
End Class

Public Class CLS_UsuariosFirmantesBAL
    Inherits CLS_BookEntityBAL(Of CLS_UsuariosFirmantesInfo)
    Protected Overrides ReadOnly Property BookName As String = "iUsuariosFirmantes"
    ''' <summary>
    ''' GetEntityObject on this BAL takes a user id rather than a Clave.
    ''' </summary>
    Protected Overrides ReadOnly Property KeyField As String = "IdUsuario"
End Class

Public Class CLS_InterfaseBetaConfigBAL
    Public Function LoadConfiguration() As CLS_InterfaseBetaConfigInfo
        ' A new DAO is created on every call, and nothing is cached.
        Return New DataLayer.Interfaces.CLS_InterfaseBetaConfigDAO().GetConfiguration()
    End Function
End Class

''' <summary>The companies (projects) the consolidated reports cover, kept in MultiCompanyConfig.xml in the working folder.</summary>
Public Class CLS_MultiCompanyConfigInfo
    Public Class ProjectConfigInfo
        Public Property ProjectId As Integer
        Public Property RFC As String = ""
    End Class
    ''' <summary>
    ''' XmlSerializer maps elements by property name, so renaming these properties changes the
    ''' expected file layout.
    ''' </summary>
    Public Property ProjectsConfigList As New List(Of ProjectConfigInfo)

    Public Shared Function LoadConfig() As CLS_MultiCompanyConfigInfo
        ' The file is looked up in the current working directory at call time, not beside the
        ' program.
        Dim f As String = Path.Combine(Environment.CurrentDirectory, "MultiCompanyConfig.xml")
        ' A missing file returns Nothing. Malformed XML makes Deserialize throw to the caller.
        If Not File.Exists(f) Then Return Nothing
        Using s = File.OpenRead(f)
            Return CType(New XmlSerializer(GetType(CLS_MultiCompanyConfigInfo)).Deserialize(s), CLS_MultiCompanyConfigInfo)
        End Using
    End Function
End Class

Partial Public Module MOD_Funciones_Extra
    ''' <summary>Address of one of SAT's blacklists (CLS_ListanegraBAL.Save): the setting SatListasUrl (appSettings) or, by default,
    ''' the local stand-in: the folder ListasSAT beside the program, served through file://, which holds the lists to load.</summary>
    Public Function SatListUrl(fileName As String) As String
        Dim baseUrl As String = System.Configuration.ConfigurationManager.AppSettings("SatListasUrl")
        ' The fallback folder gets a trailing separator before conversion, so its file URI ends in
        ' "/".
        If String.IsNullOrEmpty(baseUrl) Then baseUrl = New Uri(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ListasSAT") & IO.Path.DirectorySeparatorChar).AbsoluteUri
        ' Any trailing slashes are trimmed and exactly one is added. So a setting given with or
        ' without a final slash yields the same address for fileName.
        Return baseUrl.TrimEnd("/"c) & "/" & fileName
    End Function
End Module

' Stand-in for the missing LORVAVEX.PROCNASA framework: the settings read from <name>.sys (e.g. lorvavex.sys).
' Format: one `Key=Value` a line; blank lines and lines starting with # or ; are skipped.
Imports System.IO
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.PROCNASA.BusinessLayer
    ''' <summary>
    ''' Read fills these properties from a file of Key=Value lines, and from one Server, Username
    ''' and Password it builds one connection string per database name. Two databases named alike
    ''' therefore get equal strings, and CLS_CHKConnections.Open gives them one shared transaction.
    ''' </summary>
    Public Class CLS_Config99
        ''' <summary>
        ''' mName and mFolder are set only by the two-argument constructor. After the parameterless
        ''' one, mName is Nothing, so FileName and Read throw a NullReferenceException.
        ''' </summary>
        Private ReadOnly mName As String
        Private ReadOnly mFolder As String

        Public Property Server As String = ""
        Public Property Username As String = ""
        Public Property Password As String = ""
        Public Property DbSystem As String = ""
        Public Property DbEstuder As String = ""
        Public Property DbPass As String = ""
        Public Property DbCFD As String = ""
        Public Property ProjectCode As String = ""
        Public Property ProjectName As String = ""
        Public Property LicenseCode As String = ""
        Public Property LicenseSerial As String = ""
        Public Property LicenseObjectId As String = ""
        Public Property SystemConnectionString As String = ""
        Public Property EstuderConnectionString As String = ""
        Public Property PassConnectionString As String = ""
        Public Property CONN_STRING_SIST As String = ""
        Public Property CONN_STRING_PASS As String = ""
        Public Property CONN_STRING_BOOK As String = ""
        Public Property CONN_STRING_CFD As String = ""
        Public Property CLAVE_SISTEMA As String = ""
        Public Property EncryptionKey As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String, ByVal folder As String)
            mName = name
            mFolder = folder
        End Sub

        ''' <summary>Full path of the settings file.</summary>
        Public ReadOnly Property FileName As String
            Get
                ' A Nothing folder becomes "", which makes the path relative to the current
                ' directory. The name is lower-cased, so name "Main" with folder "C:\App" gives
                ' "C:\App\main.sys".
                Return Path.Combine(If(mFolder, ""), mName.ToLowerInvariant() & ".sys")
            End Get
        End Property

        ''' <summary>Reads the settings file and builds the connection strings from server, user, password and database names.</summary>
        Public Overridable Sub Read()
            Dim values = ReadValues(FileName)
            ' A missing key yields "" instead of throwing, so an absent setting leaves its
            ' property empty. Keys match in any case because ReadValues builds its dictionary with
            ' OrdinalIgnoreCase.
            Dim v = Function(key As String) If(values.ContainsKey(key), values(key), "")
            Server = v("Server") : Username = v("Username") : Password = v("Password")
            DbSystem = v("DbSystem") : DbEstuder = v("DbEstuder") : DbPass = v("DbPass") : DbCFD = v("DbCFD")
            ProjectCode = v("ProjectCode") : ProjectName = v("ProjectName")
            LicenseCode = v("LicenseCode") : LicenseSerial = v("LicenseSerial") : LicenseObjectId = v("LicenseObjectId")
            EncryptionKey = v("EncryptionKey")
            ' The three strings differ only in the database name, and each shares Server, Username
            ' and Password.
            SystemConnectionString = SqlHelper.BuildSQLConnectionString(Server, Username, Password, DbSystem)
            EstuderConnectionString = SqlHelper.BuildSQLConnectionString(Server, Username, Password, DbEstuder)
            PassConnectionString = SqlHelper.BuildSQLConnectionString(Server, Username, Password, DbPass)
            ' When DbCFD is empty, the CFD string points at the system database.
            CONN_STRING_CFD = SqlHelper.BuildSQLConnectionString(Server, Username, Password, If(DbCFD = "", DbSystem, DbCFD))
        End Sub

        Protected Shared Function ReadValues(ByVal file As String) As Dictionary(Of String, String)
            ' The check throws before any property is assigned, so a failed Read leaves the
            ' earlier values in place.
            If Not System.IO.File.Exists(file) Then Throw New FileNotFoundException("No se encontró el archivo de configuración " & file, file)
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each line In System.IO.File.ReadAllLines(file)
                Dim t = line.Trim()
                ' A line without "=" is skipped without notice, just like blank and comment lines.
                If t = "" OrElse t.StartsWith("#") OrElse t.StartsWith(";") OrElse Not t.Contains("=") Then Continue For
                ' The split is at the first "=", so values may contain "=": "Password=a=b" gives
                ' key "Password" and value "a=b". A repeated key overwrites the earlier one, so
                ' the last line wins.
                Dim i = t.IndexOf("="c)
                values(t.Substring(0, i).Trim()) = t.Substring(i + 1).Trim()
            Next
            Return values
        End Function
    End Class

    ''' <summary>Settings of the corporate (consolidation) database, read from &lt;name&gt;.sys of the working folder: Server, Username, Password, DbMinetra.</summary>
    Public Class CLS_ConfigCorp
        Inherits CLS_Config99

        Public Property DbMinetraConnectionString As String = ""

        ''' <summary>
        ''' Environment.CurrentDirectory is read once, here, so a later change of directory does not
        ''' move the file.
        ''' </summary>
        Public Sub New(ByVal name As String)
            MyBase.New(name, Environment.CurrentDirectory)
        End Sub

        ''' <summary>
        ''' The base Read is not called, so only Server, Username, Password and
        ''' DbMinetraConnectionString are set. The other connection strings keep "".
        ''' </summary>
        Public Overrides Sub Read()
            Dim values = ReadValues(FileName)
            Dim v = Function(key As String) If(values.ContainsKey(key), values(key), "")
            Server = v("Server") : Username = v("Username") : Password = v("Password")
            DbMinetraConnectionString = SqlHelper.BuildSQLConnectionString(Server, Username, Password, v("DbMinetra"))
        End Sub
    End Class
End Namespace

' Stand-in for the missing LORVAVEX.PROCNASA framework: image, file, date and command-line helpers.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO

Namespace LORVAVEX.PROCNASA.BusinessLayer
    Public NotInheritable Class CLS_Image
        Private Sub New()
        End Sub

        Public Shared Function ConvertImageToByteArray(ByVal image As Image, ByVal format As ImageFormat) As Byte()
            ' Nothing in gives Nothing out; otherwise the bytes are whatever Image.Save writes for
            ' the requested format, such as ImageFormat.Png.
            If image Is Nothing Then Return Nothing
            Using ms As New MemoryStream()
                image.Save(ms, format)
                ' ToArray copies the written bytes out before the stream is disposed.
                Return ms.ToArray()
            End Using
        End Function
    End Class

    Public Class CLS_FileAccess
        Protected Sub New()
        End Sub

        Public Shared Sub WriteFile(ByVal fileName As String, ByVal data As Byte())
            ' The file is created or overwritten, and its folder must already exist.
            File.WriteAllBytes(fileName, data)
        End Sub

        Public Shared Sub WriteFile(ByVal fileName As String, ByVal text As String)
            File.WriteAllText(fileName, text)
        End Sub

        ''' <summary>
        ''' This behaves the same as the string overload of WriteFile.
        ''' </summary>
        Public Shared Sub WriteTextFile(ByVal fileName As String, ByVal text As String)
            File.WriteAllText(fileName, text)
        End Sub

        Public Shared Function GetFileAsByteArray(ByVal fileName As String) As Byte()
            Return File.ReadAllBytes(fileName)
        End Function
    End Class

    Public Class CLS_DateTime
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' One es-MX culture instance serves both the month names and the fallback parse.
        ''' </summary>
        Private Shared ReadOnly EsMx As New CultureInfo("es-MX")

        ''' <summary>Month name in Mexican Spanish with a capital letter ("Enero").</summary>
        Public Shared Function GetMonthName_ESMX(ByVal month As Integer) As String
            ' A month outside 1–13 makes GetMonthName throw; 13 gives "" in a twelve-month
            ' calendar, hence the empty check. For example, 1 turns "enero" into "Enero".
            Dim name = EsMx.DateTimeFormat.GetMonthName(month)
            Return If(name = "", "", Char.ToUpper(name(0)) & name.Substring(1))
        End Function

        ''' <summary>Reads a date written as dd/MM/yyyy, yyyy-MM-dd or yyyyMMdd (with or without time), or in Mexican format.</summary>
        Public Shared Function ParseExact(ByVal text As String) As DateTime
            Dim formats = {"dd/MM/yyyy", "dd/MM/yyyy HH:mm:ss", "d/M/yyyy", "d/M/yyyy H:mm:ss", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "yyyyMMdd"}
            Dim result As DateTime
            ' The exact formats are tried first with the invariant culture, so slash dates are
            ' always read day first. The eight-digit form is accepted without separators.
            If DateTime.TryParseExact(If(text, "").Trim(), formats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, result) Then Return result
            ' Anything the exact formats reject is parsed under es-MX without the Trim. It throws
            ' FormatException on unreadable text and ArgumentNullException on Nothing.
            Return DateTime.Parse(text, EsMx)
        End Function
    End Class

    Public NotInheritable Class CLS_ExecutableArguments
        Private Sub New()
        End Sub

        ''' <summary>Value of the argument NAME=value (name case-insensitive), or "" when absent.</summary>
        Public Shared Function ArgumentRequest(ByVal arguments As IEnumerable(Of String), ByVal name As String) As String
            If arguments Is Nothing Then Return ""
            For Each a In arguments
                ' The name must be followed directly by "=", so "USER=x" matches name "user" and
                ' returns "x", while "USERNAME=x" does not. The first match wins, and the value
                ' keeps its original case.
                If a IsNot Nothing AndAlso a.StartsWith(name & "=", StringComparison.OrdinalIgnoreCase) Then Return a.Substring(name.Length + 1)
            Next
            Return ""
        End Function
    End Class

    Public NotInheritable Class CLS_ServerZeroClient
        Private Sub New()
        End Sub

        ''' <summary>Result of an option run for an outside caller.</summary>
        Public Class Response
            Public Property OK As Boolean
            ''' <summary>
            ''' Description and Data start as "" rather than Nothing, so readers can use them
            ''' without null checks.
            ''' </summary>
            Public Property Description As String = ""
            Public Property Data As String = ""
        End Class
    End Class
End Namespace

Namespace LORVAVEX.PROCNASA.Interfaces
    ''' <summary>Documentation data of a form.</summary>
    Public Interface iDocumentable
        Property UrlDocumentation As String
        Property ProgramadorAutor As String
        Property FechaCreacionFormulario As Date
        Property DescripcionFormulario As String
        Property FechaModificacionFormulario As Date
        Property ProgramadorUltimaModificacion As String
    End Interface
End Namespace

Namespace LORVAVEX.PROCNASA.Data.GeneralTables
    ''' <summary>Progress of a long job: one row whose Message column a progress window shows.</summary>
    Public Class ProgressTableDataTable
        Inherits DataTable
        Public Sub New()
            MyBase.New("ProgressTable")
            Columns.Add("Message", GetType(String))
            ' One empty row is added at once, so a window can bind to Rows(0)("Message") before
            ' any progress is reported.
            Rows.Add("")
        End Sub
    End Class
End Namespace

' Written from the callers: import of CFDI XML files (xFEC580010, CLS_ReceivedComprobanteBAL, CLS_ComprobanteBAL).
' Each imported CFDI is kept in table ImportCFDXML (file name, UUID, version, direction, XML text).
Imports System.IO
Imports System.Xml.Linq

Namespace BusinessLayer.Interfaces
    ''' <summary>
    ''' Reads CFDI XML files from a folder into a DataTable, then stores each one in ImportCFDXML
    ''' once per UUID.
    ''' </summary>
    Public Class CLS_ImportCFDBAL
        Inherits LORVAVEX.MINETRA.CoreFoundation.CLS_BaseDataObject
        ''' <summary>
        ''' The name is put straight into the SQL text of every statement.
        ''' </summary>
        Private Const TableName As String = "ImportCFDXML"
        Private ReadOnly Direction As CLS_ComprobanteInfo.eCFDDirection
        ''' <summary>
        ''' An empty directory turns off the copy in ImportCFD.
        ''' </summary>
        Private ReadOnly ImportedDirectory As String
        Public Property TempPath As String = ""
        ''' <summary>The files read by LoadFilesFromDirectory: CFDFileName, CFDXMLString, Version, UUID.</summary>
        Public Property ImportCFDXMLTable As DataTable

        Public Sub New(direction As CLS_ComprobanteInfo.eCFDDirection, importedDirectory As String)
            Me.Direction = direction
            Me.ImportedDirectory = If(importedDirectory, "")
        End Sub

        ''' <summary>Creates table ImportCFDXML when the database lacks it.</summary>
        Public Shared Sub CreateImportCFDXMLTable()
            ' The system connection string is used here, whatever the instance is configured with.
            Dim cs = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            If LORVAVEX.PROCNASA.DataAccess.SqlHelper.TableExists(TableName, cs) Then Exit Sub
            ' The table is created once and is checked before each read or write.
            LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery("CREATE TABLE " & TableName & " (Id INT IDENTITY(1,1) PRIMARY KEY, FileName VARCHAR(260), UUID VARCHAR(40), Version VARCHAR(10), Direction INT, UserId VARCHAR(50), ImportDate DATETIME, CFDXMLString TEXT)", cs)
        End Sub

        Public Shared Function GetImportCFDXMLTableByUUID(uuid As String) As DataTable
            CreateImportCFDXMLTable()
            ' A throwaway instance with direction 0 and no imported folder runs the query.
            Return New CLS_ImportCFDBAL(0, "").ExecuteDatatable("SELECT * FROM " & TableName & " WHERE UUID = @u", {"@u"}, {uuid})
        End Function

        Public Sub LoadFilesFromDirectory(path As String)
            ' Each call replaces the earlier table and its rows.
            ImportCFDXMLTable = New DataTable(TableName)
            For Each c In {"CFDFileName", "CFDXMLString", "Version", "UUID"}
                ImportCFDXMLTable.Columns.Add(c, GetType(String))
            Next
            ' Only *.xml files at the top level of the folder are read.
            For Each f In Directory.GetFiles(path, "*.xml")
                Dim xml = File.ReadAllText(f)
                ' Matching by local name ignores namespace prefixes. Malformed XML throws, and
                ' rows added so far stay.
                Dim tfd = XDocument.Parse(xml).Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "TimbreFiscalDigital")
                ' Version is left empty, and a file without a stamp gets an empty UUID.
                ImportCFDXMLTable.Rows.Add(IO.Path.GetFileName(f), xml, "", If(tfd?.Attribute("UUID")?.Value, ""))
            Next
        End Sub

        ''' <summary>Keeps the CFDI of the row (once per UUID) and copies its file into the imported folder; False when already imported.</summary>
        Public Function ImportCFD(fileName As String, version As String, row As DataRow, userId As String, showMessages As Boolean, progress As Object) As Boolean
            CreateImportCFDXMLTable()
            Dim uuid = row("UUID").ToString()
            ' A blank UUID skips the duplicate check, so such files can be stored more than once.
            If uuid <> "" AndAlso CInt(ExecuteScalar("SELECT COUNT(*) FROM " & TableName & " WHERE UUID = @u", {"@u"}, {uuid})) > 0 Then Return False
            ExecuteNonQuery("INSERT INTO " & TableName & " (FileName, UUID, Version, Direction, UserId, ImportDate, CFDXMLString) VALUES (@f, @u, @v, @d, @us, @dt, @x)",
                            {"@f", "@u", "@v", "@d", "@us", "@dt", "@x"}, {fileName, uuid, version, CInt(Direction), userId, Now, row("CFDXMLString").ToString()})
            ' The copy source comes from TempPath, not from the folder passed to
            ' LoadFilesFromDirectory.
            Dim source = IO.Path.Combine(TempPath, fileName)
            ' A missing source file skips the copy, but the row stays inserted and True is still
            ' returned.
            If ImportedDirectory <> "" AndAlso File.Exists(source) Then
                Directory.CreateDirectory(ImportedDirectory)
                ' An existing file of the same name is overwritten.
                File.Copy(source, IO.Path.Combine(ImportedDirectory, fileName), True)
            End If
            Return True
        End Function
    End Class
End Namespace

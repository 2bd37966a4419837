' Stand-in: the data access of the consolidation of companies (CLS_ConsolidaLorvavexBAL), which no copy of the
' program holds; written from its caller. Tables are the header tables of the books named; other companies are
' read on their own connection strings.
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer.SinfSql

Namespace DataLayer
    Public Class CLS_ConsolidaNASADAL
        ''' <summary>Reserves count document numbers of the book and returns the first.</summary>
        Public Function GetFol(ByVal book As String, ByVal count As Integer) As Integer
            Dim t = HeaderTable(book)
            Dim b = Table("", "SELECT b.CVE_BLOQ, b.FOL_ACT FROM dbCONF_BLOQ b INNER JOIN dbMAESTRA m ON m.CVE_BLOQ = b.CVE_BLOQ WHERE m.TAB_ENC = @p0", t)
            Dim first = Math.Max(CInt(If(Table("", "SELECT ISNULL(MAX(NUM_DOC), 0) + 1 FROM [" & t & "]").Rows(0)(0), 1)), If(b.Rows.Count = 0, 1, CInt(b.Rows(0)("FOL_ACT"))))
            If b.Rows.Count > 0 Then Exec("", "UPDATE dbCONF_BLOQ SET FOL_ACT = @p0 WHERE CVE_BLOQ = @p1", first + count, b.Rows(0)("CVE_BLOQ"))
            Return first
        End Function

        ''' <summary>Deletes the journal entries of a month of the book with that id.</summary>
        Public Sub DeletePolicesProcesss(ByVal bookId As Integer, ByVal month As String, ByVal year As String)
            Dim t = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(New CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBookName(bookId), Conn())
            Exec("", "DELETE FROM [" & t & "] WHERE NUM_DOC > 0 AND MesProceso = @p0 AND AnioProceso = @p1", CInt(month), CInt(year))
        End Sub

        ''' <summary>The folio series (dbMatricula) of the period YYMM: CVE_ENC, Serie, NextFol.</summary>
        Public Function GetMatriculaProcess(ByVal idCapturaContable As Integer, ByVal folPeriodo As String) As DataTable
            Return Table("", "SELECT Id AS CVE_ENC, Serie, NextFol FROM dbMatricula WHERE Serie = @p0", folPeriodo)
        End Function

        ''' <summary>Records that the series has used lastFolio folios.</summary>
        Public Sub SetMatriculaProcess(ByVal cveEnc As Integer, ByVal lastFolio As Integer)
            Exec("", "UPDATE dbMatricula SET NextFol = @p0 WHERE Id = @p1", lastFolio + 1, cveEnc)
        End Sub

        ''' <summary>Sets the process variable (Polizas/Polizas name, e.g. MesProceso) to value.</summary>
        Public Sub SetVariablesProcess(ByVal value As String, ByVal name As String)
            If Exec("", "UPDATE dbProjectVariable SET NumeroValue = @p0 WHERE ProgramName = 'Polizas' AND SectionName = 'Polizas' AND Name = @p1", CInt(value), name) = 0 Then
                Exec("", "INSERT INTO dbProjectVariable (NumeroValue, ProgramName, SectionName, Name) VALUES (@p0, 'Polizas', 'Polizas', @p1)", CInt(value), name)
            End If
        End Sub

        ''' <summary>The journal lines of a month in the company's database; column item holds the company.</summary>
        Public Function GetPolices(ByVal book As String, ByVal year As String, ByVal month As String, ByVal company As String, ByVal connectionString As String) As DataTable
            Return Table(connectionString, "SELECT *, @p0 AS item FROM [" & HeaderTable(book, connectionString) & "] WHERE NUM_DOC > 0 AND AnioProceso = @p1 AND MesProceso = @p2 ORDER BY FolioPoliza, NumMovimiento", company, CInt(year), CInt(month))
        End Function

        ''' <summary>The yearly balances (CveAnioEjer) in the company's database.</summary>
        Public Function GetBalanceProcess(ByVal year As String, ByVal connectionString As String) As DataTable
            Return Table(connectionString, "SELECT * FROM [" & HeaderTable("eSaldo", connectionString) & "] WHERE NUM_DOC > 0 AND CveAnioEjer = @p0", CInt(year))
        End Function

        Public Sub DeleteBalance(ByVal year As String)
            Exec("", "DELETE FROM [" & HeaderTable("eSaldo") & "] WHERE NUM_DOC > 0 AND CveAnioEjer = @p0", CInt(year))
        End Sub

        ''' <summary>All the rows of the book in the company's database.</summary>
        Public Function GetDataTable(ByVal book As String, ByVal connectionString As String) As DataTable
            Return Table(connectionString, "SELECT * FROM [" & HeaderTable(book, connectionString) & "] WHERE NUM_DOC > 0")
        End Function

        Public Sub DeleteTable(ByVal book As String)
            Exec("", "DELETE FROM [" & HeaderTable(book) & "] WHERE NUM_DOC > 0")
        End Sub

        ''' <summary>An empty table with the columns of the book's header table.</summary>
        Public Function GetStructureTable(ByVal book As String) As DataTable
            Return Table("", "SELECT TOP 0 * FROM [" & HeaderTable(book) & "]")
        End Function

        ''' <summary>Inserts the rows into the book's header table (the columns that table has).</summary>
        Public Sub BulkIns(ByVal book As String, ByVal dt As DataTable)
            Dim t = HeaderTable(book)
            Dim cols = Table("", "SELECT TOP 0 * FROM [" & t & "]").Columns
            Using bc As New SqlBulkCopy(Conn()) With {.DestinationTableName = "[" & t & "]"}
                For Each c As DataColumn In dt.Columns
                    If cols.Contains(c.ColumnName) Then bc.ColumnMappings.Add(c.ColumnName, cols(c.ColumnName).ColumnName)
                Next
                bc.WriteToServer(dt)
            End Using
        End Sub
    End Class
End Namespace

' Stand-in for the missing LORVAVEX.PROCNASA framework: reads and writes Excel workbooks through ClosedXML.
Imports System.IO
Imports ClosedXML.Excel

Namespace LORVAVEX.PROCNASA.BusinessLayer
    Public Class CLS_Excel
        Protected Sub New()
        End Sub

        ''' <summary>One DataTable per worksheet; the first used row gives the column names. The file is read
        ''' as a stream, so a workbook saved under an .xls name opens too.</summary>
        Public Shared Function GetExcelData(ByVal fileName As String) As DataSet
            Dim ds As New DataSet()
            Using fs = File.OpenRead(fileName), wb As New XLWorkbook(fs)
                For Each ws In wb.Worksheets
                    Dim dt = ds.Tables.Add(ws.Name)
                    Dim range = ws.RangeUsed()
                    If range Is Nothing Then Continue For
                    Dim header = range.FirstRow()
                    For Each cell In header.Cells()
                        Dim name = cell.GetString().Trim()
                        If name = "" OrElse dt.Columns.Contains(name) Then name = "F" & (dt.Columns.Count + 1)
                        dt.Columns.Add(name, GetType(Object))
                    Next
                    For Each row In range.RowsUsed().Skip(1)
                        Dim values(dt.Columns.Count - 1) As Object
                        For i = 0 To dt.Columns.Count - 1
                            Dim c = row.Cell(i + 1)
                            values(i) = If(c.IsEmpty(), DBNull.Value, c.Value)
                        Next
                        dt.Rows.Add(values)
                    Next
                Next
            End Using
            Return ds
        End Function

        Public Shared Function GetExcelDataXLSX(ByVal fileName As String) As DataSet
            Return GetExcelData(fileName)
        End Function

        ''' <summary>Opens the file with the program the desktop associates with it.</summary>
        Public Shared Sub OpenExcelFile(ByVal fileName As String)
            Try
                Process.Start(New ProcessStartInfo(fileName) With {.UseShellExecute = True})
            Catch ex As System.ComponentModel.Win32Exception ' no program here opens it: the file stays written
            End Try
        End Sub

        ''' <summary>Writes the grid's data source to a temporary .xlsx and opens it.</summary>
        Public Shared Sub ExportAndOpenExcelFile(ByVal grid As Object)
            Dim source As Object = grid.DataSource
            Dim table As DataTable = If(TypeOf source Is DataView, CType(source, DataView).ToTable(),
                                     If(TypeOf source Is DataSet, CType(source, DataSet).Tables(0), TryCast(source, DataTable)))
            If table Is Nothing Then Throw New InvalidOperationException("ExportAndOpenExcelFile: la cuadrícula no tiene datos tabulares.")
            Dim fileName = Path.Combine(Path.GetTempPath(), "Export_" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".xlsx")
            Using wb As New XLWorkbook()
                wb.Worksheets.Add(table, If(table.TableName = "", "Datos", table.TableName))
                wb.SaveAs(fileName)
            End Using
            OpenExcelFile(fileName)
        End Sub
    End Class
End Namespace

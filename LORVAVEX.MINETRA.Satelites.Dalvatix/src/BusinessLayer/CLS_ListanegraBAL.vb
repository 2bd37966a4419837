' Rebuilds a blacklist book from five downloaded Excel workbooks, and describes that book's layout
' for the book framework. Save gets the book's header table name from CLS_MAESTRA and the book id
' from CLS_Book. It loads an empty DataTable that carries the table's schema and adds one row per
' taxpayer from each workbook, tagged with a Tipo from 1 to 5. Only after that does it hand the
' table to the DAO to truncate, bulk insert and renumber. GetBookStructure and
' GetFieldCollectionStructure build the book and its template fields, whose names match the
' columns that Save fills. ConnectionString is held by the DAO in m_ListanegraDAL, so it must be
' set before Save is called.
Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Imports ClosedXML.Excel
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' Holds no list data itself. Each call reads and writes through DAO and book helpers built
    ''' from the connection string.
    ''' </summary>
    Public Class CLS_ListanegraBAL

        ''' <summary>
        ''' Save uses this name to find both the header table and the book id, and GetBookStructure
        ''' uses it as the book name and the template description, so all three refer to the same
        ''' book.
        ''' </summary>
        Public Const BookName As String = "Listanegra"
        Private m_ListanegraDAL As CLS_ListanegraDAO
        ''' <summary>
        ''' Defaults to the folder the application started from until TempPath is set.
        ''' </summary>
        Private m_TempPath As String = Application.StartupPath
        ''' <summary>
        ''' GetBookStructure stamps this value into the template's Version.
        ''' </summary>
        Public Const TemplateVersion As String = "4.4.6.0"

        ''' <summary>
        ''' Has no storage of its own and passes straight through to m_ListanegraDAL. New creates
        ''' that DAO, so the property works right after construction. Save reads it for every helper
        ''' and adapter it creates.
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Return m_ListanegraDAL.ConnectionString
            End Get
            Set(ByVal Value As String)
                m_ListanegraDAL.ConnectionString = Value
            End Set
        End Property
        Public Property TempPath As String
            Get
                Return m_TempPath
            End Get
            Set(value As String)
                m_TempPath = value
            End Set
        End Property


        Public Sub New()
            m_ListanegraDAL = New CLS_ListanegraDAO
        End Sub

        ''' <summary>
        ''' Replaces the stored lists. It downloads all five files into one DataTable, truncates,
        ''' bulk-inserts it, then renumbers. It returns 1 on success. Any failure is rethrown as a
        ''' new Exception that keeps only the message, prefixed with the method name.
        ''' </summary>
        Public Function Save() As Integer
            Try
                Dim MD As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
                ' The table name is resolved from the book at run time, so the query follows
                ' whatever header table the book is mapped to.
                Dim _Tabla As String = MD.GetHeaderTableName(BookName)
                ' The query is needed only for its columns, because the loaded rows are cleared
                ' right after Fill. With a table named T, it reads "select * from T where num_doc
                ' >= 0".
                Dim _Query As String = String.Format("select * from {0} where num_doc >= 0", _Tabla)
                ' The book's Id is written into CVE_BLOQ on every new row, which ties each row to
                ' this book.
                Dim CveBloq As String = New CLS_Book With {.ConnectionString = ConnectionString}.GetBook(BookName).Id
                ' Today's date at midnight.
                ' Assigning the resulting DateTime to a String formats it again under the current
                ' culture.
                Dim CurrentDate As String = DateTime.Today

                ' A second DAO built with the same connection string. It alone runs the truncate,
                ' bulk insert and renumber at the end.
                Dim m_Repository As New CLS_ListanegraDAO With {.ConnectionString = ConnectionString}
                ' Reads through the ConnectionString property, the same database as the
                ' repository.
                Dim _ListanegraAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(_Query, ConnectionString)
                Using _SqlCommandBuilder As New SqlClient.SqlCommandBuilder(_ListanegraAdapter)
                    With _SqlCommandBuilder
                        .QuotePrefix = "["
                        .QuoteSuffix = "]"
                    End With
                    _ListanegraAdapter.InsertCommand = _SqlCommandBuilder.GetInsertCommand(True).Clone
                    _ListanegraAdapter.DeleteCommand = _SqlCommandBuilder.GetDeleteCommand(True).Clone
                    _ListanegraAdapter.UpdateCommand = _SqlCommandBuilder.GetUpdateCommand(True).Clone

                    Dim _Tmp As DataTable = New DataTable("Search")
                    ' Fill also creates the DataTable's columns, which NewRow relies on below.
                    ' Assigning to a column name that the header table lacks, such as "Tipo",
                    ' throws and aborts the whole save.
                    _ListanegraAdapter.Fill(_Tmp)
                    ' Drops the rows loaded from the current lists and keeps the columns.
                    _Tmp.Clear()
                    ' Each workbook is paired with a fixed Tipo in its loop below: Incumplidos 1,
                    ' NoLocalizados 2, Presuntos 3, Definitivos 4 and Desvirtuaron 5.
                    Dim Url_LFContribuyentes_Incumplidos As String = SatListUrl("globalIncumplidos.xlsx")
                    Dim Url_LFContribuyentes_NoLocalizados As String = SatListUrl("globalNoLocalizados.xlsx")
                    Dim Url_LFContribuyentes_Presuntos As String = SatListUrl("globalPresuntos.xlsx")
                    Dim Url_LFContribuyentes_Definitivos As String = SatListUrl("globalDefinitivos.xlsx")
                    Dim Url_LFContribuyentes_Desvirtuaron As String = SatListUrl("globalDesvirtuaron.xlsx")
                    ' Shared by all five loops and overwritten for each accepted row, so they
                    ' carry no value from one row to the next.
                    Dim RFC As String = ""
                    Dim Name As String = ""

                    'Lista de contribuyentes incumplidos
                    Using wc As New WebClient(), ms As New MemoryStream(wc.DownloadData(Url_LFContribuyentes_Incumplidos)), workbook As New XLWorkbook(ms)
                        ' The whole file is downloaded into memory. Only the first worksheet is
                        ' read, and its span from the first to the last used cell becomes a table
                        ' so its rows can be iterated.
                        Dim workSheet As IXLWorksheet = workbook.Worksheet(1)
                        Dim excelRange As IXLRange = workSheet.Range(workSheet.FirstCellUsed().Address, workSheet.LastCellUsed().Address)
                        Dim excelTable As IXLTable = excelRange.CreateTable()
                        For Each row As IXLRangeRow In excelTable.Rows()
                            ' A row is skipped when its first cell is empty or holds the literal
                            ' text RFC, so blank rows and repeated header text are never stored.
                            ' The second cell is taken as the name.
                            If row.Cell(1).Value <> "" AndAlso row.Cell(1).Value <> "RFC" Then
                                RFC = row.Cell(1).Value
                                Name = row.Cell(2).Value
                                Dim newRow As DataRow = _Tmp.NewRow()
                                newRow("CVE_BLOQ") = CveBloq
                                ' Zero is a placeholder. UpdateBulk renumbers NUM_DOC after the
                                ' insert.
                                newRow("NUM_DOC") = 0
                                ' Every row from this run gets the same date value, taken once
                                ' before the downloads.
                                newRow("FHA_ALTA") = CurrentDate
                                newRow("USUARIO") = "LORVAVEX"
                                newRow("RFC") = RFC
                                newRow("Nombre") = Name
                                ' Marks rows from the incumplidos workbook, as listed where the
                                ' URLs are built.
                                newRow("Tipo") = "1"
                                _Tmp.Rows.Add(newRow)
                            End If
                        Next
                    End Using

                    'Lista de contribuyentes no localizados
                    Using wc As New WebClient(), ms As New MemoryStream(wc.DownloadData(Url_LFContribuyentes_NoLocalizados)), workbook As New XLWorkbook(ms)
                        ' Same download and range handling as the first workbook. Only the Tipo
                        ' written below differs.
                        Dim workSheet As IXLWorksheet = workbook.Worksheet(1)
                        Dim excelRange As IXLRange = workSheet.Range(workSheet.FirstCellUsed().Address, workSheet.LastCellUsed().Address)
                        Dim excelTable As IXLTable = excelRange.CreateTable()
                        For Each row As IXLRangeRow In excelTable.Rows()

                            If row.Cell(1).Value <> "" AndAlso row.Cell(1).Value <> "RFC" Then
                                RFC = row.Cell(1).Value
                                Name = row.Cell(2).Value

                                Dim newRow As DataRow = _Tmp.NewRow()
                                newRow("CVE_BLOQ") = CveBloq
                                newRow("NUM_DOC") = 0
                                newRow("FHA_ALTA") = CurrentDate
                                newRow("USUARIO") = "LORVAVEX"
                                newRow("RFC") = RFC
                                newRow("Nombre") = Name
                                ' Tipo 2 marks the no localizados workbook.
                                newRow("Tipo") = "2"
                                _Tmp.Rows.Add(newRow)
                            End If
                        Next
                    End Using

                    'Lista de contribuyentes presuntos
                    Using wc As New WebClient(), ms As New MemoryStream(wc.DownloadData(Url_LFContribuyentes_Presuntos)), workbook As New XLWorkbook(ms)
                        Dim workSheet As IXLWorksheet = workbook.Worksheet(1)
                        Dim excelRange As IXLRange = workSheet.Range(workSheet.FirstCellUsed().Address, workSheet.LastCellUsed().Address)
                        Dim excelTable As IXLTable = excelRange.CreateTable()
                        For Each row As IXLRangeRow In excelTable.Rows()
                            If row.Cell(1).Value <> "" AndAlso row.Cell(1).Value <> "RFC" Then
                                RFC = row.Cell(1).Value
                                Name = row.Cell(2).Value
                                Dim newRow As DataRow = _Tmp.NewRow()
                                newRow("CVE_BLOQ") = CveBloq
                                newRow("NUM_DOC") = 0
                                newRow("FHA_ALTA") = CurrentDate
                                newRow("USUARIO") = "LORVAVEX"
                                newRow("RFC") = RFC
                                newRow("Nombre") = Name
                                ' Tipo 3 marks the presuntos workbook.
                                newRow("Tipo") = "3"
                                _Tmp.Rows.Add(newRow)
                            End If
                        Next
                    End Using

                    'Lista de contribuyentes definitivos
                    Using wc As New WebClient(), ms As New MemoryStream(wc.DownloadData(Url_LFContribuyentes_Definitivos)), workbook As New XLWorkbook(ms)
                        Dim workSheet As IXLWorksheet = workbook.Worksheet(1)
                        Dim excelRange As IXLRange = workSheet.Range(workSheet.FirstCellUsed().Address, workSheet.LastCellUsed().Address)
                        Dim excelTable As IXLTable = excelRange.CreateTable()
                        For Each row As IXLRangeRow In excelTable.Rows()
                            If row.Cell(1).Value <> "" AndAlso row.Cell(1).Value <> "RFC" Then
                                RFC = row.Cell(1).Value
                                Name = row.Cell(2).Value
                                Dim newRow As DataRow = _Tmp.NewRow()
                                newRow("CVE_BLOQ") = CveBloq
                                newRow("NUM_DOC") = 0
                                newRow("FHA_ALTA") = CurrentDate
                                newRow("USUARIO") = "LORVAVEX"
                                newRow("RFC") = RFC
                                newRow("Nombre") = Name
                                ' Tipo 4 marks the definitivos workbook.
                                newRow("Tipo") = "4"
                                _Tmp.Rows.Add(newRow)
                            End If
                        Next
                    End Using

                    'Lista de contribuyentes desvirtuaron
                    Using wc As New WebClient(), ms As New MemoryStream(wc.DownloadData(Url_LFContribuyentes_Desvirtuaron)), workbook As New XLWorkbook(ms)
                        Dim workSheet As IXLWorksheet = workbook.Worksheet(1)
                        Dim excelRange As IXLRange = workSheet.Range(workSheet.FirstCellUsed().Address, workSheet.LastCellUsed().Address)
                        Dim excelTable As IXLTable = excelRange.CreateTable()
                        For Each row As IXLRangeRow In excelTable.Rows()
                            If row.Cell(1).Value <> "" AndAlso row.Cell(1).Value <> "RFC" Then
                                RFC = row.Cell(1).Value
                                Name = row.Cell(2).Value
                                Dim newRow As DataRow = _Tmp.NewRow()
                                newRow("CVE_BLOQ") = CveBloq
                                newRow("NUM_DOC") = 0
                                newRow("FHA_ALTA") = CurrentDate
                                newRow("USUARIO") = "LORVAVEX"
                                newRow("RFC") = RFC
                                newRow("Nombre") = Name
                                ' Tipo 5 marks the desvirtuaron workbook.
                                newRow("Tipo") = "5"
                                _Tmp.Rows.Add(newRow)

                            End If
                        Next
                    End Using

                    ' The truncate runs only after all five downloads and parses have finished. An
                    ' exception in any of them jumps to the Catch before this line, so the stored
                    ' lists stay as they were.
                    m_Repository.TruncateLista()
                    ' The whole table goes to BulkIns in one call, with rows in workbook order:
                    ' all Tipo 1 rows, then Tipo 2, and so on.
                    m_Repository.BulkIns(_Tmp)
                    'Actualiza el Numero de Documento de la Lista Negra
                    m_Repository.UpdateBulk()
                End Using
                ' 1 is the only value returned, since every failure leaves as an exception.
                Return 1
            Catch ex As Exception
                Dim tmp_Mensaje As String = String.Format("CLS_ListanegraBAL.Save: {0}", ex.Message)
                Console.WriteLine(tmp_Mensaje)
                Throw New Exception(tmp_Mensaje)
            End Try
        End Function

        ''' <summary>
        ''' Builds a new DAO instead of using m_ListanegraDAL, so the ConnectionString set on this
        ''' class is not passed to it.
        ''' </summary>
        Public Function GetListanegra(ByVal TipoLista As Integer) As List(Of CLS_ListanegraInfo)
            Return New CLS_ListanegraDAO().GetListanegra(TipoLista)
        End Function
        ''' <summary>
        ''' Also uses a fresh DAO, and returns its integer result unchanged.
        ''' </summary>
        Public Function RFCExists(ByVal RFC As String) As Integer
            Return New CLS_ListanegraDAO().ExistsRFC(RFC)
        End Function


#Region "BookStructure"

        ''' <summary>
        ''' Shared, so no instance or connection is needed. Builds three fields named RFC, Nombre
        ''' and Tipo, the same columns Save fills. Coord_Y values of 20, 40 and 60 stack them
        ''' vertically, and TabIndex values of 5, 10 and 15 give that same tab order.
        ''' </summary>
        Public Shared Function GetFieldCollectionStructure() As CLS_Template_Field_Collection
            Try
                Dim fc As New CLS_Template_Field_Collection, field As CLS_Template_Fields

                field = New CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 20
                    .Description = "RFC"
                    .Documentation = "RFC"
                    .FieldName = "RFC"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 20
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 5
                    .Width = 150
                    ' RFC and Nombre get BaseField values of 1 and 2. The Tipo field below sets
                    ' none.
                    .BaseField = 1
                End With
                fc.Add(field)

                field = New CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 40
                    .Description = "Nombre"
                    .Documentation = "Nombre Comercial"
                    .FieldName = "Nombre"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    ' Allows names up to 1000 characters, against 20 for RFC and Tipo.
                    .Length = 1000
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 10
                    .Width = 500
                    .BaseField = 2
                End With
                fc.Add(field)

                field = New CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 60
                    .Description = "Tipo"
                    .Documentation = "Tipo de lista"
                    .FieldName = "Tipo"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 20
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 15
                    .Width = 112
                End With
                fc.Add(field)

                Return fc
            Catch ex As Exception
                ' The prefix in the message reads GetFieldCollection, so log searches must use
                ' that text rather than the full method name.
                Dim tmp_Mensaje As String = String.Format("CLS_ListanegraBAL.GetFieldCollection: {0}", ex.Message)
                Console.WriteLine(tmp_Mensaje)
                Throw New Exception(tmp_Mensaje)
            End Try
        End Function

        ''' <summary>
        ''' Both folio counters start at 1, and LastUser comes from the global logged-in user. The
        ''' template carries the three fields and TemplateVersion, and AssemblyName goes unchanged
        ''' into the returned CLS_BookStructure.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Try
                Dim _description As String = "Book para almacenar listas negras."
                Dim _idbook As CLS_BookInfo = New CLS_BookInfo
                With _idbook
                    .ActualFolio = 1
                    .InitialFolio = 1
                    .LastUser = PROCNASA.GLOBAL.gUsuario.Login
                    .Name = BookName
                    .Description = "ListaNegra"
                    .Status = CLS_BookInfo.eStatus.Activo

                End With
                Dim _template As New CLS_Template
                With _template
                    .Description = BookName
                    .Fields = GetFieldCollectionStructure()
                    .Version = TemplateVersion
                End With
                Return New CLS_BookStructure(AssemblyName, _idbook, _description, _template)
            Catch ex As Exception
                Dim tmp_Mensaje As String = String.Format("CLS_ListanegraBAL.GetBookStructure: {0}", ex.Message)
                Console.WriteLine(tmp_Mensaje)
                Throw New Exception(tmp_Mensaje)
            End Try
        End Function

#End Region
    End Class

End Namespace

' Written from the callers: the interface (SQL tables, text files) that customer systems fill with pre-invoices.
Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects

Namespace BusinessLayer.Interfase
    Public Interface IDalvatixGenericSQLInterfase
        ''' <summary>
        ''' Takes the interface's pre-invoice and the operation to be filled from it.
        ''' </summary>
        Sub SetValuesToOperation(sqlOperacionInfo As CLS_InterfaseGenericOperationInfo, operationInfo As CLS_OperacionInfo)
    End Interface

    Public Interface IDalvatixFilesInterfase
        Sub ProcessFacturas()
        Function GetInfoFromFile(fileInfo As CLS_FileInfo) As Integer
        Sub GetInfoHeaderFromFile(fileInfo As CLS_FileInfo)
        Sub GetInfoDetailsFromFile(fileInfo As CLS_FileInfo)
        Sub GetInfoCCEFromFile(fileInfo As CLS_FileInfo)
        Sub RelocateErrorFilesTo(fileInfo As CLS_FileInfo)
        Sub RelocateSourceFilesTo(fileInfo As CLS_FileInfo)
    End Interface
End Namespace

Namespace EntityObjects
    ''' <summary>A pre-invoice read from the interface; its fixed columns are the constants of FieldName.</summary>
    Public Class CLS_InterfaseGenericOperationInfo
        Inherits CLS_OperacionInfo
        Public Property Sucursal As New CLS_SurcursalInfo
        Public Property Estatus As String = ""
        Public Property esEditable As Boolean
        Public Property DalvatixFileNameTXT As String = ""
        Public Property dtFacturaEncabezado As DataTable
        Public Property dtFacturaDetalle As DataTable
        Public Sub New()
            ' Sets TipoComprobante after the base constructor has run, so a new instance never
            ' starts with it as Nothing.
            TipoComprobante = New CLS_TipoComprobanteInfo
        End Sub

        Public Class FieldName
            Public Class Header
                ''' <summary>
                ''' CLS_Reflection reads these values as column names. Adding a constant adds a
                ''' column to newly created tables and a value to Insert. Insert reads that value
                ''' from the property of the same name, except for RFC, ReceptorRfc,
                ''' ReceptorRazonSocial, ReceptorEmail and FechaFactura, which it sets itself. Id is
                ''' skipped everywhere.
                ''' </summary>
                Public Const Id = "Id", RFC = "RFC", FolioSerie = "FolioSerie", FolioNumber = "FolioNumber", FechaFactura = "FechaFactura", FormaPago = "FormaPago",
                    MetodoPago = "MetodoPago", CondicionesPago = "CondicionesPago", Moneda = "Moneda", Paridad = "Paridad", ReceptorRfc = "ReceptorRfc",
                    ReceptorRazonSocial = "ReceptorRazonSocial", ReceptorEmail = "ReceptorEmail", Subtotal = "Subtotal", DescuentoImporte = "DescuentoImporte",
                    TasaIva = "TasaIva", TotalIva = "TotalIva", IvaRetenido = "IvaRetenido", IsrRetenido = "IsrRetenido", TotalImporte = "TotalImporte",
                    Observaciones1 = "Observaciones1", Estatus = "Estatus", DalvatixFileNameTXT = "DalvatixFileNameTXT"
            End Class
            Public Class Detail
                ''' <summary>
                ''' Every value except Id and FacturaId must also name a readable property of each
                ''' detail item, because Insert reads them by name.
                ''' </summary>
                Public Const Id = "Id", FacturaId = "FacturaId", Cantidad = "Cantidad", Unidades = "Unidades", Codigo = "Codigo", Descripcion = "Descripcion",
                    ValorUnitario = "ValorUnitario", DescuentoImporte = "DescuentoImporte", IvaPorciento = "IvaPorciento", IvaImporte = "IvaImporte", Importe = "Importe"
            End Class
            ''' <summary>Columns that CFDI 3.3 added to the header and detail tables.</summary>
            Public Shared ReadOnly Header33 As String() = {"UsoCFDI", "TipoRelacion", "CFDIsRelacionados", "MontoCFDIsRelacionados", "ResidenciaFiscal", "NumRegIdTrib"}
            ''' <summary>
            ''' These are arrays, not constants, so the IsLiteral filter never returns them.
            ''' CreateDatabaseTables and VerifyDatabaseTables33 add them as columns, and Insert does
            ''' not write them.
            ''' </summary>
            Public Shared ReadOnly Detail33 As String() = {"ClaveProdServ", "ClaveUnidad"}
        End Class
    End Class
End Namespace

Public Class CLS_Reflection
    ''' <summary>The values of a type's string constants (lower-cased when asked).</summary>
    Public Shared Function GetConstantValueStringCollection(t As Type, toLower As Boolean, flatten As Boolean) As StringCollection
        Dim r As New StringCollection
        ' FlattenHierarchy adds only inherited static members. A nested class is not a field, so
        ' Header's values never include Detail's. When flatten is False, the 0 adds no flag.
        Dim flags = Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or If(flatten, Reflection.BindingFlags.FlattenHierarchy, 0)
        ' IsLiteral keeps Const fields only. Shared ReadOnly fields such as Header33 are left out.
        For Each f In t.GetFields(flags).Where(Function(x) x.IsLiteral)
            ' GetRawConstantValue returns Object, so Convert.ToString turns any constant into
            ' text. For example, Detail yields its 11 names, including Id.
            Dim v = Convert.ToString(f.GetRawConstantValue())
            r.Add(If(toLower, v.ToLower(), v))
        Next
        Return r
    End Function
End Class

Namespace DataLayer.Interfaces
    ' Customer systems' DAOs that CLS_InterfaseGenericSQLBAL only declares as fields (it never calls them).
    Public Class CLS_SAPB1DAO : End Class
    Public Class CLS_TacticaDAO : End Class
    Public Class CLS_InterfaseBrararaDAO : End Class
    Public Class CLS_XMLBrisavanMeridaDAO : End Class
    Public Class CLS_XMLQRDAO : End Class
    Public Class CLS_FilesAgenciasSelneliaDAO : End Class
    Public Class CLS_FilesGenericDAO : End Class
    Public Class CLS_DBFContpaqAdminPaq : End Class
    Public Class CLS_JaltaNorDAO : End Class
    Public Class CLS_AjaltaNor2012DAO : End Class
    Public Class CLS_XMLHotelPlayaDelCarmenDAO : End Class
    Public Class CLS_InterfazOasisHotelDAO : End Class
    Public Class CLS_XMLPelriViaDAO : End Class
    Public Class CLS_XmlCfdV22 : End Class
    Public Class CLS_XmlCfdV32 : End Class
    Public Class CLS_InterfazStoreProcedureDAO : End Class
    Public Class CLS_ZenroZoDAO : End Class
    Public Class CLS_GrupoVelberoDAO : End Class
    Public Class CLS_InterfaseFenmerenDAO : End Class
    Public Class CLS_VelrazoDAO : End Class
    Public Class CLS_VeldavikDAO : End Class
    Public Class CLS_OasisCoolerDAO : End Class
    Public Class CLS_SoldeniaInterfaseSalesDAO : End Class
    Public Class CLS_XMLOrthopedicsDAO : End Class

    ''' <summary>The interface database: tables FacturaEncabezado and FacturaDetalle (columns = FieldName constants).</summary>
    Partial Public Class CLS_GenericSQLInterfaseDAO
        Inherits CLS_BaseDataObject
        Private Const HeaderTable = "FacturaEncabezado", DetailTable = "FacturaDetalle"
        Public Sub New()
        End Sub
        Public Sub New(connString As String)
            ConnectionString = connString
        End Sub

        Private Shared Function Columns(t As Type) As List(Of String)
            ' Id is dropped because each table creates it as its IDENTITY key. This leaves 22
            ' header columns and 10 detail columns.
            Return CLS_Reflection.GetConstantValueStringCollection(t, False, False).Cast(Of String).Where(Function(c) c <> "Id").ToList()
        End Function

        Private Shared Sub Run(cs As String, sql As String)
            LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(sql, cs)
        End Sub

        ''' <summary>Creates the header and detail tables (with the CFDI 3.3 columns) in the interface database.</summary>
        Public Shared Function CreateDatabaseTables(connString As String) As Boolean
            Dim h = Columns(GetType(CLS_InterfaseGenericOperationInfo.FieldName.Header)).Concat(CLS_InterfaseGenericOperationInfo.FieldName.Header33)
            Dim d = Columns(GetType(CLS_InterfaseGenericOperationInfo.FieldName.Detail)).Concat(CLS_InterfaseGenericOperationInfo.FieldName.Detail33)
            ' A table is created only when missing. Later changes to the Header or Detail
            ' constants are not added to an existing table; only the 3.3 columns are, by
            ' VerifyDatabaseTables33.
            If Not LORVAVEX.PROCNASA.DataAccess.SqlHelper.TableExists(HeaderTable, connString) Then
                ' Every column is VARCHAR(250) NULL, so amounts and dates are stored as text and
                ' readers must parse them. With the 3.3 columns the header has 29 columns and the
                ' detail has 13.
                Run(connString, String.Format("CREATE TABLE {0} (Id INT IDENTITY(1,1) PRIMARY KEY, {1})", HeaderTable, String.Join(", ", h.Select(Function(c) c & " VARCHAR(250) NULL"))))
            End If
            If Not LORVAVEX.PROCNASA.DataAccess.SqlHelper.TableExists(DetailTable, connString) Then
                Run(connString, String.Format("CREATE TABLE {0} (Id INT IDENTITY(1,1) PRIMARY KEY, {1})", DetailTable, String.Join(", ", d.Select(Function(c) c & " VARCHAR(250) NULL"))))
            End If
            Return VerifyDatabaseTables33(connString)
        End Function

        ''' <summary>Adds the CFDI 3.3 columns that the interface tables lack.</summary>
        Public Shared Function VerifyDatabaseTables33(connString As String) As Boolean
            For Each t In {New With {.Table = HeaderTable, .Cols = CLS_InterfaseGenericOperationInfo.FieldName.Header33},
                           New With {.Table = DetailTable, .Cols = CLS_InterfaseGenericOperationInfo.FieldName.Detail33}}
                ' TOP 0 returns no rows but the full schema, which gives the table's current
                ' column names.
                Dim existing = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT TOP 0 * FROM " & t.Table, connString).Columns
                ' Only columns not already present are added, so running this again changes
                ' nothing.
                For Each c In t.Cols.Where(Function(x) Not existing.Contains(x))
                    Run(connString, String.Format("ALTER TABLE {0} ADD {1} VARCHAR(250) NULL", t.Table, c))
                Next
            Next
            ' Returns True whenever both tables have been walked.
            Return True
        End Function

        ''' <summary>Account (CuentaContable book) whose description contains the text; "" when none.</summary>
        Public Function GetCuentaByDescripcion(text As String) As String
            Dim t = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book().GetBook("CuentaContable")
            ' The text is wrapped in % so it matches anywhere in DESCRIPCION, and any % or _
            ' inside it still acts as a wildcard. With several matches, TOP 1 without ORDER BY
            ' does not fix which account comes back.
            Dim r = ExecuteScalar("SELECT TOP 1 CVE_CTA FROM [" & t.HeaderTableName & "] WHERE DESCRIPCION LIKE @d", {"@d"}, {"%" & text & "%"})
            Return If(r Is Nothing OrElse IsDBNull(r), "", r.ToString())
        End Function

        ''' <summary>Writes an operation read from files into the interface tables.</summary>
        Public Function Insert(info As CLS_InterfaseGenericOperationInfo) As Integer
            ' These five columns do not come from same-named properties of info. RFC is the
            ' company RFC from gSystemConfig, so the configuration must be loaded first. The
            ' receptor fields come from info.Receptor. FechaFactura is written as
            ' yyyy-MM-ddTHH:mm:ss text, which sorts chronologically.
            Dim hv As New Dictionary(Of String, Object) From {{"RFC", gSystemConfig.RfcCompany}, {"ReceptorRfc", info.Receptor.Rfc},
                {"ReceptorRazonSocial", info.Receptor.RazonSocial}, {"ReceptorEmail", info.Receptor.Email}, {"FechaFactura", info.FechaFactura.ToString("yyyy-MM-ddTHH:mm:ss")}}
            For Each c In Columns(GetType(CLS_InterfaseGenericOperationInfo.FieldName.Header)).Where(Function(x) Not hv.ContainsKey(x))
                ' The remaining 17 header values are read late-bound by property name. A constant
                ' with no matching property fails at run time.
                hv(c) = CallByName(info, c, CallType.Get)
            Next
            ' One command inserts the header and returns SCOPE_IDENTITY, the Id generated in this
            ' scope, as a decimal converted to Int32. Parameter names and values both come from
            ' the one dictionary, so they line up.
            Dim id = Convert.ToInt32(ExecuteScalar(String.Format("INSERT INTO {0} ({1}) VALUES ({2}); SELECT SCOPE_IDENTITY()", HeaderTable, String.Join(",", hv.Keys),
                                                                 String.Join(",", hv.Keys.Select(Function(k) "@" & k))), hv.Keys.Select(Function(k) "@" & k).ToArray(), hv.Values.ToArray()))
            ' Each detail line is a separate command. Lines written before a failing one stay in
            ' the table with their header.
            For Each det In info.Detalle
                Dim dc = Columns(GetType(CLS_InterfaseGenericOperationInfo.FieldName.Detail))
                ' FacturaId takes the new header Id, linking each line to its header. The other
                ' nine detail values are read from the line's properties by name.
                Dim vals = dc.Select(Function(c) If(c = "FacturaId", CObj(id), CallByName(det, c, CallType.Get))).ToArray()
                ExecuteNonQuery(String.Format("INSERT INTO {0} ({1}) VALUES ({2})", DetailTable, String.Join(",", dc), String.Join(",", dc.Select(Function(c) "@" & c))),
                                dc.Select(Function(c) "@" & c).ToArray(), vals)
            Next
            ' The 3.3 columns are not part of either insert, so they stay NULL in the rows written
            ' here.
            Return id
        End Function

        Protected Shared Function GetStringValue(fields As String(), i As Integer) As String
            ' A missing array or an index past the end gives "", and any value found is trimmed.
            ' For example, fields {" A ", "B"} with i = 2 gives "".
            Return If(fields IsNot Nothing AndAlso i < fields.Length, fields(i).Trim(), "")
        End Function
        Protected Shared Function GetDecimalValue(fields As String(), i As Integer) As Decimal
            Dim v As Decimal
            ' The TryParse result is ignored, so empty or unparsable text gives 0. With
            ' NumberStyles.Any and the invariant culture, "1,234.50" gives 1234.50 and "12,5"
            ' gives 125, because the comma is the thousands separator.
            Decimal.TryParse(GetStringValue(fields, i), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, v)
            Return v
        End Function
        Protected Sub SetNewMensaje(msg As String)
            ' Messages go only to the console output.
            Console.WriteLine(msg)
        End Sub
    End Class
End Namespace

''' <summary>Reads the interface's SQL tables of pre-invoices and payments.</summary>
Public Class CLS_InterfaseDAO
    Inherits CLS_BaseDataObject
    Public Function GetRecordsFromInterfazTable(ini As Date, fin As Date) As DataTable
        Return Records("FacturaEncabezado", ini, fin)
    End Function
    Public Function GetRecordsFromInterfazPagoTable(ini As Date, fin As Date) As DataTable
        Return Records("PagoEncabezado", ini, fin)
    End Function
    Private Function Records(table As String, ini As Date, fin As Date) As DataTable
        ' Both bounds are passed as text: the start at the beginning of ini's day, the end at
        ' 23:59:59 of fin's day, so the whole final day is included. Against a FechaFactura column
        ' holding text in Insert's format, BETWEEN compares strings, and ISO text sorts in date
        ' order.
        Return ExecuteDatatable("SELECT * FROM " & table & " WHERE FechaFactura BETWEEN @i AND @f", {"@i", "@f"}, {ini.ToString("yyyy-MM-dd"), fin.ToString("yyyy-MM-ddT23:59:59")})
    End Function
End Class

Namespace BusinessLayer.Interfase
    Partial Public Class CLS_InterfaseGenericSQLBAL
        ''' <summary>Loads the interface database saved for this program (xFEC640110) into GenericSQLConnectionString.</summary>
        Protected Sub VerifyInterfaseConnection()
            ' The connection is loaded once per instance. After that the saved string is reused,
            ' and GenericSQLConn is left as it is.
            If Not String.IsNullOrEmpty(GenericSQLConnectionString) Then Return
            ' The saved entry is found by ProgramName and SectionName. Without one, the method
            ' throws instead of leaving the connection string empty.
            GenericSQLConn = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_DatabaseConnection().GetEntityObject(ProgramName, SectionName)
            If GenericSQLConn Is Nothing Then Throw New Exception("No se ha configurado la base de datos de la interfaz.")
            ' The connection string is built from the saved entry's server, user, password and
            ' database.
            GenericSQLConnectionString = LORVAVEX.PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(GenericSQLConn.Server, GenericSQLConn.UserName, GenericSQLConn.Password, GenericSQLConn.Database)
        End Sub
    End Class
End Namespace

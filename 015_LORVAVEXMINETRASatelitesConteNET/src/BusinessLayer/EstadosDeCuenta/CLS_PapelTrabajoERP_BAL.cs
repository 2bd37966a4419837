/*
 * Defines a document book, here called the working-paper book, and its entry template. It also
 * runs two stored-procedure reports: the working-paper report and a bank-movement reconciliation.
 * It loads spreadsheets into DataSets and saves the report definitions those queries depend on.
 * Every data method goes through the single DAL instance created in the constructor. The two
 * report methods and GetData_ReconciliationMovements report progress through CallBack, so CallBack
 * must be assigned before they are called. The data methods find their report records by name and
 * read the stored procedure to run from them, so the matching GetOrCreate method must have saved
 * that record first.
 */
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties;
using LORVAVEX.EVRERA.BackgroundTask;
using System;
using System.Collections;
using System.Data;
using System.Linq;
using static LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta
{
    /// <summary>
    /// Business layer for the PapelTrabajoERP book: template definition, report execution,
    /// spreadsheet import and report registration.
    /// </summary>
    public class CLS_PapelTrabajoERP_BAL
    {
        #region 'Propiedades'
        /// <summary>
        /// Version stamped on the template built by GetBookStructure.
        /// </summary>
        public const string TemplateVersion = "1.0.0.0";
        /// <summary>
        /// Used both as the book name and as the template description.
        /// </summary>
        public const string BookName = "PapelTrabajoERP";
        public string ConnectionString { get; set; }
        /// <summary>
        /// Receives the SHOWSPLASH, UPDATEDATA, FINISHED and ERROR events. It is used without a
        /// null check, including inside the catch blocks.
        /// </summary>
        public CLS_BackgroundCallBack CallBack { get; set; }
        /// <summary>
        /// Shared by every query in the class. Its HeaderTableName is also substituted into the
        /// report SQL built below.
        /// </summary>
        private CLS_PapelTrabajoERP_DAL PapelTrabajoERPDAL;
        #endregion

        #region "Constructor"
        public CLS_PapelTrabajoERP_BAL()
        {
            this.PapelTrabajoERPDAL = new CLS_PapelTrabajoERP_DAL();
        }
        #endregion

        #region 'Metodos'

        #region 'Plantilla'
        /// <summary>
        /// Combines the active module book info with a template at TemplateVersion. Any exception
        /// is rethrown as a plain Exception that keeps only the message, prefixed with the method
        /// name.
        /// </summary>
        public CLS_BookStructure GetBookStructure(string AssemblyName)
        {
            try
            {
                CLS_BookInfo oBookInfo = new CLS_BookInfo();
                oBookInfo.Name = BookName;
                oBookInfo.Description = "Almacena la Información de Papel de trabajo ERP";
                oBookInfo.IsForModule = true;
                oBookInfo.Status = eStatus.Active;

                CLS_Template ovTemplate = new CLS_Template();
                ovTemplate.Version = TemplateVersion;
                ovTemplate.Description = BookName;
                // A new field collection is built on every call, so callers never share field
                // instances.
                ovTemplate.Fields = GetTemplateFields();

                return new CLS_BookStructure(AssemblyName, oBookInfo, "Book para Pepeles de Trabajo", ovTemplate);
            }
            catch (Exception ex) { throw new Exception($"GetBookStructure: {ex.Message}"); }
        }

        /// <summary>
        /// Builds 19 header-section fields, all placed at X 5 with width 112. Each field sits 25
        /// units below the previous one and its TabIndex grows by 4, so Y equals 5 plus 25 times
        /// the TabIndex divided by 4. For example, TabIndex 8 gives Y 55. The FECHA and NUMERO
        /// fields set no Length. Three CLAVE fields (Version, ClaveMovimiento, ClaveFactura) plus
        /// UUDFactura, Clave and RFC are keys.
        /// </summary>
        public CLS_Template_Field_Collection GetTemplateFields()
        {
            CLS_Template_Field_Collection ColFields = new CLS_Template_Field_Collection();
            CLS_Template_Fields oFields;

            oFields = new CLS_Template_Fields();
            // char.Parse on a one-character string yields that character, so SectionType is 'E'.
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "CLAVE";
            oFields.FieldName = "Version"; oFields.Description = "Version";
            oFields.Coord_X = 5; oFields.Coord_Y = 5; oFields.Length = 5;
            oFields.BaseField = 1; oFields.Width = 112; oFields.TabIndex = 0;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "TEXTO";
            oFields.FieldName = "Tipo"; oFields.Description = "Tipo";
            oFields.Coord_X = 5; oFields.Coord_Y = 30; oFields.Length = 5;
            oFields.BaseField = 1; oFields.Width = 112; oFields.TabIndex = 4;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "CLAVE";
            oFields.FieldName = "ClaveMovimiento"; oFields.Description = "Clave Movimiento";
            oFields.Coord_X = 5; oFields.Coord_Y = 55; oFields.Length = 50;
            oFields.BaseField = 1; oFields.Width = 112; oFields.TabIndex = 8;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "CLAVE";
            oFields.FieldName = "ClaveFactura"; oFields.Description = "Clave Factura";
            oFields.Coord_X = 5; oFields.Coord_Y = 80; oFields.BaseField = 1;
            oFields.Length = 50; oFields.Width = 112; oFields.TabIndex = 12;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "CLAVE";
            // The stored FieldName is UUDFactura even though the description reads UUIDFactura, so
            // queries must use the FieldName spelling.
            oFields.FieldName = "UUDFactura"; oFields.Description = "UUIDFactura";
            oFields.Coord_X = 5; oFields.Coord_Y = 105; oFields.BaseField = 1;
            oFields.Length = 50; oFields.Width = 112; oFields.TabIndex = 16;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "FECHA";
            oFields.FieldName = "FechaFacturacion"; oFields.Description = "Fecha Facturación";
            oFields.Coord_X = 5; oFields.Coord_Y = 130; oFields.BaseField = 1;
            oFields.Width = 112; oFields.TabIndex = 20;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "FECHA";
            oFields.FieldName = "FechaPago"; oFields.Description = "Fecha de Pago";
            oFields.Coord_X = 5; oFields.Coord_Y = 155; oFields.BaseField = 1;
            oFields.Width = 112; oFields.TabIndex = 24;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "CLAVE";
            oFields.FieldName = "Clave"; oFields.Description = "Clave Cliente/proveedor";
            oFields.Coord_X = 5; oFields.Coord_Y = 180; oFields.Length = 50;
            oFields.BaseField = 1; oFields.Width = 112; oFields.TabIndex = 28;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "CLAVE";
            oFields.FieldName = "RFC"; oFields.Description = "RFC";
            oFields.Coord_X = 5; oFields.Coord_Y = 205; oFields.Length = 20;
            oFields.BaseField = 1; oFields.Width = 112; oFields.TabIndex = 32;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "TEXTO";
            oFields.FieldName = "RazonSocial"; oFields.Description = "Razón Social";
            oFields.Coord_X = 5; oFields.Coord_Y = 230; oFields.Length = 500;
            oFields.BaseField = 1; oFields.Width = 112; oFields.TabIndex = 36;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "TEXTO";
            oFields.FieldName = "Concepto"; oFields.Description = "Concepto";
            oFields.Coord_X = 5; oFields.Coord_Y = 255; oFields.Length = 500;
            oFields.BaseField = 1; oFields.Width = 112; oFields.TabIndex = 40;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            // Numeric amount fields carry no Length, unlike the text and key fields.
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "NUMERO";
            oFields.FieldName = "Importe"; oFields.Description = "Importe";
            oFields.Coord_X = 5; oFields.Coord_Y = 280;
            oFields.BaseField = 1; oFields.Width = 112; oFields.TabIndex = 44;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "NUMERO";
            oFields.FieldName = "MontoPagoBanco"; oFields.Description = "Monto Pago Banco";
            oFields.Coord_X = 5; oFields.Coord_Y = 305; oFields.BaseField = 1;
            oFields.Width = 112; oFields.TabIndex = 48;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "FECHA";
            oFields.FieldName = "FechaPagoBanco"; oFields.Description = "Fecha Pago Banco";
            oFields.Coord_X = 5; oFields.Coord_Y = 330; oFields.BaseField = 1;
            oFields.Width = 112; oFields.TabIndex = 52;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "TEXTO";
            oFields.FieldName = "Referencia"; oFields.Description = "Referencia";
            oFields.Coord_X = 5; oFields.Coord_Y = 355; oFields.Length = 50;
            oFields.BaseField = 1; oFields.Width = 112; oFields.TabIndex = 56;
            ColFields.Add(oFields);

            // The Y and TabIndex sequence jumps here from 355/56 to 405/64, leaving the 380/60
            // slot between Referencia and Marca empty.
            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "TEXTO";
            oFields.FieldName = "Marca"; oFields.Description = "Marca";
            oFields.Coord_X = 5; oFields.Coord_Y = 405; oFields.Length = 50;
            oFields.BaseField = 1; oFields.Width = 112; oFields.TabIndex = 64;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            // Named the same as the CuentaOrigen column read from GetAccountNumbers during
            // reconciliation.
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "TEXTO";
            oFields.FieldName = "CuentaOrigen"; oFields.Description = "Numero de Cuenta Origen";
            oFields.Coord_X = 5; oFields.Coord_Y = 430; oFields.Length = 50;
            oFields.BaseField = 1; oFields.Width = 112; oFields.TabIndex = 68;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "TEXTO";
            oFields.FieldName = "MonedaPago"; oFields.Description = "Moneda del Pago";
            oFields.Coord_X = 5; oFields.Coord_Y = 455; oFields.Length = 50;
            oFields.BaseField = 1; oFields.Width = 112; oFields.TabIndex = 72;
            ColFields.Add(oFields);

            oFields = new CLS_Template_Fields();
            oFields.SectionType = char.Parse("E"); oFields.FieldType = "TEXTO";
            oFields.FieldName = "TipoCambioPago"; oFields.Description = "Tipo de Cambio";
            oFields.Coord_X = 5; oFields.Coord_Y = 480; oFields.Length = 50;
            oFields.BaseField = 1; oFields.Width = 112; oFields.TabIndex = 76;
            ColFields.Add(oFields);

            return ColFields;
        }
        #endregion

        #region "Reportes"

        /// <summary>
        /// Fires SHOWSPLASH, then UPDATEDATA carrying the table in TableValue, then FINISHED. On
        /// failure only ERROR is fired, so FINISHED never follows an error and no exception reaches
        /// the caller.
        /// </summary>
        public void GetWorkPaper(DateTime startDate, DateTime endDate, string Origen)
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Obteniendo información" });

                DataTable dt = this.GetDataWorkPaper(startDate, endDate, Origen);

                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "UPDATEDATA", TableValue = dt });
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "FINISHED", MssgGral = "Proceso Finalizado Correctamente" });
            }
            catch (Exception ex) { CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "ERROR", MssgError = "GetWorkPaper: " + ex.Message }); }
        }

        /// <summary>
        /// Looks up the Reporte_PapelesDeTrabajo record and runs the stored procedure it names,
        /// with the parameter names that GetOrCreateReportPapelDeTrabajoERP registers. A missing
        /// record makes the property access fail, and that failure is wrapped.
        /// </summary>
        public DataTable GetDataWorkPaper(DateTime startDate, DateTime endDate, string Origen)
        {
            try
            {
                CLS_ReportInfo oInfo = new CLS_ReportBAL().GetReport("Reporte_PapelesDeTrabajo");
                Hashtable ht = new Hashtable();
                // Both bounds are cut to midnight. An end value of 15:20 on some day is sent as
                // that day's 00:00:00, so how the end day is included depends on the procedure.
                ht.Add("@FHINICIO", startDate.ToString("yyyy-MM-dd 00:00:00"));
                ht.Add("@FHFIN", endDate.ToString("yyyy-MM-dd 00:00:00"));
                ht.Add("@ORIGEN", Origen);

                // StoredProcedure is cast to string, so a non-string value throws an
                // InvalidCastException that is caught and wrapped below.
                return this.PapelTrabajoERPDAL.GetDatatableStoreProcedure((string)oInfo.StoredProcedure, ht);
            }
            catch (Exception ex) { throw new Exception("GetWorkPaper: " + ex.Message); }
        }

        /// <summary>
        /// Same event protocol as GetWorkPaper, but the result is a DataSet passed in Obj. Extra
        /// SHOWSPLASH messages arrive from GetData_ReconciliationMovements between the first splash
        /// and UPDATEDATA.
        /// </summary>
        public void GetReport_ReconciliationMovements(DateTime startDate, DateTime endDate, string Origen)
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Obteniendo información" });

                DataSet ds = this.GetData_ReconciliationMovements(startDate, endDate, Origen);

                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "UPDATEDATA", Obj = ds });
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "FINISHED", MssgGral = "Proceso Finalizado Correctamente" });
            }
            catch (Exception ex) { CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "ERROR", MssgError = "GetWorkPaper: " + ex.Message }); }
        }

        /// <summary>
        /// Works in two phases. First it imports bank movements for accounts that have none for the
        /// range. Then it runs the reconciliation procedure and links its first two tables. The
        /// import depends on the order of the calls: data missing for the range must be imported
        /// before the procedure reads it.
        /// </summary>
        public DataSet GetData_ReconciliationMovements(DateTime startDate, DateTime endDate, string Origen)
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Obteniendo Movimientos Bancarios" });

                var balExtAccounts = new CLS_ExternalAccountStatements_BAL();
                var balAccounts = new CLS_EstadoCuenta_BAL();

                // Account numbers taken from the working-paper data for the range and origin. A
                // null or empty result switches to the all-accounts branch below.
                DataTable dtAccountNumbers = this.PapelTrabajoERPDAL.GetAccountNumbers(startDate, endDate, Origen);

                if (dtAccountNumbers != null && dtAccountNumbers.Rows.Count > 0)
                {
                    foreach (DataRow row in dtAccountNumbers.Rows)
                    {
                        // Maps the account number to an external account id. An id of zero or less
                        // skips the account.
                        int IdAccount = balExtAccounts.GetIdAccountNumbersByCompany(Convert.ToString(row["CuentaOrigen"]));
                        if (IdAccount > 0)
                        {
                            // A result of zero or less is treated as no statement movements loaded
                            // for that account and range, which triggers the import. Accounts that
                            // already have data are left untouched, so repeated runs do not import
                            // twice.
                            if (balAccounts.GetAccount(Convert.ToString(row["CuentaOrigen"]), startDate, endDate) <= 0)
                            {
                                var dtMoves = balExtAccounts.GetMoves(IdAccount, startDate, endDate);

                                if (dtMoves != null && dtMoves.Rows.Count > 0)
                                {
                                    // The external id is passed as text, converted from the int
                                    // obtained above.
                                    balAccounts.ImportData(dtMoves, Convert.ToString(IdAccount));
                                }
                            }
                        }
                    }
                }
                else
                {
                    // Fallback that visits every account returned for the company, using its
                    // NUMEROCUENTA and IDCUENTA columns instead of a looked-up id.
                    var dt = balExtAccounts.GetAccountNumbersByCompany();
                    int cont = 0;

                    foreach (DataRow row in dt.Rows)
                    {
                        // Progress counts from one. With 5 accounts, the third pass shows [3/5]
                        // because cont is still 2 when the message is built.
                        CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = $"Obteniendo Movimientos Bancarios [{cont + 1}/{dt.Rows.Count}]" });

                        if (balAccounts.GetAccount(Convert.ToString(row["NUMEROCUENTA"]), startDate, endDate) <= 0)
                        {
                            // Here the id is passed as a string, not the int used in the other
                            // branch.
                            var dtMoves = balExtAccounts.GetMoves(Convert.ToString(row["IDCUENTA"]), startDate, endDate);

                            if (dtMoves != null && dtMoves.Rows.Count > 0)
                            {
                                balAccounts.ImportData(dtMoves, Convert.ToString(row["IDCUENTA"]));
                            }
                        }
                        // Incremented even when the account is skipped, so the progress counter
                        // tracks rows visited, not imports.
                        cont++;
                    }
                }

                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Conciliando Movimientos" });

                // Relies on the record saved by GetOrCreateReportConciliacionMovimientosBanco
                // under the same constant.
                var ReportInfo = new CLS_ReportBAL().GetReport(ReporteConciliacionMovimientosBanco);
                var ht = new Hashtable();
                ht.Add("@FHINICIO", startDate.ToString("yyyy-MM-dd 00:00:00"));
                ht.Add("@FHFIN", endDate.ToString("yyyy-MM-dd 00:00:00"));
                ht.Add("@ORIGEN", Origen);
                // The procedure must return at least two tables, and both must have an Id column.
                // Otherwise the relation below throws, and the error is wrapped.
                var ds = PapelTrabajoERPDAL.GetDataSetStoreProcedure((string)ReportInfo.StoredProcedure, ht);

                // Relates rows in table 0 to table 1 by Id under the name Movimientos. Passing
                // false creates no constraints, so duplicate parent Ids and child rows without a
                // parent are accepted.
                DataRelation DataRelation = new DataRelation("Movimientos", ds.Tables[0].Columns["Id"], ds.Tables[1].Columns["Id"], false);
                ds.Relations.Add(DataRelation);

                return ds;
            }
            catch (Exception ex) { throw new Exception("GetWorkPaper: " + ex.Message); }
        }
        #endregion

        #region 'ConsultasBD'
        /// <summary>
        /// Pass-through to the DAL lookup by UUID. Failures are rewrapped with a GetXML prefix.
        /// </summary>
        public string GetXML(string UUID)
        {
            try { return this.PapelTrabajoERPDAL.GetXML(UUID); }
            catch (Exception ex) { throw new Exception("GetXML: " + ex.Message); }
        }

        #endregion

        #region 'Excel'
        /// <summary>
        /// Tries SpreadsheetGear first and, on any exception, retries with ClosedXML. The first
        /// error is discarded. If the retry also fails, the message carries both prefixes,
        /// GetExcelDataSet: then GetExcelDataXLSX:.
        /// </summary>
        public DataSet GetExcelDataSet(string FileName, string ExcelSheet = "")
        {
            try
            {
                try { return GetExcelData(FileName, ExcelSheet); }
                catch { return GetExcelDataXLSX(FileName, ExcelSheet); }
            }
            catch (Exception ex)
            { throw new Exception($"GetExcelDataSet: {ex.Message}"); }
        }

        /// <summary>
        /// Returns formatted cell text. With a sheet name it returns only that sheet's used range.
        /// Without one it returns every sheet.
        /// </summary>
        private DataSet GetExcelData(string FileName, string ExcelSheet = "")
        {
            SpreadsheetGear.IWorkbook oExcelApp = null;
            try
            {
                oExcelApp = SpreadsheetGear.Factory.GetWorkbook(FileName);

                if (!string.IsNullOrWhiteSpace(ExcelSheet))
                {
                    oExcelApp.GetDataSet(SpreadsheetGear.Data.GetDataFlags.FormattedText);
                    // The sheet is looked up by name, so ExcelSheet must match the worksheet name
                    // exactly.
                    var work = oExcelApp.Worksheets[ExcelSheet];
                    var dt = work.UsedRange.GetDataTable(SpreadsheetGear.Data.GetDataFlags.FormattedText);
                    dt.TableName = work.Name;

                    DataSet ds = new DataSet() { Tables = { dt } };
                    // The table is renamed to the requested name, overriding the worksheet name
                    // set just above.
                    ds.Tables[0].TableName = ExcelSheet;
                    return ds;
                }

                return oExcelApp.GetDataSet(SpreadsheetGear.Data.GetDataFlags.FormattedText);
            }
            catch (Exception ex) { oExcelApp = null; throw new Exception(ex.Message); }
        }

        /// <summary>
        /// Treats the first used row of each selected sheet as column headers and every later row
        /// as data. All values are stored as strings. The DataSet is named after the file name
        /// without its directory.
        /// </summary>
        private DataSet GetExcelDataXLSX(string FileName, string ExcelSheet = "")
        {
            try
            {
                // Event tracking is disabled since the workbook is only read.
                using (var excelWorkbook = new ClosedXML.Excel.XLWorkbook(FileName, ClosedXML.Excel.XLEventTracking.Disabled))
                {
                    var count = excelWorkbook.Worksheets.Count(); DataSet ds = new DataSet(System.IO.Path.GetFileName(FileName));

                    // ClosedXML numbers worksheets from 1, so the loop runs from 1 to count
                    // inclusive.
                    for (int c = 1; c <= count; c++)
                    {
                        var work = excelWorkbook.Worksheet(c);
                        int firstColIndex = 0, lastColIndex = 0;
                        DataTable dt = new DataTable(work.Name);

                        // An empty sheet name selects every sheet. Otherwise only the exact name
                        // matches, and tables built for other sheets are dropped.
                        if (string.IsNullOrWhiteSpace(ExcelSheet) || work.Name == ExcelSheet)
                        {
                            int cont = 0;
                            foreach (var row in work.Rows())
                            {
                                // The first row visited supplies the column names. A repeated
                                // header text makes Columns.Add throw, which ends the whole read.
                                if (cont == 0)
                                {
                                    foreach (var col in row.Cells())
                                    {
                                        // Records the column span of the header row. For headers
                                        // in B to D, first is 2 and last is 4, giving three
                                        // DataTable columns.
                                        if (firstColIndex == 0) { firstColIndex = col.Address.ColumnNumber; }
                                        if (col.Address.ColumnNumber > lastColIndex) { lastColIndex = col.Address.ColumnNumber; }
                                        dt.Columns.Add(Convert.ToString(col.Value));
                                    }
                                }
                                else
                                {
                                    // Appends an empty row, then fills it by position.
                                    dt.Rows.Add(new object[] { });
                                    int cont1 = 0;
                                    // Reads the cells between the header's first and last columns.
                                    // In the B to D example, cells B, C and D go to columns 0, 1
                                    // and 2. This assumes the header cells have no gaps, so the
                                    // span width equals the column count.
                                    foreach (var col in row.Cells(firstColIndex, lastColIndex))
                                    {
                                        // Every cell value is converted to its string form, so
                                        // typed values such as numbers reach the table as text.
                                        dt.Rows[dt.Rows.Count - 1][cont1] = col.Value.ToString();
                                        cont1++;
                                    }
                                }
                                cont++;
                            }
                            // The table is added only for sheets that passed the name filter.
                            work = null; ds.Tables.Add(dt);
                        }
                    }

                    excelWorkbook.Dispose();
                    return ds;
                }
            }
            catch (Exception ex) { throw new Exception($"GetExcelDataXLSX: {ex.Message}"); }
        }
        #endregion

        #region 'Reportes'
        /// <summary>
        /// Returns the id of the working-paper report record. A missing record is created with the
        /// update flag set, so it is always built. An existing record whose ActualizarPorChk is
        /// false is returned unchanged. Otherwise its SQL and filters are rebuilt from the current
        /// resource and saved again.
        /// </summary>
        public int GetOrCreateReportPapelDeTrabajoERP()
        {
            try
            {
                var blReport = new CLS_ReportBAL();
                CLS_ReportInfo Info = blReport.GetReport("Reporte_PapelesDeTrabajo");

                if (Info == null || Info.Id <= 0)
                {
                    Info = new CLS_ReportInfo() { ActualizarPorChk = true };
                }

                if (!Info.ActualizarPorChk) { return Info.Id; }

                // string.Format puts the book's header table name into placeholder {0}, so any
                // other literal braces in the script must be doubled.
                string SQLStatement = string.Format(Resources.scr_ReportePapelesTrabajo.ToString(), PapelTrabajoERPDAL.HeaderTableName);

                Info.Name = "Reporte_PapelesDeTrabajo";
                Info.Description = "Reporte para obtener papeles de trabajo ERP";
                Info.ReportType = CLS_ReportInfo.eReportType.SPs;
                Info.SQLStatement = SQLStatement;

                // The three optional filters use the same parameter names that GetDataWorkPaper
                // and GetData_ReconciliationMovements pass.
                var SourceQuestions = new System.Collections.Generic.List<CLS_ReportQuestionInfo>();
                var ReportQuestionInfo = new CLS_ReportQuestionInfo() { FilterName = "@FHINICIO", FilterPrompt = "Fecha Inicio", FieldType = "FECHA", CompareOperator = ">=", Obligatorio = false };

                SourceQuestions.Add(ReportQuestionInfo);

                ReportQuestionInfo = new CLS_ReportQuestionInfo() { FilterName = "@FHFIN", FilterPrompt = "Fecha Fin", FieldType = "FECHA", CompareOperator = "<=", Obligatorio = false };
                SourceQuestions.Add(ReportQuestionInfo);

                ReportQuestionInfo = new CLS_ReportQuestionInfo() { FilterName = "@ORIGEN", FilterPrompt = "Origen", FieldType = "TEXTO", CompareOperator = "=", Obligatorio = false };
                SourceQuestions.Add(ReportQuestionInfo);

                return blReport.Save(Info, SourceQuestions);
            }
            catch (Exception ex) { throw new Exception($"GetOrCreateReportPagosERPConciliados : {ex.Message}"); }
        }

        #region 'ReporteConciliacionMovimientosBanco'

        /// <summary>
        /// Shared key used both to save and to look up the reconciliation report record.
        /// </summary>
        public const string ReporteConciliacionMovimientosBanco = "Reporte_ConciliacionMovimientosBancarios";

        /// <summary>
        /// Runs SP_MOVIMIENTOS with no parameter table.
        /// </summary>
        public DataTable GetMovements()
        {
            try
            {
                return PapelTrabajoERPDAL.GetDatatableStoreProcedure("SP_MOVIMIENTOS", null);
            }
            catch (Exception ex) { throw new Exception("GetMovements: " + ex.Message); }
        }

        /// <summary>
        /// Same get-or-update flow as GetOrCreateReportPapelDeTrabajoERP. Here the SQL gets two
        /// table names through placeholder replacement rather than string.Format.
        /// </summary>
        public int GetOrCreateReportConciliacionMovimientosBanco()
        {
            try
            {
                var blReport = new CLS_ReportBAL();
                CLS_ReportInfo Info = blReport.GetReport(ReporteConciliacionMovimientosBanco);
                // Resolved before the update flag is checked, so this lookup runs even when the
                // method returns early.
                string HeaderStatemetTableName = new CLS_MAESTRA().GetHeaderTableName("EstadosCuentaBanco");

                if (Info == null || Info.Id <= 0)
                {
                    Info = new CLS_ReportInfo() { ActualizarPorChk = true };
                }

                if (!Info.ActualizarPorChk) { return Info.Id; }

                // Replace is used rather than string.Format, so braces in this script need no
                // escaping. A placeholder missing from the resource is simply left unreplaced.
                string SQLStatement = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.scr_ReporteConciliacionMovimientosBancarios.ToString().Replace("<BOOKMOVIMIENTOSEC>", HeaderStatemetTableName);
                SQLStatement = SQLStatement.Replace("<BOOKPAPELTRABAJO>", PapelTrabajoERPDAL.HeaderTableName);

                Info.Name = ReporteConciliacionMovimientosBanco;
                Info.Description = "Reporte de Conciliacion de Movimientos Bancarios";
                Info.ReportType = CLS_ReportInfo.eReportType.SPs;
                Info.SQLStatement = SQLStatement;

                var SourceQuestions = new System.Collections.Generic.List<CLS_ReportQuestionInfo>();
                var ReportQuestionInfo = new CLS_ReportQuestionInfo() { FilterName = "@FHINICIO", FilterPrompt = "Fecha Inicio", FieldType = "FECHA", CompareOperator = ">=", Obligatorio = false };

                SourceQuestions.Add(ReportQuestionInfo);

                ReportQuestionInfo = new CLS_ReportQuestionInfo() { FilterName = "@FHFIN", FilterPrompt = "Fecha Fin", FieldType = "FECHA", CompareOperator = "<=", Obligatorio = false };
                SourceQuestions.Add(ReportQuestionInfo);

                ReportQuestionInfo = new CLS_ReportQuestionInfo() { FilterName = "@ORIGEN", FilterPrompt = "Origen", FieldType = "TEXTO", CompareOperator = "=", Obligatorio = false };
                SourceQuestions.Add(ReportQuestionInfo);

                return blReport.Save(Info, SourceQuestions);
            }
            catch (Exception ex) { throw new Exception($"GetOrCreateReportPagosERPConciliados : {ex.Message}"); }
        }

        #endregion

        #endregion

        #endregion

    }
}

/*
 * Defines the structure of the ERP work-paper book, meaning its header fields and template, and
 * creates or refreshes two saved report definitions over it. It runs those reports through the
 * private data-layer instance, and pulls bank movements for the involved accounts into the
 * account-statement book before the reconciliation report runs. GetWorkPaper and
 * GetReport_ReconciliationMovements are the background entry points: they report progress and
 * results through the CallBack property, so it must be set first, and
 * GetData_ReconciliationMovements fires on it too. The data methods look up stored procedures by
 * report name, so the matching GetOrCreate method has to have saved that report beforehand. Excel
 * import tries SpreadsheetGear first and falls back to ClosedXML.
 */
using LORVAVEX.MINETRA.Cascaron.BusinessLayer.VisorXML.Conciliacion;
using LORVAVEX.MINETRA.CoreFoundation.Core;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta;
using LORVAVEX.PROCNASA.BackgroundTask;
using LORVAVEX.PROCNASA.BusinessLayer;
using LORVAVEX.PROCNASA.CoreFoundation;
using LORVAVEX.PROCNASA.DataAccess;
using LORVAVEX.PROCNASA.FRMWK;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;


namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta
{
  /// <summary>
  /// Most methods catch any exception and rethrow a plain Exception carrying only a prefixed
  /// message, so the callers never see the original exception type, stack trace or inner exception.
  /// </summary>
  public  class CLS_PapelTrabajoERP_BAL
    {
        /// <summary>
        /// Stamped on the template that GetBookStructure builds, next to the fields from
        /// GetTemplateFields.
        /// </summary>
        public const string TemplateVersion = "1.0.0.1";
        public const string BookName = "PapelTrabajoERP";
        public string ConnectionString { get; set; }
        public CLS_BackgroundCallBack CallBack { get; set; }

        /// <summary>
        /// Created once in the constructor and used by every method of this instance for work-paper
        /// reads, deletes and the report header table name.
        /// </summary>
        private CLS_PapelTrabajoERP_DAL PapelTrabajoERPDAL;

        public CLS_PapelTrabajoERP_BAL()
        {
            PapelTrabajoERPDAL = new CLS_PapelTrabajoERP_DAL();
        }

        /// <summary>
        /// The same constant is used when the reconciliation report definition is saved and when it
        /// is looked up again in GetData_ReconciliationMovements, so the two names always match.
        /// </summary>
        public const string ReporteConciliacionMovimientosBanco = "Reporte_ConciliacionMovimientosBancarios";
        

        /// <summary>
        /// Combines the book info, with its fixed name, description, module flag and active status,
        /// with a template built from GetTemplateFields. AssemblyName is passed through unchanged
        /// to the returned structure.
        /// </summary>
        public CLS_BookStructure GetBookStructure(String AssemblyName)
        {
            try
            {
                CLS_BookInfo BookInfo = new CLS_BookInfo();
                BookInfo.Name = BookName;
                BookInfo.Description = "Almacena la Información de Papel de trabajo ERP";
                BookInfo.IsForModule = true;
                BookInfo.Status = CLS_BookInfo.eStatus.Activo;

                CLS_Template Template = new CLS_Template();
                Template.Version = TemplateVersion;
                Template.Description = BookName;
                Template.Fields = GetTemplateFields();
                return new CLS_BookStructure(AssemblyName, BookInfo, "Book para Pepeles de Trabajo", Template);

            }
            catch (Exception ex)
            {

                // Only the message survives; the original exception type and stack are dropped.
                throw new Exception(string.Format("GetBookStructure: {0}", ex.Message));

            }
        }


        /// <summary>
        /// Every field is a header field ('E') with X 5, width 112 and base field 1. Y grows by 25
        /// and TabIndex by 4 per layout slot, so Version sits at Y 5 / tab 0, Tipo at 30 / 4 and
        /// ReferenciaERP at 55 / 8. Length is set only on CLAVE and TEXTO fields, so FECHA and
        /// NUMERO fields keep the class default. Tipo, FechaPago, RFC and Importe are the mandatory
        /// fields.
        /// </summary>
        public CLS_Template_Field_Collection GetTemplateFields()
        {
            CLS_Template_Field_Collection fields = new CLS_Template_Field_Collection();
            CLS_Template_Fields tf = new CLS_Template_Fields();

            tf.SectionType = 'E';
            tf.FieldType = "CLAVE";
            tf.FieldName = "Version";
            tf.Description = "Version";
            tf.Coord_X = 5;
            tf.Coord_Y = 5;
            tf.Documentation = "Llenar cuando see utiliza el Layout Estándar del papel de Trabajo";
            tf.Length = 5;
            tf.BaseField = 1;
            tf.Width = 112;
            tf.TabIndex = 0;
            fields.Add(tf);


            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "TEXTO";
            tf.FieldName = "Tipo";
            tf.Description = "Tipo";
            tf.Documentation = "P= Proveedor y C = CLientes";
            tf.Coord_X = 5;
            tf.Coord_Y = 30;
            tf.Length = 5;
            tf.BaseField = 1;
            tf.Width = 112;
            tf.isMandatory = true;
            tf.TabIndex = 4;
            fields.Add(tf);

            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "CLAVE";
            tf.FieldName = "ReferenciaERP";
            tf.Description = "Referencia ERP";
            tf.Coord_X = 5;
            tf.Coord_Y = 55;
            tf.Length = 50;
            tf.BaseField = 1;
            tf.Width = 112;
            tf.TabIndex = 8;
            fields.Add(tf);

            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "CLAVE";
            tf.FieldName = "ClaveAgrupador";
            tf.Description = "Clave Agrupador";
            tf.Coord_X = 5;
            tf.Coord_Y = 80;
            tf.BaseField = 1;
            tf.Documentation = "Si no se tiene el monto del banco, esta columna permite agrupar las facturas del pago";
            tf.Length = 50;
            tf.Width = 112;
            tf.TabIndex = 12;
            fields.Add(tf);

            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "CLAVE";
            tf.FieldName = "UUDFactura";
            tf.Description = "UUID Factura";
            tf.Coord_X = 5;
            tf.Coord_Y = 105;
            tf.BaseField = 1;
            tf.Length = 50;
            tf.Width = 112;
            tf.TabIndex = 16;
            fields.Add(tf);


            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "FECHA";
            tf.FieldName = "FechaFacturacion";
            tf.Description = "Fecha de Facturación";
            tf.Coord_X = 5;
            tf.Coord_Y = 130;
            tf.BaseField = 1;
            tf.Width = 112;
            tf.TabIndex = 20;
            fields.Add(tf);

            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "FECHA";
            tf.FieldName = "FechaPago";
            tf.Description = "Fecha de Pago";
            tf.Coord_X = 5;
            tf.Coord_Y = 155;
            tf.BaseField = 1;
            tf.Width = 112;
            tf.isMandatory = true;
            tf.TabIndex = 24;
            fields.Add(tf);

            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "CLAVE";
            tf.FieldName = "Clave";
            tf.Description = "Clave Cliente/proveedor";
            tf.Coord_X = 5;
            tf.Coord_Y = 180;
            tf.Length = 50;
            tf.BaseField = 1;
            tf.Width = 112;
            tf.TabIndex = 28;
            fields.Add(tf);

            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "CLAVE";
            tf.FieldName = "RFC";
            tf.Description = "RFC";
            tf.Coord_X = 5;
            tf.Coord_Y = 205;
            tf.Length = 20;
            tf.Documentation = "RFC del Cliente o proveedor.";
            tf.BaseField = 1;
            tf.Width = 112;
            tf.TabIndex = 32;
            tf.isMandatory = true;
            fields.Add(tf);

            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "TEXTO";
            tf.FieldName = "RazonSocial";
            tf.Description = "Razón Social";
            tf.Coord_X = 5;
            tf.Coord_Y = 230;
            tf.Documentation = "Razón social del Cliente o proveedor.";
            tf.Length = 500;
            tf.BaseField = 1;
            tf.Width = 112;
            tf.TabIndex = 36;
            fields.Add(tf);

            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "TEXTO";
            tf.FieldName = "Concepto";
            tf.Description = "Concepto";
            tf.Coord_X = 5;
            tf.Coord_Y = 255;
            tf.Length = 500;
            tf.BaseField = 1;
            tf.Width = 112;
            tf.TabIndex = 40;
            fields.Add(tf);

            // Importe is mandatory, while MontoPagoBanco and FechaPagoBanco below are optional;
            // the field documentation pairs ClaveAgrupador with Importe for when no bank amount is
            // available.
            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "NUMERO";
            tf.FieldName = "Importe";
            tf.Description = "Importe";
            tf.Coord_X = 5;
            tf.Coord_Y = 280;
            tf.BaseField = 1;
            tf.Documentation = "Importe por partidas, se utiliza cuando no se tiene el Monto Pago Banco";
            tf.Width = 112;
            tf.TabIndex = 44;
            tf.isMandatory = true;
            fields.Add(tf);

            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "NUMERO";
            tf.FieldName = "MontoPagoBanco";
            tf.Description = "Monto del Pago Banco";
            tf.Coord_X = 5;
            tf.Coord_Y = 305;
            tf.BaseField = 1;
            tf.Documentation = "Monto del pago como se encuentra en el estado de cuenta";
            tf.Width = 112;
            tf.TabIndex = 48;
            fields.Add(tf);

            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "FECHA";
            tf.FieldName = "FechaPagoBanco";
            tf.Description = "Fecha de Pago Banco";
            tf.Coord_X = 5;
            tf.Coord_Y = 330;
            tf.BaseField = 1;
            tf.Documentation = "Fecha de pago como se encuentra en el estado de cuenta";
            tf.Width = 112;
            tf.TabIndex = 52;
            fields.Add(tf);

            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "TEXTO";
            tf.FieldName = "Referencia";
            tf.Description = "Referencia";
            tf.Coord_X = 5;
            tf.Coord_Y = 355;
            tf.Length = 50;
            tf.Documentation = "Referencia Dalnolio para agilizar la conciliación de los movimientos";
            tf.BaseField = 1;
            tf.Width = 112;
            tf.TabIndex = 56;
            fields.Add(tf);

            // Y 405 / tab 64 leaves the 380 / 60 slot open; PrefijoMarca, added last in the list,
            // fills it.
            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "TEXTO";
            tf.FieldName = "Marca";
            tf.Description = "Marca";
            tf.Coord_X = 5;
            tf.Coord_Y = 405;
            tf.Length = 50;
            tf.BaseField = 1;
            tf.Width = 112;
            tf.TabIndex = 64;
            fields.Add(tf);

            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "TEXTO";
            tf.FieldName = "CuentaOrigen";
            tf.Description = "Numero de Cuenta Origen";
            tf.Coord_X = 5;
            tf.Coord_Y = 430;
            tf.Length = 50;
            tf.BaseField = 1;
            tf.Width = 112;
            tf.TabIndex = 68;
            fields.Add(tf);

            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "TEXTO";
            tf.FieldName = "MonedaPago";
            tf.Description = "Moneda del Pago";
            tf.Coord_X = 5;
            tf.Coord_Y = 455;
            tf.Length = 50;
            tf.BaseField = 1;
            tf.Width = 112;
            tf.TabIndex = 72;
            fields.Add(tf);

            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "TEXTO";
            tf.FieldName = "TipoCambioPago";
            tf.Description = "Tipo de Cambio";
            tf.Coord_X = 5;
            tf.Coord_Y = 480;
            tf.Length = 50;
            tf.BaseField = 1;
            tf.Width = 112;
            tf.TabIndex = 76;
            fields.Add(tf);

            // Added last to the collection, but its coordinates and tab index place it between
            // Referencia (355 / 56) and Marca (405 / 64). The list order therefore differs from
            // the on-screen and tab order.
            tf = new CLS_Template_Fields();
            tf.SectionType = 'E';
            tf.FieldType = "TEXTO";
            tf.FieldName = "PrefijoMarca";
            tf.Description = "Prefijo de Marca";
            tf.Coord_X = 5;
            tf.Coord_Y = 380;
            tf.Length = 50;
            tf.BaseField = 1;
            tf.Width = 112;
            tf.TabIndex = 60;
            fields.Add(tf);

            return fields;
        }

        /// <summary>
        /// A background entry point. It shows a splash, loads the table, sends it with UPDATEDATA
        /// and then FINISHED. Any failure is reported as an ERROR event instead of being thrown, so
        /// callers learn the outcome only through CallBack.
        /// </summary>
        public void GetWorkPaper(DateTime startDate, DateTime endDate, string Origen) {
            try
            {

                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Por favor, espere un momento",
                    MssgDet = "Obteniendo información",
                });
                DataTable dt = GetDataWorkPaper(startDate, endDate, Origen);

                // Here the result travels in TableValue; the reconciliation flow sends its DataSet
                // in Obj instead, so listeners must read the property that matches the flow.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "UPDATEDATA",
                    TableValue = dt

                });


                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "FINISHED",
                    MssgGral = "Proceso Finalizado Correctamente"
                });

            }
            catch (Exception ex)
            {

                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "ERROR",
                    MssgError = "GetWorkPaper: " + ex.Message
                });
            }
        }


        /// <summary>
        /// Looks up the report saved under "Reporte_PapelesDeTrabajo" by
        /// GetOrCreateReportPapelDeTrabajoERP and runs its stored procedure. The three keys must
        /// match the FilterName values saved with that report.
        /// </summary>
        public DataTable GetDataWorkPaper(DateTime startDate, DateTime endDate, string Origen) {
            try {
                CLS_ReportBAL RptBAL = new CLS_ReportBAL();
                CLS_ReportInfo RptInfo = RptBAL.GetReport("Reporte_PapelesDeTrabajo");
                Hashtable ht = new Hashtable();
                // The time of day is dropped from both bounds: a start of 17:30 becomes 00:00:00
                // of the same day. The end date is also sent as midnight, so whether rows later on
                // the last day are included depends on the procedure's comparison.
                ht.Add("@FHINICIO", startDate.ToString("yyyy-MM-dd 00:00:00"));
                ht.Add("@FHFIN", endDate.ToString("yyyy-MM-dd 00:00:00"));
                ht.Add("@ORIGEN", Origen);
                return PapelTrabajoERPDAL.GetDatatableStoreProcedure(RptInfo.StoredProcedure, ht);
            }
            catch (Exception ex)
            {
                // Rewrapped with the message only.
                throw new Exception("GetWorkPaper: " + ex.Message);
            }
        }

        /// <summary>
        /// Same event sequence as GetWorkPaper, but UPDATEDATA carries the related DataSet in Obj.
        /// Failures, including those rethrown by GetData_ReconciliationMovements, end as an ERROR
        /// event.
        /// </summary>
        public void GetReport_ReconciliationMovements(DateTime startDate, DateTime endDate, string Origen)
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Por favor, espere un momento",
                    MssgDet = "Obteniendo información",
                });
                DataSet ds = GetData_ReconciliationMovements(startDate, endDate, Origen);

                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "UPDATEDATA",
                    Obj = ds

                });


                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "FINISHED",
                    MssgGral = "Proceso Finalizado Correctamente"
                });

            }
            catch (Exception ex)
            {

                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "ERROR",
                    MssgError = "GetData_ReconciliationMovements: " + ex.Message
                });
            }
        }

        /// <summary>
        /// Works in two phases. First it makes sure the period's bank movements are imported into
        /// the account-statement book; then it runs the reconciliation report over that book and
        /// the work paper. The import phase runs only when the external statements connection
        /// string is set and answers; otherwise the report runs on whatever movements are already
        /// stored. It fires its own splash events, so CallBack must be set even when this is called
        /// directly.
        /// </summary>
        public DataSet GetData_ReconciliationMovements(DateTime startDate, DateTime endDate, string Origen)
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Por favor, espere un momento",
                    MssgDet = "Obteniendo Movimientos Bancarios",
                });

                CLS_ExternalAccountStatements_BAL AccBAL = new CLS_ExternalAccountStatements_BAL();
                CLS_EstadoCuenta_BAL MovBAL = new CLS_EstadoCuenta_BAL();
                if (!string.IsNullOrWhiteSpace(AccBAL.ConnectionString) && SqlHelper.VerifyDatabaseConnection(AccBAL.ConnectionString))
                {

                    // Takes the CuentaOrigen account numbers that appear in the work paper for the
                    // date range and origin.
                    DataTable dtAccounts = PapelTrabajoERPDAL.GetAccountNumbers(startDate, endDate, Origen);
                    if (dtAccounts != null && dtAccounts.Rows.Count > 0)
                    {

                        foreach (DataRow dr in dtAccounts.Rows)
                        {
                            // Maps the account number to its id in the external source. An id of 0
                            // or less means the account is unknown there, and the row is skipped.
                            int id = AccBAL.GetIdAccountNumbersByCompany(Convert.ToString(dr["CuentaOrigen"]));
                            if (id > 0)
                            {


                                // A result of 0 or less means no movements are stored yet for this
                                // account in the range. Only then are they fetched and imported,
                                // so an account that already holds data for the range is not
                                // imported again.
                                if (MovBAL.GetAccount(Convert.ToString(dr["CuentaOrigen"]), startDate, endDate) <= 0)
                                {
                                    // Empty or null movement tables are skipped; imported rows are
                                    // tagged with the external id as a string.
                                    DataTable dtMoves = AccBAL.GetMoves(id, startDate, endDate);
                                    if (dtMoves != null && dtMoves.Rows.Count > 0)
                                        MovBAL.ImportData(dtMoves, Convert.ToString(id));
                                }
                            }
                        }


                        // A fixed account number is handled after the loop in both branches. It is
                        // resolved with GetIdAccountNumbers rather than the company variant and
                        // follows the same fetch-only-if-empty rule.
                        int idEloti = AccBAL.GetIdAccountNumbers("0851275219");
                        if (idEloti > 0)
                        {

                            if (MovBAL.GetAccount(Convert.ToString("0851275219"), startDate, endDate) <= 0)
                            {
                                DataTable dtMoves = AccBAL.GetMoves(idEloti, startDate, endDate);
                                if (dtMoves != null && dtMoves.Rows.Count > 0)
                                    MovBAL.ImportData(dtMoves, Convert.ToString(idEloti));
                            }

                        }
                    }
                    else
                    {
                        // Reached when the work paper lists no accounts for the range: every
                        // company account from the external source is checked instead.
                        DataTable dtAccountsBank = AccBAL.GetAccountNumbersByCompany();

                        int x = 0;
                        foreach (DataRow dr in dtAccountsBank.Rows)
                        {

                            // Progress shows a one-based position: with five accounts, the third
                            // pass reads [3/5].
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                            {
                                StepCustom = "SHOWSPLASH",
                                MssgGral = "Por favor, espere un momento",
                                MssgDet = string.Format("Obteniendo Movimientos Bancarios [{0}/{1}]",x+1, dtAccountsBank.Rows.Count),
                            });

                            string BankBranchID = Convert.ToString(dr["IDCUENTA"]);
                            // The stored-movement check uses NUMEROCUENTA, but the fetch and the
                            // import tag use IDCUENTA.
                            if (MovBAL.GetAccount(Convert.ToString(dr["NUMEROCUENTA"]), startDate, endDate) <= 0)
                            {
                                // A null or non-numeric IDCUENTA makes this conversion throw,
                                // which ends the whole method through the catch.
                                int id = Convert.ToInt32(dr["IDCUENTA"]);
                                if (id > 0)
                                {

                                    DataTable dtMoves = AccBAL.GetMoves(id, startDate, endDate);
                                    if (dtMoves != null && dtMoves.Rows.Count > 0)
                                        MovBAL.ImportData(dtMoves, Convert.ToString(dr["IDCUENTA"]));
                                }

                            }
                            // Advanced for every row, whether or not anything was imported, so the
                            // counter tracks rows rather than imports.
                            x++;
                        }


                      


                        int idEloti = AccBAL.GetIdAccountNumbers("0851275219");
                        if (idEloti > 0)
                        {

                            if (MovBAL.GetAccount(Convert.ToString("0851275219"), startDate, endDate) <= 0)
                            {
                                DataTable dtMoves = AccBAL.GetMoves(idEloti, startDate, endDate);
                                if (dtMoves != null && dtMoves.Rows.Count > 0)
                                    MovBAL.ImportData(dtMoves, Convert.ToString(idEloti));
                            }

                        }

                    }
                }

                // Reconciliation phase. It runs after any import, so newly imported movements are
                // included.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Por favor, espere un momento",
                    MssgDet = "Conciliando Movimientos",
                });
                CLS_ReportBAL RptBAL = new CLS_ReportBAL();
                // Needs the definition saved by GetOrCreateReportConciliacionMovimientosBanco.
                CLS_ReportInfo RptInfo = RptBAL.GetReport(ReporteConciliacionMovimientosBanco);
                Hashtable ht = new Hashtable();
                ht.Add("@FHINICIO", startDate.ToString("yyyy-MM-dd 00:00:00"));
                ht.Add("@FHFIN", endDate.ToString("yyyy-MM-dd 00:00:00"));
                ht.Add("@ORIGEN", Origen);
                // The procedure must return at least two tables, each with an Id column: table 0
                // is used as the parent and table 1 as the child.
                DataSet ds = PapelTrabajoERPDAL.GetDataSetStoreProcedure(RptInfo.StoredProcedure, ht);
                // IndexOf returns -1 when the column is absent and 0 when it is already first, so
                // the move happens only when Correcto exists somewhere after the first column.
                if (ds.Tables[1].Columns.IndexOf("Correcto") > 0)
                    ds.Tables[1].Columns["Correcto"].SetOrdinal(0);

                // createConstraints is false, so no unique constraint is forced on the parent Id
                // and no foreign key is added. Child rows whose Id has no parent are therefore
                // accepted instead of making Relations.Add throw.
                DataRelation relation = new DataRelation("Movimientos",
                                                           ds.Tables[0].Columns["Id"],
                                                           ds.Tables[1].Columns["Id"], false);
                ds.Relations.Add(relation);
                return ds;
            }
            catch (Exception ex)
            {
                throw new Exception("GetData_ReconciliationMovements: " + ex.Message);
            }

        }


        /// <summary>
        /// Returns the XML text the data layer stores for the given invoice UUID; failures are
        /// rewrapped with a prefix.
        /// </summary>
        public string GetXML(string UUID)
        {
            try
            {
                return PapelTrabajoERPDAL.GetXML(UUID);
            }
            catch (Exception ex)
            {

                throw new Exception("GetXML: " + ex.Message);
            }
        }

        /// <summary>
        /// The SpreadsheetGear attempt's exception is discarded and any failure there, such as an
        /// unreadable file or a bad sheet name, moves on to the ClosedXML reader. Only a failure in
        /// that second reader reaches the caller, wrapped with this method's prefix.
        /// </summary>
        public DataSet GetExcelDataSet(string FileName, string ExcelSheet = "")
        {
            try
            {
                try
                {
                    return GetExcelData(FileName, ExcelSheet);
                }
                catch 
                {

                    return GetExcelDataXLSX(FileName, ExcelSheet);
                }

               

            }
            catch (Exception ex)
            {

                throw new Exception(string.Format("GetExcelDataSet: {0}",ex.Message));
            }
        }

        /// <summary>
        /// With a sheet name, only that sheet's used range is read, as formatted text, into a
        /// single table named after ExcelSheet. Without one, the whole workbook is returned with
        /// one table per sheet.
        /// </summary>
        private DataSet GetExcelData(string FileName, string ExcelSheet = "")
        {
            SpreadsheetGear.IWorkbook workbook = null;
            try
            {

                workbook = SpreadsheetGear.Factory.GetWorkbook(FileName);
                if (!string.IsNullOrWhiteSpace(ExcelSheet))
                {
                    DataSet dsTmp = workbook.GetDataSet(SpreadsheetGear.Data.GetDataFlags.FormattedText);

                    SpreadsheetGear.IWorksheet worksheet = workbook.Worksheets[ExcelSheet];
                    SpreadsheetGear.IRange range = worksheet.UsedRange;
                    DataTable dtTmp = range.GetDataTable(SpreadsheetGear.Data.GetDataFlags.FormattedText);
                    dtTmp.TableName = worksheet.Name;
                    DataSet dtResult = new DataSet();
                    dtResult.Tables.Add(dtTmp);
                    dtResult.Tables[0].TableName = ExcelSheet;
                    return dtResult;
                }


                return workbook.GetDataSet(SpreadsheetGear.Data.GetDataFlags.FormattedText);
            }
            catch (Exception ex)
            {
                // The rethrown exception is discarded by GetExcelDataSet, which then tries the
                // ClosedXML reader.
                workbook = null;
                throw new Exception(ex.Message);
            }

        }


        /// <summary>
        /// ClosedXML reader. Worksheets are indexed from 1. Each sheet's first returned row
        /// supplies the column names, and every later row becomes a data row of cell values as
        /// strings. When ExcelSheet is given, other sheets are skipped, so the DataSet, named after
        /// the file, holds at most that sheet; a name that matches nothing yields an empty DataSet
        /// rather than an error.
        /// </summary>
        private DataSet GetExcelDataXLSX(string FileName, string ExcelSheet = "")
        {
            try
            {
                DataSet data = null;
                using (ClosedXML.Excel.XLWorkbook wb = new ClosedXML.Excel.XLWorkbook(FileName, ClosedXML.Excel.XLEventTracking.Disabled))
                {
                    int showRow = wb.Worksheets.Count();
                    data = new DataSet(System.IO.Path.GetFileName(FileName));
                    for (int w = 1; w <= showRow; w++)
                    {
                        var ws = wb.Worksheet(w);
                        // columName holds the first header cell's column number and numMaxColumn
                        // the largest. For headers in C through F they become 3 and 6, and each
                        // later row reads cells 3 to 6 into table columns 0 to 3.
                        int columName = 0;
                        int numMaxColumn = 0;
                        System.Data.DataTable dt = new System.Data.DataTable(ws.Name);
                        if (!string.IsNullOrWhiteSpace(ExcelSheet) && ws.Name != ExcelSheet)
                            continue;
                        int iNumberRow = 0;
                        foreach (var row in ws.Rows())
                        {
                            if (iNumberRow == 0)
                            {

                                foreach (var cell in row.Cells())
                                {
                                    if (columName == 0)
                                        columName = cell.Address.ColumnNumber;
                                    if (cell.Address.ColumnNumber > numMaxColumn)
                                        numMaxColumn = cell.Address.ColumnNumber;
                                    // Header text becomes the column name. An empty header gets an
                                    // automatic name such as Column1, while a repeated header
                                    // makes Columns.Add throw a DuplicateNameException, which ends
                                    // the import.
                                    dt.Columns.Add(Convert.ToString(cell.Value));
                                }

                            }
                            else
                            {

                                // A blank row is appended first and then filled by position
                                // through the last row index.
                                dt.Rows.Add();
                                int iIndex = 0;
                                // The explicit range from the first to the last header column
                                // keeps each value aligned with its header column, including where
                                // a cell in the middle is empty.
                                foreach (var celds in row.Cells(columName, numMaxColumn))
                                {
                                    dt.Rows[dt.Rows.Count - 1][iIndex] = celds.Value.ToString();
                                    iIndex++;
                                }
                            }

                            iNumberRow++;
                        }


                        ws = null;
                        data.Tables.Add(dt);

                    }

                    wb.Dispose();

                }


                return data;


            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("GetExcelDataXLSX: {0}",ex.Message));
            }
        }

        /// <summary>
        /// Uses the callback passed in rather than the CallBack property and forwards the keys to
        /// the data layer; failures come back with a prefix.
        /// </summary>
        public void DeleteBeforeUpload(CLS_BackgroundCallBack CallBack, List<string> ListKeys)
        {
            try
            {
                PapelTrabajoERPDAL.DeleteBeforeUpload(CallBack, ListKeys);
            }
            catch (Exception ex)
            {

                throw new Exception("DeleteBeforeUpload: " + ex.Message);
            }
        }

        /// <summary>
        /// Removes stored rows of the given type within the date range, numbered below beforeDoc (all
        /// by default), around a new upload.
        /// </summary>
        public void DeleteByDateBeforeUpload(CLS_BackgroundCallBack CallBack, string type, string startDate, string endDate, int beforeDoc = int.MaxValue)
        {
            try
            {
                // Like DeleteBeforeUpload, the callback is taken as an argument, not from the
                // property.
                PapelTrabajoERPDAL.DeleteByDateBeforeUpload(CallBack, type, startDate, endDate, beforeDoc);
            }
            catch (Exception ex)
            {

                throw new Exception("DeleteBeforeUpload: " + ex.Message);
            }
        }

        /// <summary>
        /// Creates the work-paper report definition, or refreshes an existing one. A missing
        /// report, or one with Id 0 or less, starts from a new info with ActualizarPorChk set. An
        /// existing report with ActualizarPorChk false is returned as is and never overwritten.
        /// Otherwise the SQL, type and three optional filters are set and saved, and what Save
        /// returns is passed back.
        /// </summary>
        public int GetOrCreateReportPapelDeTrabajoERP()
        {
            try
            {
                CLS_ReportBAL RptBAL = new CLS_ReportBAL();
                CLS_ReportInfo RptInfo = RptBAL.GetReport("Reporte_PapelesDeTrabajo");
               

                if (RptInfo == null || RptInfo.Id <= 0)
                    RptInfo = new CLS_ReportInfo() { ActualizarPorChk = true };

                if (!RptInfo.ActualizarPorChk)
                    return RptInfo.Id;

                // Because string.Format fills {0} with the data layer's header table name, any
                // literal braces in the script must be doubled or the format call throws.
                string sSQLStatement = string.Format(Properties.Resources.scr_ReportePapelesTrabajo.ToString(), PapelTrabajoERPDAL.HeaderTableName);
                RptInfo.Name = "Reporte_PapelesDeTrabajo";
                RptInfo.Description = "Reporte para obtener papeles de trabajo ERP";
                RptInfo.ReportType = CLS_ReportInfo.eReportType.ExcelData;
                RptInfo.SQLStatement = sSQLStatement;

                // These FilterName values must match the parameter keys that GetDataWorkPaper
                // sends.
                List<CLS_ReportQuestionInfo> Questions = new List<CLS_ReportQuestionInfo>();
                CLS_ReportQuestionInfo RptQuestionInfo = new CLS_ReportQuestionInfo()
                {
                    FilterName = "@FHINICIO",
                    FilterPrompt = "Fecha Inicio",
                    FieldType = "FECHA",
                    CompareOperator = ">=",
                    Obligatorio = false
                };
                Questions.Add(RptQuestionInfo);


                RptQuestionInfo = new CLS_ReportQuestionInfo()
                {
                    FilterName = "@FHFIN",
                    FilterPrompt = "Fecha Fin",
                    FieldType = "FECHA",
                    CompareOperator = "<=",
                    Obligatorio = false
                };
                Questions.Add(RptQuestionInfo);

                RptQuestionInfo = new CLS_ReportQuestionInfo()
                {
                    FilterName = "@ORIGEN",
                    FilterPrompt = "Origen",
                    FieldType = "TEXTO",
                    CompareOperator = "=",
                    Obligatorio = false
                };
                Questions.Add(RptQuestionInfo);
                return RptBAL.Save(RptInfo, Questions);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("GetOrCreateReportPagosERPConciliados : {0}", ex.Message));
            }
        }

        /// <summary>
        /// Runs SP_MOVIMIENTOS directly with no parameters, bypassing the report lookup used
        /// elsewhere.
        /// </summary>
        public DataTable GetMovements()
        {
            try {
                return PapelTrabajoERPDAL.GetDatatableStoreProcedure("SP_MOVIMIENTOS",null);
            }
            catch (Exception ex)
            {
                throw new Exception("GetMovements: " + ex.Message);
            }
        }


        /// <summary>
        /// Same create-or-refresh rule as GetOrCreateReportPapelDeTrabajoERP. The bank-statement
        /// book's header table name is fetched first, even when the method then returns early.
        /// </summary>
        public int GetOrCreateReportConciliacionMovimientosBanco()
        {
            try
            {
                CLS_ReportBAL RptBAL = new CLS_ReportBAL();
                CLS_ReportInfo RptInfo = RptBAL.GetReport(ReporteConciliacionMovimientosBanco);
                CLS_MAESTRA maestra = new CLS_MAESTRA();
                string EstadosCuentaBanco = maestra.GetHeaderTableName("EstadosCuentaBanco");

                if (RptInfo == null || RptInfo.Id <= 0)
                    RptInfo = new CLS_ReportInfo() { ActualizarPorChk = true };

                if (!RptInfo.ActualizarPorChk)
                    return RptInfo.Id;

                // Replace is used instead of string.Format, so braces in this script need no
                // escaping. The two placeholders are swapped for the statement book and work-paper
                // header table names.
                string sSQLStatement = Properties.Resources.scr_ReporteConciliacionMovimientosBancarios.ToString().Replace("<BOOKMOVIMIENTOSEC>", EstadosCuentaBanco);
                sSQLStatement = sSQLStatement.Replace("<BOOKPAPELTRABAJO>", PapelTrabajoERPDAL.HeaderTableName);
                RptInfo.Name = ReporteConciliacionMovimientosBanco;
                RptInfo.Description = "Reporte de Conciliacion de Movimientos Bancarios";
                RptInfo.ReportType = CLS_ReportInfo.eReportType.ExcelData;
                RptInfo.SQLStatement = sSQLStatement;

                List<CLS_ReportQuestionInfo> Questions = new List<CLS_ReportQuestionInfo>();
                CLS_ReportQuestionInfo RptQuestionInfo = new CLS_ReportQuestionInfo()
                {
                    FilterName = "@FHINICIO",
                    FilterPrompt = "Fecha Inicio",
                    FieldType = "FECHA",
                    CompareOperator = ">=",
                    Obligatorio = false
                };
                Questions.Add(RptQuestionInfo);


                RptQuestionInfo = new CLS_ReportQuestionInfo()
                {
                    FilterName = "@FHFIN",
                    FilterPrompt = "Fecha Fin",
                    FieldType = "FECHA",
                    CompareOperator = "<=",
                    Obligatorio = false
                };
                Questions.Add(RptQuestionInfo);

                RptQuestionInfo = new CLS_ReportQuestionInfo()
                {
                    FilterName = "@ORIGEN",
                    FilterPrompt = "Origen",
                    FieldType = "TEXTO",
                    CompareOperator = "=",
                    Obligatorio = false
                };
                // The three filter names match the keys that GetData_ReconciliationMovements sends
                // with this report.
                Questions.Add(RptQuestionInfo);
                return RptBAL.Save(RptInfo, Questions);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("GetOrCreateReportConciliacionMovimientosBanco : {0}", ex.Message));
            }
           
        }

    }
}

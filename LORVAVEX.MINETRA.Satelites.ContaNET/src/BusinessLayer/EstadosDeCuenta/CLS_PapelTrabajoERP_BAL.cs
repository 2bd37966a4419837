/*
 * Maintains an ERP work-paper book and reconciles its payments against bank statement movements.
 * It publishes the book's template of twenty header fields. It also creates or refreshes two saved
 * reports whose SQL comes from resource scripts, and runs them through one data-access object held
 * by the instance. The background entry points report through the CallBack property with
 * SHOWSPLASH, UPDATEDATA and FINISHED events, or an ERROR event, instead of throwing, so CallBack
 * must be set first. Reconciliation imports missing bank movements from an external statement
 * source, then runs its report and links the two result tables. Uploaded spreadsheets are read
 * with SpreadsheetGear, with ClosedXML as the fallback.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Reflection;
using System.IO;
using System.Linq;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta;
using LORVAVEX.PROCNASA.BackgroundTask;
using LORVAVEX.PROCNASA.DataAccess;
using LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties;
using ClosedXML.Excel;
using eFacturas.Cryptography.BusinessLayer;
using SpreadsheetGear;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta
{
    /// <summary>
    /// Public methods wrap failures in a new Exception whose message is a method-name prefix
    /// followed by the inner message. Only that text is carried over, not the original exception
    /// type or stack trace.
    /// </summary>
    public class CLS_PapelTrabajoERP_BAL
    {

        #region *Properties*

        /// <summary>
        /// Stored as the template's Version when GetBookStructure builds the book.
        /// </summary>
        public const string TemplateVersion="1.0.0.1";
        /// <summary>
        /// Serves both as the book's Name and as the template's Description.
        /// </summary>
        public const String BookName = "PapelTrabajoERP";
        /// <summary>
        /// Report name shared by two methods. GetOrCreateReportConciliacionMovimientosBanco saves
        /// the report under it, and GetData_ReconciliationMovements looks it up to get its stored
        /// procedure, so the two must keep using this one constant.
        /// </summary>
        public const String ReporteConciliacionMovimientosBanco = "Reporte_ConciliacionMovimientosBancarios";

        /// <summary>
        /// Created once in the constructor and used by every data call. Its HeaderTableName is also
        /// substituted into both report scripts.
        /// </summary>
        CLS_PapelTrabajoERP_DAL PapelTrabajoERPDAL = null;
        public String ConnectionString { get; set; }
        /// <summary>
        /// Receives progress and result events from GetWorkPaper, GetReport_ReconciliationMovements
        /// and GetData_ReconciliationMovements, each of which dereferences it without a null check.
        /// </summary>
        public CLS_BackgroundCallBack CallBack { get; set; }

        #endregion
        #region *Constructor*

        public CLS_PapelTrabajoERP_BAL()
        {
            PapelTrabajoERPDAL = new CLS_PapelTrabajoERP_DAL();
        }
        #endregion
        #region *Plantilla*


        /// <param name="AssemblyName">ensamblado en donde se encuentra la forma a ejecutar, </param>
        public CLS_BookStructure GetBookStructure(String AssemblyName)
        {

            try
            {
                // The book is marked for module use and published.
                CLS_BookInfo BookInfo= new CLS_BookInfo
                                    {
                                        Name = BookName,
                                        Description="Almacena la Información de Papel de trabajo ERP",
                                        IsForModule=true,
                                        Status= CLS_BookInfo.eStatus.Publicado
                    
                                    };
                // AssemblyName passes through unchanged, and the template's fields come from
                // GetTemplateFields, so any field edit there changes the structure returned here.
                return new CLS_BookStructure(AssemblyName, BookInfo, "Book para Pepeles de Trabajo", new CLS_Template() { Version = TemplateVersion, Description = BookName, Fields = this.GetTemplateFields() });



            }
            catch (Exception Err)
            {
                throw new Exception(String.Format("GetBookStructure: {0}", Err.Message));
            }

        }


        /// <summary>
        /// Builds the twenty header fields, all with SectionType 'E', Coord_X 5 and Width 112.
        /// Coord_Y rises by 25 and TabIndex by 4 per field: Version 5/0, Tipo 30/4, ReferenciaERP
        /// 55/8. The one exception is Marca, which jumps from Referencia's 355/56 to 405/64. Only
        /// Tipo, FechaPago, RFC and Importe are mandatory.
        /// </summary>
        public CLS_Template_Field_Collection GetTemplateFields()
        {


            #region *Header*
            CLS_Template_Field_Collection templateFieldCol = new CLS_Template_Field_Collection();

            #region *Version*
            // Each section below reassigns templateFields to a fresh instance before setting its
            // properties and adding it to the collection.
            CLS_Template_Fields templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "CLAVE";
            templateFields.FieldName = "Version";
            templateFields.Description = "Version";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 5;
            templateFields.Documentation = "Llenar cuando see utiliza el Layout Estándar del papel de Trabajo";
            // Only CLAVE and TEXTO fields in this layout set a Length; the FECHA and NUMERO fields
            // leave it unset.
            templateFields.Length = 5;
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.TabIndex = 0;


            templateFieldCol.Add(templateFields);
            #endregion
            #region *Tipo*
             templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "TEXTO";
            templateFields.FieldName = "Tipo";
            templateFields.Description = "Tipo";
            templateFields.Documentation = "P= Proveedor y C = CLientes";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 30;
            templateFields.Length = 5;
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.isMandatory = true;
            templateFields.TabIndex = 4;


            templateFieldCol.Add(templateFields);

            #endregion
            #region *ReferenciaERP*

            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "CLAVE";
            templateFields.FieldName = "ReferenciaERP";
            templateFields.Description = "Referencia ERP";       
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 55;
            templateFields.Length = 50;
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.TabIndex = 8;


            templateFieldCol.Add(templateFields);


            #endregion
            #region *ClaveAgrupador*

            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "CLAVE";
            templateFields.FieldName = "ClaveAgrupador";
            templateFields.Description = "Clave Agrupador";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 80;
            templateFields.BaseField = 1;
            templateFields.Documentation = "Si no se tiene el monto del banco, esta columna permite agrupar las facturas del pago";
            templateFields.Length = 50;
            templateFields.Width = 112;
            templateFields.TabIndex = 12;



            templateFieldCol.Add(templateFields);


            #endregion
            #region *UUIDFactura*           

                templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "CLAVE";
            // The stored field name is spelled UUDFactura, unlike its Description, so anything
            // reading this column by name must use that spelling.
            templateFields.FieldName = "UUDFactura";
            templateFields.Description = "UUID Factura";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 105;
            templateFields.BaseField = 1;
            templateFields.Length = 50;
            templateFields.Width = 112;
            templateFields.TabIndex = 16;


            templateFieldCol.Add(templateFields);

            #endregion
            #region *FechaFacturacion*

            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "FECHA";
            templateFields.FieldName = "FechaFacturacion";
            templateFields.Description = "Fecha de Facturación";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 130;
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.TabIndex = 20;


            templateFieldCol.Add(templateFields);
            #endregion
            #region *FechaPago*

            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "FECHA";
            templateFields.FieldName = "FechaPago";
            templateFields.Description = "Fecha de Pago";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 155;
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.isMandatory = true;
            templateFields.TabIndex = 24;


            templateFieldCol.Add(templateFields);
            #endregion
            #region *Clave*
            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "CLAVE";
            templateFields.FieldName = "Clave";
            templateFields.Description = "Clave Cliente/proveedor";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 180;
            templateFields.Length = 50;
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.TabIndex = 28;


            templateFieldCol.Add(templateFields);

            #endregion
            #region *RFC*

            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "CLAVE";
            templateFields.FieldName = "RFC";
            templateFields.Description = "RFC";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 205;
            templateFields.Length = 20;
            templateFields.Documentation = "RFC del Cliente o proveedor.";
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.TabIndex = 32;
            // RFC is one of only two CLAVE fields with a fixed Length other than 50; the other is
            // Version with 5.
            templateFields.isMandatory = true;


            templateFieldCol.Add(templateFields);


            #endregion
            #region *Razon Social*

            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "TEXTO";
            templateFields.FieldName = "RazonSocial";
            templateFields.Description = "Razón Social";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 230;
            templateFields.Documentation = "Razón social del Cliente o proveedor.";
            templateFields.Length = 500;
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.TabIndex = 36;


            templateFieldCol.Add(templateFields);


            #endregion
            #region *Concepto*
            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "TEXTO";
            templateFields.FieldName = "Concepto";
            templateFields.Description = "Concepto";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 255;
            templateFields.Length = 500;
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.TabIndex = 40;


            templateFieldCol.Add(templateFields);

            #endregion
            #region *Importe*

            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "NUMERO";
            templateFields.FieldName = "Importe";
            templateFields.Description = "Importe";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 280;
            templateFields.BaseField = 1;
            templateFields.Documentation = "Importe por partidas, se utiliza cuando no se tiene el Monto Pago Banco";
            templateFields.Width = 112;
            templateFields.TabIndex = 44;
            templateFields.isMandatory = true;

            templateFieldCol.Add(templateFields);


            #endregion
            #region *Monto Bancario*

            // MontoPagoBanco and the FechaPagoBanco field after it are optional, unlike Importe
            // and FechaPago.
            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "NUMERO";
            templateFields.FieldName = "MontoPagoBanco";
            templateFields.Description = "Monto del Pago Banco";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 305;
            templateFields.BaseField = 1;            
            templateFields.Documentation = "Monto del pago como se encuentra en el estado de cuenta";
            templateFields.Width = 112;
            templateFields.TabIndex = 48;


            templateFieldCol.Add(templateFields);


            #endregion
            #region *Fecha Pago Banco*

            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "FECHA";
            templateFields.FieldName = "FechaPagoBanco";            
            templateFields.Description = "Fecha de Pago Banco";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 330;
            templateFields.BaseField = 1;            
            templateFields.Documentation = "Fecha de pago como se encuentra en el estado de cuenta";
            templateFields.Width = 112;
            templateFields.TabIndex = 52;


            templateFieldCol.Add(templateFields);


            #endregion
            #region *Referencia*

            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "TEXTO";
            templateFields.FieldName = "Referencia";
            templateFields.Description = "Referencia";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 355;
            templateFields.Length = 50;
            templateFields.Documentation ="Referencia Dalnolio para agilizar la conciliación de los movimientos";
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.TabIndex = 56;


            templateFieldCol.Add(templateFields);


            #endregion
            #region *Marca*

            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "TEXTO";
            templateFields.FieldName = "Marca";
            templateFields.Description = "Marca";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 405;
            templateFields.Length = 50;
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.TabIndex = 64;


            templateFieldCol.Add(templateFields);


            #endregion
            #region *Cuenta Origen Pago*

            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "TEXTO";
            templateFields.FieldName = "CuentaOrigen";
            templateFields.Description = "Numero de Cuenta Origen";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 430;
            templateFields.Length = 50;
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.TabIndex = 68;


            templateFieldCol.Add(templateFields);

            #endregion
            #region *Moneda del Pago*

            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "TEXTO";
            templateFields.FieldName = "MonedaPago";
            templateFields.Description = "Moneda del Pago";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 455;
            templateFields.Length = 50;
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.TabIndex = 72;


            templateFieldCol.Add(templateFields);
            #endregion
            #region *Tipo de Cambio del Pago*

            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            // Typed TEXTO rather than NUMERO, so the exchange rate is kept as text.
            templateFields.FieldType = "TEXTO";
            templateFields.FieldName = "TipoCambioPago";
            templateFields.Description = "Tipo de Cambio";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 480;
            templateFields.Length = 50;
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.TabIndex = 76;


            templateFieldCol.Add(templateFields);


            #endregion
            #region *Prefijo de Marca*

            // This entry follows the exchange-rate field above it, with its own FieldName,
            // Coord_Y and TabIndex.
            templateFields = new CLS_Template_Fields();
            templateFields.SectionType = Char.Parse("E");
            templateFields.FieldType = "TEXTO";
            templateFields.FieldName = "PrefijoMarca";
            templateFields.Description = "Prefijo de Marca";
            templateFields.Coord_X = 5;
            templateFields.Coord_Y = 505;
            templateFields.Length = 50;
            templateFields.BaseField = 1;
            templateFields.Width = 112;
            templateFields.TabIndex = 80;


            templateFieldCol.Add(templateFields);


            #endregion


            #endregion
            // Fields were added in ascending TabIndex order, which is also the order of their
            // Coord_Y values.
            return templateFieldCol;
        }

        #endregion

      

        /// <summary>
        /// Runs GetDataWorkPaper and reports through CallBack: SHOWSPLASH before the query,
        /// UPDATEDATA carrying the table in TableValue, then FINISHED. Any failure becomes an ERROR
        /// event rather than an exception, so callers learn of errors only through the callback.
        /// </summary>
        public void GetWorkPaper(DateTime startDate, DateTime endDate, String Origen)
        {
            try
            {

                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Por favor, espere un momento",
                    MssgDet = "Obteniendo información"
                });       


                System.Data.DataTable table= GetDataWorkPaper(startDate,endDate,Origen);

                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "UPDATEDATA",
                    TableValue = table
            });

                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "FINISHED",
                    MssgGral = "Proceso Finalizado Correctamente"
                });

            }
            catch (Exception ex)
            {
                // Messages from GetDataWorkPaper already begin with "GetWorkPaper: ", so the text
                // sent here carries that prefix twice.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "ERROR",
                    MssgError = "GetWorkPaper: " + ex.Message
                });
            }
        }

        /// <summary>
        /// Runs the stored procedure of the report saved as Reporte_PapelesDeTrabajo, the name
        /// GetOrCreateReportPapelDeTrabajoERP writes. It passes the three parameters that method
        /// declares and returns the procedure's table as is.
        /// </summary>
        public DataTable GetDataWorkPaper(DateTime startDate, DateTime endDate, String Origen)
        {
            try
            {
                System.Data.DataTable table = null;
                CLS_ReportInfo RS = new CLS_ReportBAL().GetReport("Reporte_PapelesDeTrabajo");

                System.Collections.Hashtable hParameters = new System.Collections.Hashtable();
                // Both bounds are written with the time fixed at 00:00:00, so any time of day on
                // either argument is dropped and the end bound is the midnight that starts
                // endDate's day.
                hParameters.Add("@FHINICIO", startDate.ToString("yyyy-MM-dd 00:00:00"));
                hParameters.Add("@FHFIN", endDate.ToString("yyyy-MM-dd 00:00:00"));
                hParameters.Add("@ORIGEN", Origen);

                 table = PapelTrabajoERPDAL.GetDatatableStoreProcedure(RS.StoredProcedure, hParameters);

                return table;
            }
            catch (Exception ex)
            {
                throw new Exception("GetWorkPaper: " + ex.Message);
            }
        }

        /// <summary>
        /// Same event sequence as GetWorkPaper. Here UPDATEDATA carries the whole DataSet, with its
        /// Movimientos relation, in Obj rather than TableValue. GetData_ReconciliationMovements
        /// raises further SHOWSPLASH updates in between.
        /// </summary>
        public void GetReport_ReconciliationMovements(DateTime startDate, DateTime endDate, String Origen)
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Por favor, espere un momento",
                    MssgDet = "Obteniendo información"
                });

                DataSet dataSet = GetData_ReconciliationMovements(startDate, endDate, Origen);

                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "UPDATEDATA",
                    Obj = dataSet
                });

                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "FINISHED",
                    MssgGral = "Proceso Finalizado Correctamente"
                });
            }
            catch (Exception ex)
            {
                // Inner messages already start with "GetData_ReconciliationMovements: ", so the
                // prefix appears twice in this text.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "ERROR",
                    MssgError = "GetData_ReconciliationMovements: " + ex.Message
                });
            }
        }

        /// <summary>
        /// First fills in missing bank movements from the external statement source. Then it runs
        /// the reconciliation report and returns its DataSet with the first two tables related by
        /// Id. Progress goes out as SHOWSPLASH events, so CallBack is needed even when this method
        /// is called directly.
        /// </summary>
        public DataSet GetData_ReconciliationMovements(DateTime startDate, DateTime endDate, String Origen)
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Por favor, espere un momento",
                    MssgDet = "Obteniendo Movimientos Bancarios"
                });

                CLS_ExternalAccountStatements_BAL externalStatements = new CLS_ExternalAccountStatements_BAL();
                CLS_EstadoCuenta_BAL accountStatement = new CLS_EstadoCuenta_BAL();

                // The import step is skipped without error when the external connection string is
                // blank or the connection check fails. The reconciliation report still runs over
                // whatever movements are already stored.
                if (!String.IsNullOrWhiteSpace(externalStatements.ConnectionString) && SqlHelper.VerifyDatabaseConnection(externalStatements.ConnectionString))
                {
                    // Accounts named by the work paper for this range and origin take priority.
                    // The company-wide list below is used only when this query returns null or no
                    // rows.
                    DataTable accounts = PapelTrabajoERPDAL.GetAccountNumbers(startDate, endDate, Origen);

                    if (accounts != null && accounts.Rows.Count > 0)
                    {
                        foreach (DataRow account in accounts.Rows)
                        {
                            String accountNumber = Convert.ToString(account["CuentaOrigen"]);
                            // Maps the CuentaOrigen text to the external source's id; a value of 0
                            // or less means no match, and the account is skipped.
                            int idAccount = externalStatements.GetIdAccountNumbersByCompany(accountNumber);

                            // Movements are fetched only when GetAccount returns 0 or less for the
                            // range; a positive result skips the account.
                            if (idAccount > 0 && accountStatement.GetAccount(accountNumber, startDate, endDate) <= 0)
                            {
                                DataTable moves = externalStatements.GetMoves(idAccount, startDate, endDate);
                                if (moves != null && moves.Rows.Count > 0)
                                {
                                    // ImportData receives the external id as text, not the account
                                    // number.
                                    accountStatement.ImportData(moves, Convert.ToString(idAccount));
                                }
                            }
                        }
                    }
                    else
                    {
                        // Walks every account of the company and shows a counter in the splash
                        // text; with three accounts it shows [1/3], [2/3] and [3/3].
                        DataTable companyAccounts = externalStatements.GetAccountNumbersByCompany();
                        int index = 0;

                        foreach (DataRow account in companyAccounts.Rows)
                        {
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo
                            {
                                StepCustom = "SHOWSPLASH",
                                MssgGral = "Por favor, espere un momento",
                                MssgDet = String.Format("Obteniendo Movimientos Bancarios [{0}/{1}]", index + 1, companyAccounts.Rows.Count)
                            });

                            // Unlike the branch above, GetAccount is consulted first, and the id
                            // comes straight from the row's IDCUENTA, so no lookup by number is
                            // made.
                            if (accountStatement.GetAccount(Convert.ToString(account["NUMEROCUENTA"]), startDate, endDate) <= 0)
                            {
                                int idAccount = Convert.ToInt32(account["IDCUENTA"]);
                                if (idAccount > 0)
                                {
                                    DataTable moves = externalStatements.GetMoves(idAccount, startDate, endDate);
                                    if (moves != null && moves.Rows.Count > 0)
                                    {
                                        accountStatement.ImportData(moves, Convert.ToString(account["IDCUENTA"]));
                                    }
                                }
                            }
                            // Grows for every row, imported or skipped, so the counter tracks
                            // position in the list rather than imports.
                            index++;
                        }
                    }

                    // This fixed account is checked after either branch, under the same
                    // conditions. It is resolved with GetIdAccountNumbers rather than the
                    // by-company lookup used above.
                    String defaultAccount = "0851275219";
                    int idDefaultAccount = externalStatements.GetIdAccountNumbers(defaultAccount);
                    if (idDefaultAccount > 0 && accountStatement.GetAccount(defaultAccount, startDate, endDate) <= 0)
                    {
                        DataTable moves = externalStatements.GetMoves(idDefaultAccount, startDate, endDate);
                        if (moves != null && moves.Rows.Count > 0)
                        {
                            accountStatement.ImportData(moves, Convert.ToString(idDefaultAccount));
                        }
                    }
                }

                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Por favor, espere un momento",
                    MssgDet = "Conciliando Movimientos"
                });

                // Must already have been saved by GetOrCreateReportConciliacionMovimientosBanco.
                // Its procedure gets the same three parameters that method declares, with the same
                // midnight formatting as GetDataWorkPaper.
                CLS_ReportInfo report = new CLS_ReportBAL().GetReport(ReporteConciliacionMovimientosBanco);

                System.Collections.Hashtable hParameters = new System.Collections.Hashtable();
                hParameters.Add("@FHINICIO", startDate.ToString("yyyy-MM-dd 00:00:00"));
                hParameters.Add("@FHFIN", endDate.ToString("yyyy-MM-dd 00:00:00"));
                hParameters.Add("@ORIGEN", Origen);

                DataSet result = PapelTrabajoERPDAL.GetDataSetStoreProcedure(report.StoredProcedure, hParameters);

                // IndexOf gives -1 for a missing column and 0 for one already first, so SetOrdinal
                // runs only when Correcto sits at position 1 or later. At index 3, for example, it
                // moves to 0 and columns 0 to 2 shift right by one. The result needs at least two
                // tables, or Tables[1] throws.
                if (result.Tables[1].Columns.IndexOf("Correcto") > 0)
                {
                    result.Tables[1].Columns["Correcto"].SetOrdinal(0);
                }

                // Links each row of Tables[0] to the rows of Tables[1] with the same Id. With
                // createConstraints false, no key constraints are added, so child rows whose Id
                // has no parent raise no error. Both Id columns must exist and have matching
                // types, or constructing the relation throws.
                DataRelation relation = new DataRelation("Movimientos", result.Tables[0].Columns["Id"], result.Tables[1].Columns["Id"], false);
                result.Relations.Add(relation);

                return result;
            }
            catch (Exception ex)
            {
                throw new Exception("GetData_ReconciliationMovements: " + ex.Message);
            }
        }

        /// <summary>
        /// Returns whatever the data layer holds for the UUID; only errors are reshaped, with a
        /// GetXML prefix.
        /// </summary>
        public String GetXML(String UUID)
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
        /// Reads an uploaded spreadsheet into a DataSet, optionally limited to one sheet. Any
        /// failure in the SpreadsheetGear reader falls through to the ClosedXML reader, and the
        /// caller sees only the second reader's message. The two readers shape results differently,
        /// so table and DataSet names depend on which one succeeded.
        /// </summary>
        public DataSet GetExcelDataSet(String FileName, String ExcelSheet="")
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
                throw new Exception(String.Format("GetExcelDataSet: {0}", ex.Message));
            }
        }
        /// <summary>
        /// With a sheet name, returns a one-table DataSet built from that sheet's used range
        /// without column types. Without one, it returns SpreadsheetGear's DataSet for the whole
        /// workbook, using the same flag.
        /// </summary>
        private DataSet GetExcelData(String FileName, String ExcelSheet = "")
        {
            IWorkbook ExcelObj = null;
            try
            {
                ExcelObj = Factory.GetWorkbook(FileName);
                if (!String.IsNullOrWhiteSpace(ExcelSheet))
                {
                     ExcelObj.GetDataSet(SpreadsheetGear.Data.GetDataFlags.NoColumnTypes);



                    IWorksheet worksheet = ExcelObj.Worksheets[ExcelSheet];

                    DataTable dtData = worksheet.UsedRange.GetDataTable(SpreadsheetGear.Data.GetDataFlags.NoColumnTypes);
                    dtData.TableName = worksheet.Name;
                    DataSet ds = new DataSet()
                    {
                        Tables = { dtData }
                    };



                    // Overrides the worksheet name set above, so the single table is named exactly
                    // as the ExcelSheet argument was passed.
                    ds.Tables[0].TableName = ExcelSheet;
                    return ds;
                }
                else
                {

                    return ExcelObj.GetDataSet(SpreadsheetGear.Data.GetDataFlags.NoColumnTypes); ;
                }
            }
            catch (Exception ex)
            {
                ExcelObj = null;
                // Only the message text is rethrown. GetExcelDataSet treats any exception from
                // here as the signal to try ClosedXML.
                throw new Exception(ex.Message);
            }
        }  
        /// <summary>
        /// Reads the workbook with ClosedXML into a DataSet named after the file name without its
        /// folder. Each selected sheet becomes a table named after the sheet. The first row that
        /// Rows() yields supplies the column names, and every later row is copied cell by cell as
        /// text. A blank ExcelSheet selects every sheet; otherwise only exact name matches are
        /// read, so an unmatched name yields an empty DataSet.
        /// </summary>
        private  DataSet GetExcelDataXLSX(String FileName, String ExcelSheet = "")
        {


            try
            {

                DataSet dtExcel = null;
                using (XLWorkbook clExcel = new XLWorkbook(FileName, XLEventTracking.Disabled))
                {
                    int iNumSheets = clExcel.Worksheets.Count();

                    dtExcel = new DataSet(Path.GetFileName(FileName));

                    // ClosedXML numbers worksheets from 1, so the loop runs from 1 through the
                    // count.
                    for (int i = 1; i <= iNumSheets; i++)
                    {
                        var clWorkSheet = clExcel.Worksheet(i);
                        int colfrom = 0;
                        int lastCol = 0;

                        System.Data.DataTable hoja = new System.Data.DataTable(clWorkSheet.Name);
                        if (String.IsNullOrWhiteSpace(ExcelSheet) || clWorkSheet.Name == ExcelSheet)
                        { 
                            int rowId = 0;
                            foreach (var row in clWorkSheet.Rows())
                            {
                                if (rowId == 0)
                                {
                                    foreach (var cell in row.Cells())
                                    {
                                        // colfrom is the column of the first header cell and
                                        // lastCol the highest one. Headers in B, C and D give
                                        // colfrom 2 and lastCol 4, so every data row is read from
                                        // column 2 to 4 into table positions 0 to 2.
                                        if (colfrom == 0)
                                        {
                                            colfrom = cell.Address.ColumnNumber;
                                        }

                                        if (cell.Address.ColumnNumber > lastCol)
                                        {
                                            lastCol = cell.Address.ColumnNumber;

                                        }

                                        // Duplicate header texts make Columns.Add throw, because
                                        // column names must be unique within a table; an empty
                                        // header text gets an automatic name.
                                        hoja.Columns.Add(Convert.ToString(cell.Value));
                                    }
                                }
                                else
                                {

                                    // An empty row is appended first and then filled by position.
                                    // Cells outside colfrom to lastCol are never read.
                                    hoja.Rows.Add();
                                    {
                                        int i2 = 0;
                                        foreach (var cell in row.Cells(colfrom, lastCol))
                                        {
                                            // Every value is stored through ToString, so numbers
                                            // and dates arrive as their string form.
                                            hoja.Rows[hoja.Rows.Count - 1][i2] = cell.Value.ToString();
                                            i2++;
                                        }
                                    }
                                }
                                rowId++;
                            }

                            clWorkSheet = null;
                            // Only selected sheets reach the DataSet; tables built for other
                            // sheets are dropped.
                            dtExcel.Tables.Add(hoja);

                        }


                    }

                    clExcel.Dispose();
                }



                return dtExcel;
            }
            catch (Exception ee)
            {
                throw new Exception(String.Format("GetExcelDataXLSX: {0}", ee.Message));
            }
        }

        /// <summary>
        /// Hands the keys to the data layer for deletion ahead of an upload. The CallBack parameter
        /// hides the property of the same name, so the data layer gets the argument, not
        /// this.CallBack.
        /// </summary>
        public  void DeleteBeforeUpload(CLS_BackgroundCallBack CallBack, List<String> ListKeys)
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
        /// Deletes by type and date range, of the records numbered below beforeDoc (all by default),
        /// around an upload. The dates are passed through as strings without parsing.
        /// </summary>
        public void DeleteByDateBeforeUpload(CLS_BackgroundCallBack CallBack, String type, String startDate, String endDate, int beforeDoc = int.MaxValue)
        {
            // Errors carry the same "DeleteBeforeUpload" prefix as the key-based delete, so the
            // message alone does not show which method failed. Here too, the CallBack argument
            // hides the property.
            try
            {
                PapelTrabajoERPDAL.DeleteByDateBeforeUpload(CallBack, type, startDate, endDate, beforeDoc);
            }
            catch (Exception ex)
            {
                throw new Exception("DeleteBeforeUpload: " + ex.Message);
            }
        }


        /// <summary>
        /// Returns the id of the work-paper report, saving it when needed. A null lookup or an id
        /// of 0 or less starts a new report flagged ActualizarPorChk, which is then built and
        /// saved. An existing report with the flag false is returned untouched. An existing one
        /// with the flag true is rebuilt from the current script and saved again through the same
        /// info object.
        /// </summary>
        public int GetOrCreateReportPapelDeTrabajoERP()
        {
            try
            {
                //*Instanciamos Salidas*
                CLS_ReportBAL Report = new CLS_ReportBAL();
                //*Salida*S*P*

              String nameSP = "Reporte_PapelesDeTrabajo";
                // Same name that GetDataWorkPaper looks up, so that method depends on this one
                // having run.
                CLS_ReportInfo ReportInfo = Report.GetReport(nameSP);
                //*Si la salida es null o 0 se creará la salida e en true
          
                if (ReportInfo == null || ReportInfo.Id <= 0)
                {
                    ReportInfo = new CLS_ReportInfo { ActualizarPorChk = true };
                }

                if (!ReportInfo.ActualizarPorChk)//**si es falso regresamos el ID, no se creará de nuevo
                { return ReportInfo.Id; }
                //query
              String  Query = String.Format(Resources.scr_ReportePapelesTrabajo.ToString(), PapelTrabajoERPDAL.HeaderTableName);
                // The query above comes from string.Format with HeaderTableName in place of {0},
                // so any literal brace in the resource script must be doubled, or Format throws.
                ReportInfo.Name = nameSP;
                ReportInfo.Description = "Reporte para obtener papeles de trabajo ERP";
                ReportInfo.ReportType = CLS_ReportInfo.eReportType.Existente;
                ReportInfo.SQLStatement = Query;

                System.Collections.Generic.List<CLS_ReportQuestionInfo> ReportParameters = new System.Collections.Generic.List<CLS_ReportQuestionInfo>();
                // These filters match by name the hashtable keys GetDataWorkPaper passes. None is
                // mandatory: @FHINICIO compares with >=, @FHFIN with <= and @ORIGEN with =.
                CLS_ReportQuestionInfo ReportQuestion = new CLS_ReportQuestionInfo { FilterName = "@FHINICIO", FilterPrompt = "Fecha Inicio", FieldType = "FECHA", CompareOperator = ">=", Obligatorio = false };
                ReportParameters.Add(ReportQuestion);
                ReportQuestion = new CLS_ReportQuestionInfo { FilterName = "@FHFIN", FilterPrompt = "Fecha Fin", FieldType = "FECHA", CompareOperator = "<=", Obligatorio = false };
                ReportParameters.Add(ReportQuestion);
                ReportQuestion = new CLS_ReportQuestionInfo { FilterName = "@ORIGEN", FilterPrompt = "Origen", FieldType = "TEXTO", CompareOperator = "=", Obligatorio = false };
                ReportParameters.Add(ReportQuestion);

         

                return Report.Save(ReportInfo, ReportParameters);
            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("GetOrCreateReportPagosERPConciliados : {0}",ex.Message));
            }
        }

        public DataTable GetMovements()
        {
            try
            {
                // The stored procedure runs with null in place of a parameter table.
                return PapelTrabajoERPDAL.GetDatatableStoreProcedure("SP_MOVIMIENTOS", null);
            }
            catch (Exception ex)
            {
                throw new Exception("GetMovements: " + ex.Message);
            }
        }

        /// <summary>
        /// Follows the same get-or-create rule as GetOrCreateReportPapelDeTrabajoERP, for the
        /// report that GetData_ReconciliationMovements runs.
        /// </summary>
        public int GetOrCreateReportConciliacionMovimientosBanco()
        {
            try
            {
                CLS_ReportBAL Report = new CLS_ReportBAL();
                CLS_ReportInfo ReportInfo = Report.GetReport(ReporteConciliacionMovimientosBanco);
                // Resolves the header table of the EstadosCuentaBanco book; this lookup runs even
                // when an existing report is returned unchanged below.
                String bankMovementsTable = new CLS_MAESTRA().GetHeaderTableName("EstadosCuentaBanco");

                if (ReportInfo == null || ReportInfo.Id <= 0)
                {
                    ReportInfo = new CLS_ReportInfo { ActualizarPorChk = true };
                }

                if (!ReportInfo.ActualizarPorChk)
                { return ReportInfo.Id; }

                // Placeholders are swapped with Replace, not string.Format, so braces in this
                // script need no escaping. Every occurrence of <BOOKMOVIMIENTOSEC> gets the bank
                // statement table, and every <BOOKPAPELTRABAJO> gets this book's header table.
                String Query = Resources.scr_ReporteConciliacionMovimientosBancarios.ToString().Replace("<BOOKMOVIMIENTOSEC>", bankMovementsTable);
                Query = Query.Replace("<BOOKPAPELTRABAJO>", PapelTrabajoERPDAL.HeaderTableName);
                ReportInfo.Name = ReporteConciliacionMovimientosBanco;
                ReportInfo.Description = "Reporte de Conciliacion de Movimientos Bancarios";
                ReportInfo.ReportType = CLS_ReportInfo.eReportType.Existente;
                ReportInfo.SQLStatement = Query;

                System.Collections.Generic.List<CLS_ReportQuestionInfo> ReportParameters = new System.Collections.Generic.List<CLS_ReportQuestionInfo>();
                // Declares the same three optional filters as the work-paper report, matching the
                // keys GetData_ReconciliationMovements passes.
                CLS_ReportQuestionInfo ReportQuestion = new CLS_ReportQuestionInfo { FilterName = "@FHINICIO", FilterPrompt = "Fecha Inicio", FieldType = "FECHA", CompareOperator = ">=", Obligatorio = false };
                ReportParameters.Add(ReportQuestion);
                ReportQuestion = new CLS_ReportQuestionInfo { FilterName = "@FHFIN", FilterPrompt = "Fecha Fin", FieldType = "FECHA", CompareOperator = "<=", Obligatorio = false };
                ReportParameters.Add(ReportQuestion);
                ReportQuestion = new CLS_ReportQuestionInfo { FilterName = "@ORIGEN", FilterPrompt = "Origen", FieldType = "TEXTO", CompareOperator = "=", Obligatorio = false };
                ReportParameters.Add(ReportQuestion);

                return Report.Save(ReportInfo, ReportParameters);
            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("GetOrCreateReportConciliacionMovimientosBanco : {0}", ex.Message));
            }
        }


    }
}

/*
 * Installs SQL Server stored procedures and scalar functions in the database named by
 * ConnectionString, and registers SQL-type report definitions that call those procedures. Before
 * each object is installed, verifyIfStoredExists decides what happens. ContaNET procedures and the
 * functions are re-applied on every call, with CREATE switched to ALTER. Interface procedures and
 * the comprobantes procedure are created only when missing. Procedure text comes from resource
 * templates whose _$...$_ placeholders are filled with table names and book ids from CLS_MAESTRA
 * and values from the general configuration. Each report method upserts its report by a fixed name
 * and builds month and year questions, so those procedures must be installed before the reports
 * can run.
 */
using System;
using System.Collections.Generic;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects;
using LORVAVEX.PROCNASA.DataAccess;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer;
using static LORVAVEX.PROCNASA.GLOBAL;
using System.Text;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.Interfaces.LORVAVEX_PELRETIA;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer
{
	/// <summary>
	/// Holds no state besides ConnectionString. Every method builds its own helper objects
	/// (CLS_MAESTRA, CLS_ReportBAL, CLS_HELP and others) each time it runs, so nothing is cached
	/// between calls and the methods can be called in any order. The reports can only run after the
	/// procedures they EXEC have been installed.
	/// </summary>
	public class CLS_Reports_BAL
	{
		#region Propiedades

		/// <summary>
		/// Used by every SqlHelper call in this class and passed explicitly to the two
		/// CLS_CargarFacturas_DAL installers. CLS_MAESTRA, CLS_ReportBAL, CLS_HELP,
		/// CLS_AccesoPolizasFacturas_BAL and the configuration BAL are all constructed without it.
		/// Setting it to another database therefore redirects only those SqlHelper calls and the
		/// two explicit installers, not the lookups, report saves or help inserts.
		/// </summary>
		public string ConnectionString { get; set; }

		#endregion

		#region Constructor

		public CLS_Reports_BAL()
		{
            // The value is read once, at construction. Reassigning CONFIG.SystemConnectionString
            // later does not change an instance that already exists, because the property keeps
            // its own reference to the string it got here.
            this.ConnectionString = CONFIG.SystemConnectionString;
        }

        #endregion

        #region Metodos

        /// <summary>
        /// Returns true when any object of this name exists in sysobjects, whether procedure,
        /// function or table, and of any schema. A same-named object of another kind would make
        /// callers issue ALTER PROCEDURE or skip creation.
        /// </summary>
        public bool verifyIfStoredExists(string StoredName)
        {
            // Any failure from SqlHelper, such as a bad connection string or a timeout, is caught
            // below. Callers that check for an object therefore see a plain Exception rather than
            // the provider's own exception type.
            try
            {
                // The lookup compares only the name column, using the database collation. Under a
                // case-insensitive collation, a call with "sp_X" finds an object created as
                // "SP_X", and the reverse also holds.
                var SQLVerificaSP = new StringBuilder();

                // Quotes are doubled so a name containing an apostrophe stays a valid string
                // literal. A null name is checked as an empty name.
                SQLVerificaSP.AppendLine("IF EXISTS (SELECT * FROM sysobjects WHERE name='" + (StoredName ?? string.Empty).Replace("'", "''") + "') BEGIN");
                // The IF/ELSE batch yields one row with one int column whichever branch runs.
                // ExecuteScalar reads the first column of the first row, so the result is always 1
                // or 0.
                SQLVerificaSP.AppendLine("SELECT 1");
                SQLVerificaSP.AppendLine("END");
                SQLVerificaSP.AppendLine("ELSE BEGIN");
                SQLVerificaSP.AppendLine("SELECT 0");
                SQLVerificaSP.AppendLine("END");

                // The batch always selects exactly 1 or 0, so Convert.ToBoolean gets an int and
                // never null.
                return Convert.ToBoolean(SqlHelper.ExecuteScalar(SQLVerificaSP.ToString(), this.ConnectionString));
            }
            catch (Exception ex)
            {
                // Rethrowing as a bare Exception keeps only the message and drops the inner
                // exception and stack.
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Runs a fixed sequence of install steps. Each step loads a resource, fills its table-name
        /// placeholders when it has any, switches CREATE to ALTER if the name exists, and executes
        /// the result. Four more procedures are then installed through helper classes. No
        /// transaction wraps the sequence, so when one step throws, the steps before it stay
        /// applied and the steps after it are skipped.
        /// </summary>
        public void VerifyDefaultProcedures()
        {
            try
            {
                // Maestra resolves logical keys such as "ContaNET_CatalogoSAT" to the physical
                // table names placed into the templates. Only the last three resource steps need
                // it.
                CLS_MAESTRA Maestra = new CLS_MAESTRA();
                
                String SQLCode = "";

                // SQLCode is reassigned from a resource at the start of every step, so no text
                // carries over from one step to the next.
                SQLCode = Properties.Resources.SP_ContaNET_Auditoria_VsAuditaNET;

                // The name passed here has to match the procedure name written inside the
                // resource. If the two differ, the check looks at a different object and the wrong
                // CREATE or ALTER is sent.
                if (verifyIfStoredExists("SP_ContaNET_Auditoria_VsAuditaNET"))
                {
                    // Plain text swap of the first and any later "CREATE PROCEDURE" in the
                    // resource. It is case-sensitive, so a resource written with different casing
                    // or spacing would try CREATE again and fail on an existing procedure.
                    SQLCode = SQLCode.Replace("CREATE PROCEDURE", "ALTER PROCEDURE");
                }

                // These ContaNET procedures are re-applied on every call, unlike the PELRETIA ones,
                // which are only created once.
                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);

                // This step follows the same pattern as the previous one. The _N procedure is the
                // one used by the report registered in
                // getCreateReportContaNETAuditoriaContaNETVsAuditaNET_N_ContaNET.
                SQLCode = Properties.Resources.SP_ContaNET_Auditoria_ContaNETVsAuditaNET_N;

                if (verifyIfStoredExists("SP_ContaNET_Auditoria_ContaNETVsAuditaNET_N"))
                {
                    SQLCode = SQLCode.Replace("CREATE PROCEDURE", "ALTER PROCEDURE");
                }

                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);

                // This resource has no placeholders. Apart from the CREATE/ALTER swap, it is
                // executed exactly as stored.
                SQLCode = Properties.Resources.SP_ContaNET_getPolizabyNumUnIdenPol;

                if (verifyIfStoredExists("SP_ContaNET_getPolizabyNumUnIdenPol"))
                {
                    SQLCode = SQLCode.Replace("CREATE PROCEDURE", "ALTER PROCEDURE");
                }

                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);

                // The detail and summary resources are two independent procedures with no
                // placeholders. The detail one is installed first, but neither step reads anything
                // produced by the other.
                SQLCode = Properties.Resources.SP_Historico_Facturas_NoContabilizadas_Detalles;

                if (verifyIfStoredExists("SP_Historico_Facturas_NoContabilizadas_Detalles"))
                {
                    SQLCode = SQLCode.Replace("CREATE PROCEDURE", "ALTER PROCEDURE");
                }

                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);

                // The summary procedure is handled like the detail procedure above: check
                // existence, swap the keyword if needed, execute.
                SQLCode = Properties.Resources.SP_Historico_Facturas_NoContabilizadas_Resumen;

                if (verifyIfStoredExists("SP_Historico_Facturas_NoContabilizadas_Resumen"))
                {
                    SQLCode = SQLCode.Replace("CREATE PROCEDURE", "ALTER PROCEDURE");
                }

                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);

                // Trim is called on the returned name. A null result from GetHeaderTableName
                // raises a NullReferenceException, which the catch below turns into a message
                // prefixed with "VerifyDefaultProcedures".
                string CatalogoTableName = Maestra.GetHeaderTableName("ContaNET_CatalogoSAT");
                SQLCode = Properties.Resources.sp_ContaNET_ContabilidadElectronicaCatalogo;
                // Table names come from the master table by logical key and are substituted as raw
                // text into the SQL template, so they must already be valid SQL identifiers.
                SQLCode = SQLCode.Replace("_$CATALOGOCONTANET$_", CatalogoTableName.Trim());

                // The existence check runs after the table name is substituted. The order of these
                // two changes does not matter, because they replace different text.
                if (verifyIfStoredExists("sp_ContaNET_ContabilidadElectronicaCatalogo"))
                {
                    SQLCode = SQLCode.Replace("CREATE PROCEDURE", "ALTER PROCEDURE");
                }

                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);


                // Resolved the same way as the catalogo table. The balanza template then receives
                // both names, its own and the catalogo name from the earlier step.
                string BalanzaTableName = Maestra.GetHeaderTableName("ContaNET_BalanzaSAT");
                SQLCode = Properties.Resources.sp_ContaNET_ContabilidadElectronicaBalanza;
                SQLCode = SQLCode.Replace("_$BALANZACONTANET$_", BalanzaTableName.Trim());
                // The balanza template also refers to the catalogo table, so both placeholders are
                // filled. CatalogoTableName is reused from the step above, which makes this step
                // depend on running after it.
                SQLCode = SQLCode.Replace("_$CATALOGOCONTANET$_", CatalogoTableName.Trim());

                if (verifyIfStoredExists("sp_ContaNET_ContabilidadElectronicaBalanza"))
                {
                    SQLCode = SQLCode.Replace("CREATE PROCEDURE", "ALTER PROCEDURE");
                }

                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);

                // The polizas template has a single table placeholder, so only the polizas name is
                // resolved for this step.
                string PolizasTableName = Maestra.GetHeaderTableName("ContaNET_NewPolizasSAT");
                SQLCode = Properties.Resources.sp_ContaNET_ContabilidadElectronicaPolizas;
                SQLCode = SQLCode.Replace("_$POLIZASCONTANET$_", PolizasTableName.Trim());

                if (verifyIfStoredExists("sp_ContaNET_ContabilidadElectronicaPolizas"))
                {
                    SQLCode = SQLCode.Replace("CREATE PROCEDURE", "ALTER PROCEDURE");
                }

                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);

                // These helper procedures are installed by their own classes after the
                // resource-based procedures. Any failure in them is wrapped by the catch below
                // together with the rest.
                CLS_CargarFacturas_DAL CargaFacturas = new CLS_CargarFacturas_DAL();
                // Both calls receive this instance's ConnectionString, so they install into the
                // same database as the resource-based procedures above.
                CargaFacturas.CreateSP_ContaNet_GetPolizasAnioMes(this.ConnectionString);
                CargaFacturas.CreateSP_ContaNet_GetPolizasUUID(this.ConnectionString);
                // These two calls take no connection string from this class, so whichever database
                // CLS_AccesoPolizasFacturas_BAL uses on its own receives them.
                CLS_AccesoPolizasFacturas_BAL AccesoPoliza = new CLS_AccesoPolizasFacturas_BAL();
                AccesoPoliza.CreateSP_ContaNet_GetPolizas();
                AccesoPoliza.CreateSP_ContaNET_Get_Polizas_Facturas();
            }
            catch (Exception ex)
            {
                // The original exception type and stack trace are discarded. Only the message
                // survives, prefixed with the method name.
                throw new Exception(string.Format("VerifyDefaultProcedures: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Installs the interface procedures without a try/catch, so any exception reaches the
        /// caller with its original type and stack. Configuration, table names and book ids are all
        /// read before any SQL runs. Every template is then filled completely before its existence
        /// check, and the filled text is discarded when the procedure already exists. Ten templates
        /// are handled, one of them only when Nomina is 1.
        /// </summary>
        public void VerifyDefaultProceduresPELRETIA()
        {
            //Variables
            CLS_MAESTRA Maestra = new CLS_MAESTRA();
            // The configuration is loaded once, and the same object supplies CompanyRFC, the
            // server and database fields, Nomina and NominaPelretiaCompanyKey for every template.
            // CompanyRFC is trimmed in all but one step, so a null RFC stops this method at the
            // first template.
            CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_BAL = new CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_BAL.GetEntityObject();
            // This server and database reference is built once and substituted into every PELRETIA
            // template below. If it is empty, each template gets an empty _$SERVERANDDATABASE$_.
            string ServerAndDataBaseParam = BuildParamServerPELRETIA(GeneralConfigLORVAVEX_PELRETIA_Info);
            // All six names and book ids are resolved up front, including the AuxFolios table,
            // which is only used when Nomina is 1. A failing lookup therefore stops the method
            // before any procedure is created.
            string CatalogoTableName = Maestra.GetHeaderTableName("ContaNET_CatalogoSAT");
            int CatalogoTableId = Maestra.GetBookIdbyTableName(CatalogoTableName);
            string BalanzaTableName = Maestra.GetHeaderTableName("ContaNET_BalanzaSAT");
            int BalanzaTableId = Maestra.GetBookIdbyTableName(BalanzaTableName);
            string PolizasTableName = Maestra.GetHeaderTableName("ContaNET_NewPolizasSAT");
            int PolizasTableId = Maestra.GetBookIdbyTableName(PolizasTableName);
            string AuxFoliosTableName = Maestra.GetHeaderTableName("ContaNET_AuxFolios");
            int AuxFoliosTableId = Maestra.GetBookIdbyTableName(AuxFoliosTableName);
            string AuxCuentasTableName = Maestra.GetHeaderTableName("AuxiliarDeCuentas");
            int AuxCuentasTableId = Maestra.GetBookIdbyTableName(AuxCuentasTableName);
            // The leftover-UUID table feeds two templates: GetUUIDsSinAsignar receives its name
            // and id, and AuditaNETvsContaNET receives only its name.
            string UUIDsSobranTableName = Maestra.GetHeaderTableName("ContanetGARMETRA_UUIDsSob");
            int UUIDsSobranTableId = Maestra.GetBookIdbyTableName(UUIDsSobranTableName);
            // Each template below fills _$RFC$_ first, straight off the resource string.
            // String.Replace with two strings is ordinal and replaces every occurrence, so
            // placeholders must appear in the resources with exactly this spelling and casing.
            String SQLCode = "";

            //----------------------------------------------------------------
            SQLCode = Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaCatalogo.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            // The server reference is trimmed as a whole. Spaces inside the brackets that
            // BuildParamServerPELRETIA adds are kept.
            SQLCode = SQLCode.Replace("_$SERVERANDDATABASE$_", ServerAndDataBaseParam.Trim());
            SQLCode = SQLCode.Replace("_$CATALOGOCONTANET$_", CatalogoTableName.Trim());
            // The name placeholder has "$_" right after CONTANET, so it is not a prefix of the id
            // placeholder. The two Replace calls therefore cannot clobber each other, and their
            // order does not matter. For example, table id 57 turns _$CATALOGOCONTANETID$_ into
            // 57.
            SQLCode = SQLCode.Replace("_$CATALOGOCONTANETID$_", CatalogoTableId.ToString().Trim());

            // PELRETIA procedures are created only when missing and are never altered. Changes to
            // their resources, RFC or table names do not reach an existing database until the
            // procedure is dropped.
            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaCatalogo"))
            {
                // The text reaches the server only when the procedure is missing. The created
                // procedure has the RFC, server reference and table names of that moment written
                // into it.
                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);
            }
            //----------------------------------------------------------------

            //----------------------------------------------------------------
            SQLCode = Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaBalanza.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            SQLCode = SQLCode.Replace("_$SERVERANDDATABASE$_", ServerAndDataBaseParam.Trim());
            SQLCode = SQLCode.Replace("_$BALANZACONTANET$_", BalanzaTableName.Trim());
            SQLCode = SQLCode.Replace("_$BALANZACONTANETID$_", BalanzaTableId.ToString().Trim());

            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaBalanza"))
            {
                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);
            }
            //----------------------------------------------------------------

            //----------------------------------------------------------------
            SQLCode = Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaBalanza_PRESENTACION_GARMETRA_RESORTS.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            SQLCode = SQLCode.Replace("_$SERVERANDDATABASE$_", ServerAndDataBaseParam.Trim());
            SQLCode = SQLCode.Replace("_$BALANZACONTANET$_", BalanzaTableName.Trim());
            SQLCode = SQLCode.Replace("_$BALANZACONTANETID$_", BalanzaTableId.ToString().Trim());

            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaBalanza_PRESENTACION_GARMETRA_RESORTS"))
            {
                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);
            }
            //----------------------------------------------------------------

            //----------------------------------------------------------------
            /* SP que se encarga de actualizar en ContaNET un Auxiliar de Polizas y sus UUID de LorvavexXP NOMINAS */
            if (GeneralConfigLORVAVEX_PELRETIA_Info.Nomina == 1)
            {
                // The payroll reference is built only when Nomina is 1. The main reference still
                // fills _$SERVERANDDATABASE$_, and the payroll one fills
                // _$SERVERANDDATABASENOMINA$_.
                string ServerAndDataBaseParamNomina = BuildParamServerPELRETIA(GeneralConfigLORVAVEX_PELRETIA_Info, true);
                // This template receives two server references: the main one in
                // _$SERVERANDDATABASE$_ and the payroll one in _$SERVERANDDATABASENOMINA$_, along
                // with the payroll company key.
                SQLCode = Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaAuxFolios.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
                SQLCode = SQLCode.Replace("_$SERVERANDDATABASE$_", ServerAndDataBaseParam.Trim());
                // NominaPelretiaCompanyKey is Trimmed, so it must be non-null whenever Nomina is 1.
                SQLCode = SQLCode.Replace("_$COMPANYKEYNOMINA$_", GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaCompanyKey.Trim());
                // _$SERVERANDDATABASE$_ is followed by "$_" rather than "NOMINA", so it does not
                // match inside _$SERVERANDDATABASENOMINA$_. Replacing the main reference first
                // therefore leaves the payroll placeholder intact for this line.
                SQLCode = SQLCode.Replace("_$SERVERANDDATABASENOMINA$_", ServerAndDataBaseParamNomina.Trim());

                SQLCode = SQLCode.Replace("_$AUXFOLIOSCONTANET$_", AuxFoliosTableName.Trim());
                SQLCode = SQLCode.Replace("_$AUXFOLIOSCONTANETID$_", AuxFoliosTableId.ToString().Trim());

                if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaAuxFolios"))
                {
                    SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);
                }
            }
            //----------------------------------------------------------------

            //----------------------------------------------------------------
            SQLCode = Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaBalanza_Afectables.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            SQLCode = SQLCode.Replace("_$SERVERANDDATABASE$_", ServerAndDataBaseParam.Trim());
            SQLCode = SQLCode.Replace("_$BALANZACONTANET$_", BalanzaTableName.Trim());
            SQLCode = SQLCode.Replace("_$BALANZACONTANETID$_", BalanzaTableId.ToString().Trim());

            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaBalanza_Afectables"))
            {
                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);
            }
            //----------------------------------------------------------------

            
            //----------------------------------------------------------------
            SQLCode = Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaCatalogoCtasEnBalanza.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            SQLCode = SQLCode.Replace("_$SERVERANDDATABASE$_", ServerAndDataBaseParam.Trim());
            SQLCode = SQLCode.Replace("_$CATALOGOCONTANET$_", CatalogoTableName.Trim());
            SQLCode = SQLCode.Replace("_$CATALOGOCONTANETID$_", CatalogoTableId.ToString().Trim());
            SQLCode = SQLCode.Replace("_$BALANZACONTANET$_", BalanzaTableName.Trim());

            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaCatalogoCtasEnBalanza"))
            {
                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);
            }
            //----------------------------------------------------------------

            //----------------------------------------------------------------
            SQLCode = Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaPolizas.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            SQLCode = SQLCode.Replace("_$SERVERANDDATABASE$_", ServerAndDataBaseParam.Trim());
            SQLCode = SQLCode.Replace("_$POLIZASCONTANET$_", PolizasTableName.Trim());
            SQLCode = SQLCode.Replace("_$POLIZASCONTANETID$_", PolizasTableId.ToString().Trim());

            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaPolizas"))
            {
                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);
            }
            //----------------------------------------------------------------

            //----------------------------------------------------------------
            SQLCode = Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaGetUUIDsSinAsignar.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            SQLCode = SQLCode.Replace("_$SERVERANDDATABASE$_", ServerAndDataBaseParam.Trim());
            SQLCode = SQLCode.Replace("_$UUIDSSINASIGNARCONTANET$_", UUIDsSobranTableName.Trim());
            SQLCode = SQLCode.Replace("_$UUIDSSINASIGNARCONTANETID$_", UUIDsSobranTableId.ToString().Trim());
            // This template references both the leftover-UUID table and the polizas table, so both
            // placeholders must be replaced before execution.
            SQLCode = SQLCode.Replace("_$POLIZASCONTANET$_", PolizasTableName.Trim());
            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaGetUUIDsSinAsignar"))
            {
                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);
            }
            //----------------------------------------------------------------

            //----------------------------------------------------------------
            SQLCode = Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaAuxCuentas.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            SQLCode = SQLCode.Replace("_$SERVERANDDATABASE$_", ServerAndDataBaseParam.Trim());
            SQLCode = SQLCode.Replace("_$AUXCUENTASCONTANET$_", AuxCuentasTableName.Trim());
            SQLCode = SQLCode.Replace("_$AUXCUENTASCONTANETID$_", AuxCuentasTableId.ToString().Trim());

            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaAuxCuentas"))
            {
                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);
            }
            //----------------------------------------------------------------

            //----------------------------------------------------------------
            SQLCode = Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaAuditaNETvsContaNET.Replace("_$UUIDSSINASIGNARCONTANET$_", UUIDsSobranTableName.Trim());
            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaAuditaNETvsContaNET"))
            {
                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);
            }
            //----------------------------------------------------------------
        }

        /// <summary>
        /// Create-only: an existing SP_RPT_REPORTECOMPROBANTES_GMAESTRASAT_2EXCEL is left untouched
        /// even if the resource has changed.
        /// </summary>
        public void VerifyDefaultProceduresRepComprobantesgMaestra()
        {
            // No configuration or CLS_MAESTRA lookup is made here. The method needs only
            // ConnectionString.
            String SQLCode = "";

            //----------------------------------------------------------------
            
            /* SP REPORTE COMPROBANTES A EXCEL POR CLIENTE*/
            SQLCode = Properties.Resources.SP_RPT_REPORTECOMPROBANTES_GMAESTRASAT_2EXCEL;
            // The resource runs verbatim, with no placeholder substitution, so any table it uses
            // is named literally inside it.
            if (!verifyIfStoredExists("SP_RPT_REPORTECOMPROBANTES_GMAESTRASAT_2EXCEL"))
            {
                SqlHelper.ExecuteNonQuery(SQLCode, this.ConnectionString);
            }
            //----------------------------------------------------------------
        }
        #endregion

        #region REPORTES
        /* Parámetros del Reporte MasterBuilder */
        /// <summary>
        /// Método para crear reporte en MasterBuilder de Catalogo
        /// </summary>
        /// <returns>El Id del reporte de MasterBuilder</returns>
        public int getCreateReportContabilidadElectronicaCatalogo_ContaNET()
        {
            // Stays 0 when Save does not run and the loaded report has no positive Id. Callers
            // receive 0 in that case.
            int result = 0;

            //SQL reporte Catalogo
            string SQL_Report = string.Format("EXEC sp_ContaNET_ContabilidadElectronicaCatalogo @ANIO, @MES");

            // The statement passes year first and month second, while the questions below are
            // added month first. Any link between question and argument therefore has to go
            // through FilterName, which matches the @ANIO and @MES tokens exactly.
            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "ContaNET_Catalogo";
            // The report name is the lookup key. All seventeen registration methods in this class
            // use distinct names, so none of them overwrites another's report.
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            // A missing or unsaved report (Id <= 0) is replaced by a fresh object, so the
            // name-based lookup doubles as create-or-update.
            if (Report == null || Report.Id <= 0)
            {
                // A fresh object is used for both a missing report and one with Id <= 0. A stored
                // report is therefore only updated when it already has a positive Id.
                Report = new CLS_ReportInfo();
            }

            // Name, description, type and SQL are overwritten on every call, so edits made to
            // these fields elsewhere are replaced whenever this report is saved again.
            Report.Name = ReportName;
            Report.Description = "ContaNET_Catalogo";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            // The question list is rebuilt from scratch each time. How Save combines it with
            // questions already stored for the report is up to CLS_ReportBAL.Save.
            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            // The month question gets no DefaultValue, so it has to be filled in each run, with
            // the month help as the lookup.
            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            // The help lookup may insert the help row as a side effect. It returns 0 when the
            // Meses master table is not found.
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            // The year question is the only one given a default. Both questions are marked
            // Obligatorio.
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            // The year defaults to the current local year at registration time, not when the
            // report is run. A report saved in one year keeps that default after it rolls over.
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            // Save runs only when ActualizarPorChk is set. For a new report that flag comes from
            // the CLS_ReportInfo defaults, so if it is false, nothing is saved and 0 is returned.
            if (Report.ActualizarPorChk)
            {
                // Save returns an int. When Report.Id is already positive, that return is replaced
                // by the Id in the next step.
                result = ReportBAL.Save(Report, questions);
            }

            // An Id already present on the loaded report overrides the Save result. A report that
            // is not updated still returns its existing Id.
            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            // Traced: an existing report with Id 12 and ActualizarPorChk false skips Save, and 12
            // is returned. A new report whose Save returns 40 while Report.Id stays 0 returns 40.
            // A new report with the flag off returns 0.
            return result;
        }

        /// <summary>
        /// Método para crear reporte en MasterBuilder de Balanza
        /// </summary>
        /// <returns>El Id del reporte de MasterBuilder</returns>
        public int getCreateReportContabilidadElectronicaBalanza_ContaNET()
        {
            // Same upsert flow as the ContaNET catalogo report. Only the report name, description
            // and the procedure executed differ.
            int result = 0;

            //SQL reporte Balanza
            string SQL_Report = string.Format("EXEC sp_ContaNET_ContabilidadElectronicaBalanza  @ANIO, @MES");

            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "ContaNET_Balanza";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            // Reusing the loaded object keeps any field this method does not set, such as
            // ActualizarPorChk, at its stored value. A fresh object has only the class defaults.
            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "ContaNET_Balanza";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year); ;
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }

        /// <summary>
        /// Registers the ContaNET polizas report that executes
        /// sp_ContaNET_ContabilidadElectronicaPolizas. That procedure is installed by
        /// VerifyDefaultProcedures with the physical polizas table already written in, so the
        /// report passes only year and month.
        /// </summary>
        public int getCreateReportContabilidadElectronicaPolizas_ContaNET()
        {
            // Follows the same return rule as the other registration methods: the existing Id
            // wins, then the Save result, then 0.
            int result = 0;

            //SQL reporte Polizas
            string SQL_Report = string.Format("EXEC sp_ContaNET_ContabilidadElectronicaPolizas @ANIO, @MES");

            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "ContaNET_Polizas";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "ContaNET_Polizas";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }

        /// <summary>
        /// Registers the four-parameter audit report that executes
        /// SP_ContaNET_Auditoria_ContaNETVsAuditaNET_N. The description is shared with
        /// getCreateReportContaNETAuditoriaVsAuditaNET, so only the report name tells the two
        /// apart.
        /// </summary>
        public int getCreateReportContaNETAuditoriaContaNETVsAuditaNET_N_ContaNET()
        {
            // Unlike the interface reports, this one reads no configuration. No company value is
            // written into its statement.
            int result = 0;

            //SQL reporte Auditoria
            string SQL_Report = string.Format("EXEC SP_ContaNET_Auditoria_ContaNETVsAuditaNET_N @ANIO, @MES, @PORFECHATIMBRADO, @ORIGEN");

            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "Contanet_Auditoria_ContaNETvsAuditaNET_New";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "ContaNET Auditoria UUIDs Polizas vs AuditaNET";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            // PORFECHATIMBRADO gets neither a HelpId nor a DefaultValue, so its value must be
            // typed in on every run.
            CLS_ReportQuestionInfo question3 = new CLS_ReportQuestionInfo();
            question3.FilterName = "@PORFECHATIMBRADO";
            question3.FilterPrompt = "PORFECHATIMBRADO";
            question3.FieldType = "NUMERO";
            question3.CompareOperator = "=";
            question3.Obligatorio = true;
            questions.Add(question3);
            // The ORIGEN question is built like PORFECHATIMBRADO: no help and no default, but
            // required.
            CLS_ReportQuestionInfo question4 = new CLS_ReportQuestionInfo();
            question4.FilterName = "@ORIGEN";
            question4.FilterPrompt = "ORIGEN";
            // ORIGEN is a text filter while the other three are numeric. The type must agree with
            // what the procedure parameter expects.
            question4.FieldType = "TEXTO";
            question4.CompareOperator = "=";
            question4.Obligatorio = true;
            questions.Add(question4);

            // When ActualizarPorChk is off on an existing report, none of the changes above (SQL
            // with four parameters, the four questions) reach the store.
            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }

        /// <summary>
        /// Método para crear reporte en MasterBuilder de Catalogo LORVAVEX-PELRETIA
        /// </summary>
        /// <returns>El Id del reporte de MasterBuilder</returns>
        public int getCreateReportContabilidadElectronicaCatalogo()
        {
            // Each interface report method loads the configuration again, because CompanyKey is
            // written into the stored SQL as a literal. A later change to CompanyKey reaches this
            // report only when the method runs again with ActualizarPorChk set.
            CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_BAL = new CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_BAL.GetEntityObject();

            // The statement uses CompanyKey, not the CompanyRFC used by the procedure templates.
            // Trimming a null CompanyKey throws, and nothing in this method catches it.
            int result = 0;

            //SQL reporte Catalogo
            string SQL_Report = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaCatalogo '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            // Example: a CompanyKey of " O'X " is trimmed to "O'X" and then doubled to "O''X". The
            // stored statement becomes EXEC sp_INTERFAZ_ContabilidadElectronicaCatalogo 'O''X',
            // @ANIO, @MES.
            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_Catalogo";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "Contanet_InterfazInsystLORVAVEX_Catalogo";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }

        /// <summary>
        /// Método para crear reporte en MasterBuilder de BalanzaCorporativa LORVAVEX-PELRETIA NIVEL3
        /// </summary>
        /// <returns>El Id del reporte de MasterBuilder</returns>
        public int getCreateReportContabilidadElectronicaBalanzaCorporativaNiv3()
        {
            // The three Corporativa methods execute the same procedure,
            // sp_INTERFAZ_ContabilidadElectronicaBalanza. They differ only in the quoted trailing
            // literal, the report name and the description.
            CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_BAL = new CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_BAL.GetEntityObject();

            int result = 0;

            //SQL reporte Balanza
            string SQL_Report = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza '{0}', @ANIO, @MES,'3'", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            // Here the trailing literal is '3'. It goes as a quoted string after @MES and is fixed
            // in the stored statement, so it is not a question the user answers.
            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel3";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            // Only this Corporativa report adds "Corporativa" to its description. Its Nivel2 and
            // Nivel1 counterparts use the bare report name.
            Report.Name = ReportName;
            Report.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel3 Corporativa";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }

        /// <summary>
        /// Método para crear reporte en MasterBuilder de BalanzaCorporativa LORVAVEX-PELRETIA NIVEL2
        /// </summary>
        /// <returns>El Id del reporte de MasterBuilder</returns>
        public int getCreateReportContabilidadElectronicaBalanzaCorporativaNiv2()
        {
            // Same as the Nivel3 method except the trailing literal is '2' and the name ends in
            // Nivel2.
            CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_BAL = new CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_BAL.GetEntityObject();

            int result = 0;

            //SQL reporte Balanza
            string SQL_Report = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza '{0}', @ANIO, @MES,'2'", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel2";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel2";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }

        /// <summary>
        /// Método para crear reporte en MasterBuilder de BalanzaCorporativa LORVAVEX-PELRETIA NIVEL1
        /// </summary>
        /// <returns>El Id del reporte de MasterBuilder</returns>
        public int getCreateReportContabilidadElectronicaBalanzaCorporativaNiv1()
        {
            // Same as the Nivel3 method except the trailing literal is '1' and the name ends in
            // Nivel1.
            CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_BAL = new CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_BAL.GetEntityObject();

            int result = 0;

            //SQL reporte Balanza
            string SQL_Report = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza '{0}', @ANIO, @MES,'1'", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel1";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel1";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }

        /// <summary>
        /// Método para crear reporte en MasterBuilder de Balanza LORVAVEX-PELRETIA
        /// </summary>
        /// <returns>El Id del reporte de MasterBuilder</returns>
        public int getCreateReportContabilidadElectronicaBalanza_PRESENTACION_GARMETRA_RESORTS()
        {
            // Executes the PRESENTACION balanza procedure with the company key and the two period
            // questions. The procedure is created only once by VerifyDefaultProceduresPELRETIA.
            CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_BAL = new CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_BAL.GetEntityObject();

            int result = 0;

            //SQL reporte Balanza
            string SQL_Report = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza_PRESENTACION_GARMETRA_RESORTS '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            // The report name, ending in BalanzaPresentacionEsp, differs from the procedure name
            // it executes. A lookup by procedure name would not find this report.
            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_BalanzaPresentacionEsp";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaPresentacionEsp";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }

        /// <summary>
        /// Método para crear reporte en MasterBuilder de AuxFolios LORVAVEX-PELRETIA
        /// </summary>
        /// <returns>El Id del reporte de MasterBuilder</returns>
        public int getCreateReportContabilidadElectronicaAuxFolios()
        {
            // This report is registered no matter what Nomina is set to. It executes the AuxFolios
            // procedure, which VerifyDefaultProceduresPELRETIA installs only when Nomina equals 1.
            CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_BAL = new CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_BAL.GetEntityObject();

            int result = 0;

            //SQL reporte AuxFolios
            string SQL_Report = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaAuxFolios '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            // Follows the same name-based upsert as every other registration method, keyed on
            // Contanet_InterfazInsystLORVAVEX_AuxFolios.
            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_AuxFolios";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "Contanet_InterfazInsystLORVAVEX_AuxFolios";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }

        /// <summary>
        /// Método para crear reporte en MasterBuilder de Balanza LORVAVEX-PELRETIA
        /// </summary>
        /// <returns>El Id del reporte de MasterBuilder</returns>
        public int getCreateReportContabilidadElectronicaBalanza_Afectables()
        {
            // Registers a report over the Afectables balanza procedure, passing the company key
            // and the period.
            CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_BAL = new CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_BAL.GetEntityObject();

            int result = 0;

            //SQL reporte Balanza
            string SQL_Report = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza_Afectables '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_BalanzaNivelAfectables";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaNivelAfectables";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }

        /// <summary>
        /// Método para crear reporte en MasterBuilder de CatalogoCtasEnBalanza LORVAVEX-PELRETIA
        /// </summary>
        /// <returns>El Id del reporte de MasterBuilder</returns>
        public int getCreateReportContabilidadElectronicaCatalogoCtasEnBalanza()
        {
            // Executes the CatalogoCtasEnBalanza procedure, the one template whose installation
            // filled both catalogo and balanza names.
            CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_BAL = new CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_BAL.GetEntityObject();

            int result = 0;

            //SQL reporte Catalogo
            string SQL_Report = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaCatalogoCtasEnBalanza '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_CatalogoCtasEnBalanza";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "Contanet_InterfazInsystLORVAVEX_CatalogoCtasEnBalanza";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }

        /// <summary>
        /// Método para crear reporte en MasterBuilder de Polizas LORVAVEX-PELRETIA
        /// </summary>
        /// <returns>El Id del reporte de MasterBuilder</returns>
        public int getCreateReportContabilidadElectronicaPolizas()
        {
            // Interface polizas report. It is separate from the ContaNET polizas report: different
            // name, different procedure, and a company key as its first argument.
            CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_BAL = new CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_BAL.GetEntityObject();

            int result = 0;

            //SQL reporte Polizas
            string SQL_Report = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaPolizas '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_Polizas";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "Contanet_InterfazInsystLORVAVEX_Polizas";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }

        /// <summary>
        /// Método para crear reporte en MasterBuilder de GetUUIDsSinAsignar LORVAVEX-PELRETIA
        /// </summary>
        /// <returns>El Id del reporte de MasterBuilder</returns>
        public int getCreateReportContabilidadElectronicaGetUUIDsSinAsignar()
        {
            // Executes GetUUIDsSinAsignar, whose procedure text already has the leftover-UUID and
            // polizas table names written in.
            CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_BAL = new CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_BAL.GetEntityObject();

            int result = 0;

            //SQL reporte UUIDs sin asignar
            string SQL_Report = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaGetUUIDsSinAsignar '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_GetUUIDsSinAsignar";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "Contanet_InterfazInsystLORVAVEX_GetUUIDsSinAsignar";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }
        
        /// <summary>
        /// Método para crear reporte en MasterBuilder de AuxCuentas LORVAVEX-PELRETIA
        /// </summary>
        /// <returns>El Id del reporte de MasterBuilder</returns>
        public int getCreateReportContabilidadElectronicaAuxCuentas()
        {
            // Executes the AuxCuentas procedure with the company key and period, following the
            // same question layout as the other interface reports.
            CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_BAL = new CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_BAL.GetEntityObject();

            int result = 0;

            //SQL reporte AuxCuentas
            string SQL_Report = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaAuxCuentas '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_AuxCuentas";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "Contanet_InterfazInsystLORVAVEX_AuxCuentas";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }

        /// <summary>
        /// Método para crear reporte en MasterBuilder de AuditaNETvsContaNET LORVAVEX-PELRETIA
        /// </summary>
        /// <returns>El Id del reporte de MasterBuilder</returns>
        public int getCreateReportContabilidadElectronicaAuditaNETvsContaNET()
        {
            // The only interface report that reads no configuration. Its statement passes just
            // @ANIO and @MES, matching a procedure whose template was filled only with a table
            // name.
            int result = 0;

            //SQL reporte Auditoria
            string SQL_Report = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaAuditaNETvsContaNET @ANIO, @MES");

            // The name contains InterfazInsyst like the other interface reports, but nothing of
            // the configuration is embedded in the statement.
            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_AuditaNETvsContaNET";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "Contanet_InterfazInsystLORVAVEX_AuditaNETvsContaNET";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }
        /// <summary>
        /// This registers the older SP_ContaNET_Auditoria_VsAuditaNET under a different report name
        /// but with the same description as the _N variant, so the two can only be told apart by
        /// name.
        /// </summary>
        public int getCreateReportContaNETAuditoriaVsAuditaNET()
        {
            // Takes the same four questions, in the same order, as the _N variant. Only the
            // procedure executed and the report name differ.
            int result = 0;

            //SQL reporte Auditoria
            string SQL_Report = string.Format("EXEC SP_ContaNET_Auditoria_VsAuditaNET @ANIO, @MES, @PORFECHATIMBRADO, @ORIGEN");

            CLS_ReportBAL ReportBAL = new CLS_ReportBAL();


            // Without the _New suffix this name differs from the _N variant's, so both reports can
            // be stored side by side.
            string ReportName = "Contanet_Auditoria_ContaNETvsAuditaNET";
            CLS_ReportInfo Report = ReportBAL.GetReport(ReportName);

            if (Report == null || Report.Id <= 0)
            {
                Report = new CLS_ReportInfo();
            }

            Report.Name = ReportName;
            Report.Description = "ContaNET Auditoria UUIDs Polizas vs AuditaNET";
            Report.ReportType = CLS_ReportInfo.eReportType.SQL;
            Report.SQLStatement = SQL_Report;


            List<CLS_ReportQuestionInfo> questions = new List<CLS_ReportQuestionInfo>();

            CLS_ReportQuestionInfo question = new CLS_ReportQuestionInfo();
            question.FilterName = "@MES";
            question.FilterPrompt = "MesPeriodo";
            question.FieldType = "NUMERO";
            question.CompareOperator = "=";
            question.Obligatorio = true;
            question.HelpId = GetOrCreateMesesHelp();
            questions.Add(question);

            CLS_ReportQuestionInfo question2 = new CLS_ReportQuestionInfo();
            question2.FilterName = "@ANIO";
            question2.FilterPrompt = "AñoPeriodo";
            question2.FieldType = "NUMERO";
            question2.CompareOperator = "=";
            question2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            question2.Obligatorio = true;
            question2.HelpId = GetOrCreateAniosHelp();
            questions.Add(question2);

            CLS_ReportQuestionInfo question3 = new CLS_ReportQuestionInfo();
            question3.FilterName = "@PORFECHATIMBRADO";
            question3.FilterPrompt = "PORFECHATIMBRADO";
            question3.FieldType = "NUMERO";
            question3.CompareOperator = "=";
            question3.Obligatorio = true;
            questions.Add(question3);
            CLS_ReportQuestionInfo question4 = new CLS_ReportQuestionInfo();
            question4.FilterName = "@ORIGEN";
            question4.FilterPrompt = "ORIGEN";
            question4.FieldType = "TEXTO";
            question4.CompareOperator = "=";
            question4.Obligatorio = true;
            questions.Add(question4);

            if (Report.ActualizarPorChk)
            {
                result = ReportBAL.Save(Report, questions);
            }

            if (Report.Id > 0)
            {
                result = Report.Id;
            }

            return result;
        }

        /// <summary>
        /// Método que contruye la referencia a la base de datos y servidor del sistema PELRETIA
        /// Valida que configure el servidor y la base de datos del sistema LORVAVEX REAL , de lo 
        /// contrario intenta contruir el query solo con la base de datos
        /// </summary>
        /// <param name="GeneralConfigLORVAVEX_PELRETIA_Info">Objeto general de configuración del sistema LORVAVEX - PELRETIA</param>
        /// <returns>Regresa la cadena con el formato [Servidor].[Base de datos] </returns>
        private string BuildParamServerPELRETIA(EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info, Boolean getNominaDataBase=false)
        {

            // A server with a blank database also returns empty here. The inner check fails, and
            // no server-only form such as "[SRV01]" is ever built.
            string result = string.Empty;
            // The nomina flag switches all four reads (server and database) to the Nomina fields,
            // so one method builds either the main or the payroll reference.
            if (!string.IsNullOrWhiteSpace(getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaServer : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaServer))
            {
                // The blank checks use IsNullOrWhiteSpace, but the values are bracketed without
                // trimming. A server stored as " SRV01 " becomes "[ SRV01 ]", and the caller's
                // Trim does not reach inside the brackets.
                if (!string.IsNullOrWhiteSpace(getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaDataBase : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaDataBase))
                {
                    // Brackets go around each part with no escaping, so a server or database name
                    // holding "]" yields a malformed reference. Example: server SRV01 and database
                    // HOTEL give "[SRV01].[HOTEL]".
                    result = string.Format("[{0}].[{1}]", (getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaServer : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaServer), (getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaDataBase : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaDataBase));
                }
            }
            else
            {
                // With no server configured, a database-only reference such as "[HOTEL]" is
                // returned. If the database is also blank, the result is an empty string and the
                // placeholder is replaced with nothing.
                if (!string.IsNullOrWhiteSpace(getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaDataBase : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaDataBase))
                {
                    // For the payroll call this reads NominaPelretiaDataBase. With database PAY
                    // and no payroll server, the result is "[PAY]".
                    result = string.Format("[{0}]", (getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaDataBase : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaDataBase));
                }
            }

            // An empty result is not treated as an error here. Callers substitute it into the SQL
            // templates as it is.
            return result;
        }


        /// <summary>
        /// Looks up the year help by its fixed description, "AYUDA-Anios", and creates it only when
        /// no match exists. The first match wins when there are duplicates.
        /// </summary>
        private int GetOrCreateAniosHelp()
        {

            CLS_Book bookBAL = new CLS_Book();
            // Resolves both the Anios table name and, when the help has to be created, its book id
            // for the help code.
            CLS_MAESTRA maestraDAL = new CLS_MAESTRA();

            // HelpId holds a table name string. It is distinct from the int helpId that is
            // returned; the two names differ only by case.
            string HelpId = maestraDAL.GetHeaderTableName("Anios");

            int helpId = 0;
            // If the Anios master table is not registered, no help is created and 0 is returned,
            // so the year question has no help attached.
            if (!string.IsNullOrEmpty(HelpId))
            {
                CLS_HELP myHelpDAL = new CLS_HELP();

                // The probe object is later reused for the insert, so the Description set here is
                // also the description of any newly created help.
                CLS_TabEstInfo myHelp = new CLS_TabEstInfo();
                myHelp.Description = "AYUDA-Anios";

                // The search probe has only Description set. How the other empty fields take part
                // in matching is decided by CLS_HELP.FindBy.
                List<CLS_TabEstInfo> helps = myHelpDAL.FindBy(myHelp);

                // Both a null list and an empty list lead to creation. The first call on a new
                // database inserts the help, and later calls find and reuse it.
                if (helps != null && helps.Count > 0)
                {
                    CLS_TabEstInfo myHelp2 = helps[0];

                    helpId = myHelp2.Id;

                    return helpId;
                }

                // Only one column is shown for years. The month help defines two.
                myHelp.Field1 = "NumeroAnio";
                // The help code is "AF4-" plus the book id of the table. For example, book id 57
                // gives "AF4-57".
                myHelp.Code = string.Format("AF4-{0}", maestraDAL.GetBookIdbyTableName(HelpId));
                myHelp.Header1 = "Número De Anio";
                myHelp.TableName = HelpId;
                // Insert's return value becomes the help id. Whatever Insert reports for a failed
                // insert is returned to the report method as its HelpId.
                myHelp.Id = myHelpDAL.Insert(myHelp);
                helpId = myHelp.Id;

            }

            // Every registration method calls both help getters, so each registration performs two
            // help lookups even when both helps already exist.
            return helpId;
        }
        /// <summary>
        /// This is the same get-or-create scheme as the year help, keyed on "AYUDA-Meses", with two
        /// display columns: number and name.
        /// </summary>
        private int GetOrCreateMesesHelp()
        {

            CLS_Book bookBAL = new CLS_Book();
            CLS_MAESTRA maestraDAL = new CLS_MAESTRA();

            // The Meses table is resolved the same way. When it is not registered, 0 is returned
            // and no help row is created.
            string HelpId = maestraDAL.GetHeaderTableName("Meses");

            int helpId = 0;
            if (!string.IsNullOrEmpty(HelpId))
            {
                CLS_HELP myHelpDAL = new CLS_HELP();

                CLS_TabEstInfo myHelp = new CLS_TabEstInfo();
                myHelp.Description = "AYUDA-Meses";

                // The lookup is keyed only on the fixed description "AYUDA-Meses", so a help
                // renamed elsewhere would cause a second one to be inserted.
                List<CLS_TabEstInfo> helps = myHelpDAL.FindBy(myHelp);

                if (helps != null && helps.Count > 0)
                {
                    CLS_TabEstInfo myHelp2 = helps[0];

                    helpId = myHelp2.Id;

                    return helpId;
                }

                // Field1 pairs with Header1 and Field2 with Header2. A new Meses help therefore
                // shows month number and month name side by side.
                myHelp.Field1 = "NumeroMes";
                myHelp.Field2 = "NombreMes";
                myHelp.Code = string.Format("AF4-{0}", maestraDAL.GetBookIdbyTableName(HelpId));
                myHelp.Header1 = "Número De Mes";
                myHelp.Header2 = "Nombre De Mes";
                myHelp.TableName = HelpId;
                myHelp.Id = myHelpDAL.Insert(myHelp);
                helpId = myHelp.Id;

            }

            // The result is 0 when the table is missing, otherwise the id found or inserted.
            return helpId;
        }
        #endregion

        #region Funciones

        /// <summary>
        /// Re-defined on every call: ALTER when an object of that name exists, CREATE otherwise.
        /// </summary>
        public void VerifyDefaultFunctions()
        {
            try
            {
                // The whole function definition is built as one batch, with the header chosen
                // first and the body identical for CREATE and ALTER.
                StringBuilder SQLCode = new StringBuilder();

                // sysobjects also lists functions, so the same existence check serves here even
                // though it was written for procedures.
                if (verifyIfStoredExists("RemoveNonAlphaCharacters"))
                {
                    SQLCode.AppendLine("ALTER Function [dbo].[RemoveNonAlphaCharacters](@Temp VarChar(1000))");
                }
                else
                {
                    SQLCode.AppendLine("CREATE Function [dbo].[RemoveNonAlphaCharacters](@Temp VarChar(1000))");
                }

                // Input longer than 1000 characters is truncated to fit the VarChar(1000)
                // parameter before any cleaning happens.
                SQLCode.AppendLine("Returns VarChar(1000)");
                SQLCode.AppendLine("AS");
                SQLCode.AppendLine("Begin");
                SQLCode.AppendLine("    Declare @KeepValues as varchar(50)");
                SQLCode.AppendLine("    --Set @KeepValues = '%[^a-z]%'");
                // Every character other than a letter, digit, dot or space is stripped one at a
                // time, until PATINDEX finds none. Whether letters match in both cases depends on
                // the database collation.
                SQLCode.AppendLine("    Set @KeepValues = '%[^a-z0-9. ]%'");
                // A NULL input makes PATINDEX return NULL. The loop condition is then not true,
                // and the function returns NULL.
                SQLCode.AppendLine("    While PatIndex(@KeepValues, @Temp) > 0");
                // Each pass removes one character at the first match. For example, "a-b  c!"
                // becomes "ab  c!" and then "ab  c", and the space step turns that into "ab c".
                SQLCode.AppendLine("        Set @Temp = Stuff(@Temp, PatIndex(@KeepValues, @Temp), 1, '')");
                SQLCode.AppendLine("    --Tratar de eliminar espacios en blanco extra entre palabras");
                // CHAR(8) is a temporary marker that collapses runs of spaces into one. For
                // example, "a   b" becomes "a b", and the result is then trimmed.
                SQLCode.AppendLine("    set @Temp= LTRIM(RTRIM(REPLACE(REPLACE(REPLACE(@Temp, ' ', CHAR(8)+' '), ' '+CHAR(8), ''), CHAR(8)+' ', ' ')))");
                // Any CHAR(8) already present in the input is stripped by the loop, since it is
                // outside the kept set. The space-collapsing marker therefore cannot clash with
                // input data.
                SQLCode.AppendLine("    Return @Temp");
                SQLCode.AppendLine("End");

                SqlHelper.ExecuteNonQuery(SQLCode.ToString(), this.ConnectionString);
            }
            catch (Exception ex)
            {
                // An exception from verifyIfStoredExists arrives here already reduced to its
                // message and is wrapped again with that same message.
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Each tax function is built in a fresh StringBuilder and executed separately, so a
        /// failure stops the later functions from being installed.
        /// </summary>
        public void VerifyDefaultFunctionsImpuestos()
        {
            try
            {
                // One builder is created first and replaced before each later function, so every
                // ExecuteNonQuery sends exactly one function definition.
                StringBuilder SQLCode = new StringBuilder();

                #region fnt_ObtenImpuestoRetenido_PorClaveImpuesto
                // The four functions are checked and written in a fixed order. Each one's CREATE
                // or ALTER depends only on its own name.
                if (verifyIfStoredExists("fnt_ObtenImpuestoRetenido_PorClaveImpuesto"))
                {
                    SQLCode.AppendLine("ALTER Function [dbo].[fnt_ObtenImpuestoRetenido_PorClaveImpuesto]");
                }
                else
                {
                    SQLCode.AppendLine("CREATE Function [dbo].[fnt_ObtenImpuestoRetenido_PorClaveImpuesto]");
                }

                SQLCode.AppendLine("(");
                // @ClaveImpuesto is compared as text to the Impuesto attribute. "002" matches
                // Impuesto="002", but "2" does not.
                SQLCode.AppendLine("    @CFDXML xml, @ClaveImpuesto nvarchar(5)");
                SQLCode.AppendLine(")");
                // The amount is returned as float, a binary floating type, so decimal amounts from
                // the XML may not be represented exactly.
                SQLCode.AppendLine("RETURNS float");
                SQLCode.AppendLine("AS");
                SQLCode.AppendLine("BEGIN");
                // The declaration ends with a semicolon, which T-SQL requires before a statement
                // that starts with WITH.
                SQLCode.AppendLine("    declare @Result float;");
                // All paths use the CFDI 3 namespace, so documents in any other namespace yield no
                // match and return 0.
                SQLCode.AppendLine("    WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                SQLCode.AppendLine("    --@CFDXML.value('(cfdi:Comprobante/cfdi:Conceptos/cfdi:Concepto[@NoIdentificacion=sql:variable(\"@ClaveProducto\")]/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Impuesto=sql:variable(\"@ClaveImpuesto\")]/@Importe)[1]', 'float');");
                // Takes the Importe of the first comprobante-level Retencion whose Impuesto equals
                // the key. A missing node gives 0, not NULL.
                SQLCode.AppendLine("    select @Result = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/cfdi:Retenciones/cfdi:Retencion[@Impuesto=sql:variable(\"@ClaveImpuesto\")]/@Importe)[1]', 'float');");
                SQLCode.AppendLine("    return isnull(@Result,0);");
                SQLCode.AppendLine("END");

                // If this first function fails, the remaining three are not attempted, because the
                // exception leaves the try block at once.
                SqlHelper.ExecuteNonQuery(SQLCode.ToString(), this.ConnectionString);

                #endregion

                #region fnt_ObtenImpuestosRetenidos
                // A new builder discards the text of the function just installed. Otherwise its
                // definition would be sent again ahead of this one.
                SQLCode = new StringBuilder();

                if (verifyIfStoredExists("fnt_ObtenImpuestosRetenidos"))
                {
                    SQLCode.AppendLine("ALTER Function [dbo].[fnt_ObtenImpuestosRetenidos] ");
                }
                else
                {
                    SQLCode.AppendLine("CREATE Function [dbo].[fnt_ObtenImpuestosRetenidos] ");
                }

                SQLCode.AppendLine("(");
                // This function takes only the XML and reads the comprobante-level total
                // attribute, not individual Retencion nodes.
                SQLCode.AppendLine("    @CFDXML xml");
                SQLCode.AppendLine(")");
                SQLCode.AppendLine("RETURNS float");
                SQLCode.AppendLine("AS");
                SQLCode.AppendLine("BEGIN");
                SQLCode.AppendLine("    DECLARE @ImpuestosRetenidos float;");
                SQLCode.AppendLine("    declare @Version float;");
                SQLCode.AppendLine("    WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                // @Version is read from the lowercase "version" attribute but never used
                // afterwards.
                SQLCode.AppendLine("    select @Version = @CFDXML.value('(cfdi:Comprobante/@version)[1]', 'float');");
                SQLCode.AppendLine("    --if (@Version = '3.2') --or @Version = '3.3')");
                SQLCode.AppendLine("    --begin");
                // A WITH XMLNAMESPACES clause applies only to the statement right after it, so it
                // is declared again for this select. The previous select ends with a semicolon, as
                // T-SQL requires before WITH.
                SQLCode.AppendLine("        WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                SQLCode.AppendLine("        --select @IvaTrasladado = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Tasa=\"16\"]/@importe)[1]', 'float');");
                // Reads the attribute name with a capital T, exactly as written. An attribute with
                // different casing gives NULL, which becomes 0.
                SQLCode.AppendLine("        select @ImpuestosRetenidos = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/@TotalImpuestosRetenidos)[1]', 'float');");
                SQLCode.AppendLine("        ----if (@ImpuestosRetenidos = 0)");
                SQLCode.AppendLine("        ----\tbegin");
                SQLCode.AppendLine("        ----\t\tWITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                SQLCode.AppendLine("        ----\t\tselect @ImpuestosRetenidos = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/@totalImpuestosRetenidos)[1]', 'float');");
                SQLCode.AppendLine("        ----\tend");
                SQLCode.AppendLine("    --else");
                SQLCode.AppendLine("    --\tset @ImpuestosRetenidos = 0;");
                SQLCode.AppendLine("    -- Return the result of the function");
                // The commented-out version branches do not run, so the total is read the same way
                // whatever version the document declares.
                SQLCode.AppendLine("    RETURN isnull(@ImpuestosRetenidos, 0)");

                SQLCode.AppendLine("END");

                // This is the second statement sent. The retention functions are therefore
                // installed before the transfer-tax functions.
                SqlHelper.ExecuteNonQuery(SQLCode.ToString(), this.ConnectionString);

                #endregion

                #region fnt_ObtenImpuestoTrasladado_PorClaveImpuesto

                SQLCode = new StringBuilder();

                // This mirrors the retention-by-key function above. It reads the Traslados list
                // instead of Retenciones, with the same parameters and the same fallback to 0.
                if (verifyIfStoredExists("fnt_ObtenImpuestoTrasladado_PorClaveImpuesto"))
                {
                    SQLCode.AppendLine("ALTER Function [dbo].[fnt_ObtenImpuestoTrasladado_PorClaveImpuesto]");
                }
                else
                {
                    SQLCode.AppendLine("CREATE Function [dbo].[fnt_ObtenImpuestoTrasladado_PorClaveImpuesto]");
                }

                SQLCode.AppendLine("(");
                // Same parameter types as the retention-by-key function, so callers can switch
                // between the two by name alone.
                SQLCode.AppendLine("    @CFDXML xml, @ClaveImpuesto nvarchar(5)");
                SQLCode.AppendLine(")");
                SQLCode.AppendLine("RETURNS float");
                SQLCode.AppendLine("AS");
                SQLCode.AppendLine("BEGIN");
                SQLCode.AppendLine("    declare @Result float;");
                SQLCode.AppendLine("    WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                SQLCode.AppendLine("    --@CFDXML.value('(cfdi:Comprobante/cfdi:Conceptos/cfdi:Concepto[@NoIdentificacion=sql:variable(\"@ClaveProducto\")]/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Impuesto=sql:variable(\"@ClaveImpuesto\")]/@Importe)[1]', 'float');");
                // Takes the first matching Traslado at comprobante level only. Concept-level taxes
                // are not summed.
                SQLCode.AppendLine("    select @Result = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Impuesto=sql:variable(\"@ClaveImpuesto\")]/@Importe)[1]', 'float');");
                SQLCode.AppendLine("    return isnull(@Result,0);");
                SQLCode.AppendLine("END");

                // Third statement. A failure here leaves the two retention functions installed and
                // fnt_ObtenIvaTrasladado untouched.
                SqlHelper.ExecuteNonQuery(SQLCode.ToString(), this.ConnectionString);

                #endregion

                #region fnt_ObtenIvaTrasladado

                SQLCode = new StringBuilder();

                // The VAT function is last. It sums nodes rather than taking the first match,
                // unlike the two by-key functions.
                if (verifyIfStoredExists("fnt_ObtenIvaTrasladado"))
                {
                    SQLCode.AppendLine("ALTER Function [dbo].[fnt_ObtenIvaTrasladado] ");
                }
                else
                {
                    SQLCode.AppendLine("CREATE Function [dbo].[fnt_ObtenIvaTrasladado] ");
                }
                
                SQLCode.AppendLine("(");
                SQLCode.AppendLine("    @CFDXML xml");
                SQLCode.AppendLine(")");
                SQLCode.AppendLine("RETURNS float");
                SQLCode.AppendLine("AS");
                SQLCode.AppendLine("BEGIN");
                // @Version is declared here, but this function's body never assigns it.
                SQLCode.AppendLine("    DECLARE @IvaTrasladado float;");
                SQLCode.AppendLine("    declare @Version float;");
                SQLCode.AppendLine("    WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                SQLCode.AppendLine("");
                SQLCode.AppendLine("    --select @IvaTrasladado = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Tasa=\"16\"]/@importe)[1]', 'float');");
                // Returns the sum of the document-level Traslado amounts whose Impuesto is VAT
                // (key 002), or 0 when there is none.
                SQLCode.AppendLine("    select @IvaTrasladado = @CFDXML.value('sum(cfdi:Comprobante/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Impuesto=\"002\"]/@Importe)', 'float');");
                SQLCode.AppendLine("RETURN isnull(@IvaTrasladado, 0)");
                SQLCode.AppendLine("END");

                // The last definition sent. Once this returns, all four tax functions exist under
                // the names checked above.
                SqlHelper.ExecuteNonQuery(SQLCode.ToString(), this.ConnectionString);

                #endregion
            }
            catch (Exception ex)
            {
                // Wraps any failure from the four installs. Only the message survives, so a caller
                // cannot tell from the type which function failed.
                throw new Exception(ex.Message);
            }
        }

        #endregion
    }
}

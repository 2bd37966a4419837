/*
 * Installs the SQL objects and report-catalogue entries behind the interface reports. The Verify*
 * methods run T-SQL against ConnectionString. That text either comes from embedded resources, with
 * _$NAME$_ tokens filled from the PELRETIA general configuration, or is built inline, and
 * verifyIfStoredExists decides between skipping, CREATE and ALTER. Each getCreateReport* method
 * registers one stored-procedure report whose statement EXECs one of those procedures, with month
 * and year prompts whose help ids come from GetOrCreateMesesHelp and GetOrCreateAniosHelp. Nothing
 * in the class ties the two halves together, so the procedures must be installed for the reports
 * to run.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer
{
    /// <summary>
    /// The only instance state is ConnectionString. Every method builds its own configuration,
    /// catalogue and report helpers on each call, so nothing is cached between calls.
    /// </summary>
    public class CLS_Reports_BAL
    {
        /// <summary>
        /// SystemConnectionString is read once, here. A later change to that global does not reach
        /// an existing instance, but the public setter can point an instance at another database.
        /// </summary>
        public CLS_Reports_BAL()
        {
            // Every instance starts with the system-wide connection string, and all scripts run
            // against that database.
            ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString;
        }

        /// <summary>
        /// Every SqlHelper call in this class reads this property at call time, so changing it
        /// between calls redirects the later ones. The report registrations go through
        /// CLS_ReportBAL and do not use it.
        /// </summary>
        public string ConnectionString { get; set; }

        /// <summary>
        /// Matches the bare name in sysobjects without a schema, so an object of that name in any
        /// schema of the connected database makes the result true. Every Verify method relies on
        /// this answer to choose between skipping, ALTER and CREATE.
        /// </summary>
        public bool verifyIfStoredExists(string StoredName)
        {
            try
            {
                StringBuilder mySql = new StringBuilder();
                // Quotes in the name are doubled so it stays one SQL literal, and a null name
                // becomes an empty string. The lookup has no type filter, so any object in
                // sysobjects with this name counts as existing: a table, view, procedure or
                // function.
                mySql.AppendLine("IF EXISTS (SELECT * FROM sysobjects WHERE name='" + (StoredName ?? string.Empty).Replace("'", "''") + "') BEGIN");
                mySql.AppendLine("SELECT 1");
                mySql.AppendLine("END");
                mySql.AppendLine("ELSE BEGIN");
                mySql.AppendLine("SELECT 0");
                mySql.AppendLine("END");

                // The batch always yields exactly one row holding 1 or 0, and Convert.ToBoolean
                // turns 1 into true and 0 into false.
                return Convert.ToBoolean(LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(mySql.ToString(), this.ConnectionString));
            }
            catch (Exception ex)
            {
                // Any failure, including an unreachable server, reaches the caller as a plain
                // Exception holding only the message. A connection problem therefore cannot be
                // told apart from a query error by its type.
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Installs two procedures from embedded resources, each under a different rule.
        /// SP_ContaNET_Auditoria_VsAuditaNET is only added when missing, while
        /// SP_ContaNET_getPolizabyNumUnIdenPol is refreshed on every call.
        /// </summary>
        public void VerifyDefaultProcedures()
        {
            try
            {
                string mySql = "";

                // The script text is loaded before the existence check, although it is only
                // executed when the procedure is missing.
                mySql = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.SP_ContaNET_Auditoria_VsAuditaNET;

                CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL myReport = new CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();

                // Created only when absent. An existing SP_ContaNET_Auditoria_VsAuditaNET is never
                // replaced, so edits to the resource script reach only databases that do not have
                // it yet.
                if (!this.verifyIfStoredExists("SP_ContaNET_Auditoria_VsAuditaNET"))
                    LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql, this.ConnectionString);

                // This second procedure is handled only after the first one, so a failure while
                // installing the first skips this refresh as well.
                mySql = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.SP_ContaNET_getPolizabyNumUnIdenPol;
                // This procedure is always executed, unlike the one above. When it already exists,
                // its text is turned from CREATE into ALTER, so every run replaces the stored body
                // with the resource text. The Replace is case-sensitive and changes every
                // occurrence of "CREATE PROCEDURE" in the script, including any inside comments or
                // strings.
                if (this.verifyIfStoredExists("SP_ContaNET_getPolizabyNumUnIdenPol"))
                    mySql = mySql.Replace("CREATE PROCEDURE", "ALTER PROCEDURE");

                // The refresh path needs the resource to contain exactly "CREATE PROCEDURE".
                // Otherwise, with the procedure already present, this statement is still a CREATE
                // and fails, and the failure reaches the caller through the catch below.
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql, this.ConnectionString);
            }
            catch (Exception ex)
            {
                // The method name is prefixed to the message, so the caller can tell which install
                // step failed.
                throw new Exception(string.Format("VerifyDefaultProcedures: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Creates the interface procedures from resource templates in a fixed sequence. Unlike the
        /// other Verify methods it has no try/catch, so exceptions from the configuration read, the
        /// catalogue lookups or SQL reach the caller with their original type. A failure stops the
        /// remaining sections while the procedures already created stay in place, and a rerun skips
        /// those because they now exist.
        /// </summary>
        public void VerifyDefaultProceduresPELRETIA()
        {
            // Resolves each catalogue name to its header table name and its book id. The same
            // lookup object serves all six tables.
            CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA myDataMaestra = new CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA();
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL myGeneralConfigBAL = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            // The configuration is read once per call, so every script created in this run sees
            // the same RFC, server settings and payroll flag.
            var myGeneralConfigEntity = myGeneralConfigBAL.GetEntityObject();
            // This is an empty string when neither a server nor a database is configured. In that
            // case every _$SERVERANDDATABASE$_ token is replaced by nothing.
            var ServerAndDataBase = this.BuildParamServerPELRETIA(myGeneralConfigEntity);

            // Each report table is resolved by its catalogue name into a header table name and
            // then into a book id. Both values are inserted into the procedure scripts below.
            string numTabEstContaNET_CatalogoSAT = myDataMaestra.GetHeaderTableName("ContaNET_CatalogoSAT");
            // Book ids are ints, so ToString gives plain digits, and the Trim applied to them
            // later leaves them unchanged.
            int bookIDCatalogoSAT = myDataMaestra.GetBookIdbyTableName(numTabEstContaNET_CatalogoSAT);
            string numTabEstContaNET_BalanzaSAT = myDataMaestra.GetHeaderTableName("ContaNET_BalanzaSAT");
            int bookIDBalanzaSAT = myDataMaestra.GetBookIdbyTableName(numTabEstContaNET_BalanzaSAT);
            string numTabEstContaNET_PolizasSAT = myDataMaestra.GetHeaderTableName("ContaNET_NewPolizasSAT");
            int bookIDPolizasSAT = myDataMaestra.GetBookIdbyTableName(numTabEstContaNET_PolizasSAT);
            string numTabEstContaNET_AuxFolios = myDataMaestra.GetHeaderTableName("ContaNET_AuxFolios");
            int bookIDAuxFolios = myDataMaestra.GetBookIdbyTableName(numTabEstContaNET_AuxFolios);
            string numTabEstContaNET_AuxCuentas = myDataMaestra.GetHeaderTableName("AuxiliarDeCuentas");
            int bookIDAuxCuentas = myDataMaestra.GetBookIdbyTableName(numTabEstContaNET_AuxCuentas);
            // All six lookups run before any script executes, so a failing lookup stops the method
            // before anything is created.
            string numTabEstContabilidadElectronicaGetUUIDsSinAsignar = myDataMaestra.GetHeaderTableName("ContanetGARMETRA_UUIDsSob");
            int bookIDContabilidadElectronicaGetUUIDsSinAsignar = myDataMaestra.GetBookIdbyTableName(numTabEstContabilidadElectronicaGetUUIDsSinAsignar);

            //Catálogo
            string mySql = "";
            // The resource script carries tokens of the form _$NAME$_ that are replaced as plain
            // text before execution. CompanyRFC must be non-null, because Trim on null throws
            // NullReferenceException before any SQL runs.
            mySql = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaCatalogo.Replace("_$RFC$_", myGeneralConfigEntity.CompanyRFC.Trim());
            // Replacements run in sequence on the same string. A value that itself contains a
            // later token, such as _$CATALOGOCONTANET$_, would be rewritten by the next Replace.
            mySql = mySql.Replace("_$SERVERANDDATABASE$_", ServerAndDataBase.Trim());
            mySql = mySql.Replace("_$CATALOGOCONTANET$_", numTabEstContaNET_CatalogoSAT.Trim());
            // Replace on a token absent from the template returns the text unchanged, so each
            // section fills only the tokens its template uses. Any token left unfilled reaches SQL
            // Server as literal text.
            mySql = mySql.Replace("_$CATALOGOCONTANETID$_", bookIDCatalogoSAT.ToString().Trim());
            

            // Each interface procedure is created only when missing. The RFC, server, table names
            // and book ids replaced into the script are fixed at that first creation. Later
            // changes to the general configuration are not applied to a procedure that already
            // exists.
            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaCatalogo"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql, this.ConnectionString);

            //Balanza
            mySql = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaBalanza.Replace("_$RFC$_", myGeneralConfigEntity.CompanyRFC.Trim());
            // The balance procedure gets the same RFC and server prefix as the catalogue
            // procedure, plus the balance table and its book id.
            mySql = mySql.Replace("_$SERVERANDDATABASE$_", ServerAndDataBase.Trim());
            mySql = mySql.Replace("_$BALANZACONTANET$_", numTabEstContaNET_BalanzaSAT.Trim());
            mySql = mySql.Replace("_$BALANZACONTANETID$_", bookIDBalanzaSAT.ToString().Trim());

            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaBalanza"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql, this.ConnectionString);

            //Balanza Presentación Especial
            mySql = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaBalanza_PRESENTACION_GARMETRA_RESORTS.Replace("_$RFC$_", myGeneralConfigEntity.CompanyRFC.Trim());
            // This variant shares the balance table and book id with the plain balance procedure.
            // Only the template and the procedure name differ.
            mySql = mySql.Replace("_$SERVERANDDATABASE$_", ServerAndDataBase.Trim());
            mySql = mySql.Replace("_$BALANZACONTANET$_", numTabEstContaNET_BalanzaSAT.Trim());
            mySql = mySql.Replace("_$BALANZACONTANETID$_", bookIDBalanzaSAT.ToString().Trim());

            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaBalanza_PRESENTACION_GARMETRA_RESORTS"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql, this.ConnectionString);

            //Auxiliar De Folios
            if (myGeneralConfigEntity.Nomina == 1)
            {
                // Passing true makes the builder read the payroll server and database fields
                // instead of the main ones. Both prefixes feed the same script.
                var ServerAndDataBaseNomina = this.BuildParamServerPELRETIA(myGeneralConfigEntity, true);

                // When Nomina has any value other than 1, this procedure is neither checked nor
                // created. getCreateReportContabilidadElectronicaAuxFolios still registers a
                // report that calls it.
                mySql = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaAuxFolios.Replace("_$RFC$_", myGeneralConfigEntity.CompanyRFC.Trim());
                mySql = mySql.Replace("_$SERVERANDDATABASE$_", ServerAndDataBase.Trim());
                // NominaPelretiaCompanyKey must be non-null for the same reason as the RFC.
                mySql = mySql.Replace("_$COMPANYKEYNOMINA$_", myGeneralConfigEntity.NominaPelretiaCompanyKey.Trim());
                // The main and payroll server tokens do not overlap as text. Replacing
                // _$SERVERANDDATABASE$_ first therefore leaves _$SERVERANDDATABASENOMINA$_ intact
                // for this line.
                mySql = mySql.Replace("_$SERVERANDDATABASENOMINA$_", ServerAndDataBaseNomina.Trim());
                mySql = mySql.Replace("_$AUXFOLIOSCONTANET$_", numTabEstContaNET_AuxFolios.Trim());
                mySql = mySql.Replace("_$AUXFOLIOSCONTANETID$_", bookIDAuxFolios.ToString().Trim());

                if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaAuxFolios"))
                    LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql, this.ConnectionString);
            }

            //Balanza Afectables
            mySql = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaBalanza_Afectables.Replace("_$RFC$_", myGeneralConfigEntity.CompanyRFC.Trim());
            // Afectables uses the balance table and book id again, so all three balance variants
            // are filled with the same table.
            mySql = mySql.Replace("_$SERVERANDDATABASE$_", ServerAndDataBase.Trim());
            mySql = mySql.Replace("_$BALANZACONTANET$_", numTabEstContaNET_BalanzaSAT.Trim());
            mySql = mySql.Replace("_$BALANZACONTANETID$_", bookIDBalanzaSAT.ToString().Trim());

            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaBalanza_Afectables"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql, this.ConnectionString);

            //Catálogo de cuentas en balanza
            mySql = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaCatalogoCtasEnBalanza.Replace("_$RFC$_", myGeneralConfigEntity.CompanyRFC.Trim());
            // This template is filled with the catalogue table and its id, and additionally with
            // the balance table name below.
            mySql = mySql.Replace("_$SERVERANDDATABASE$_", ServerAndDataBase.Trim());
            mySql = mySql.Replace("_$CATALOGOCONTANET$_", numTabEstContaNET_CatalogoSAT.Trim());
            mySql = mySql.Replace("_$CATALOGOCONTANETID$_", bookIDCatalogoSAT.ToString().Trim());
            // This script receives the balance table name but not the balance book id. Only the
            // tokens replaced here are filled.
            mySql = mySql.Replace("_$BALANZACONTANET$_", numTabEstContaNET_BalanzaSAT.Trim());

            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaCatalogoCtasEnBalanza"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql, this.ConnectionString);

            //Pólizas
            mySql = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaPolizas.Replace("_$RFC$_", myGeneralConfigEntity.CompanyRFC.Trim());
            // The table resolved from ContaNET_NewPolizasSAT is used here and again by the
            // unassigned-UUID procedure further down.
            mySql = mySql.Replace("_$SERVERANDDATABASE$_", ServerAndDataBase.Trim());
            mySql = mySql.Replace("_$POLIZASCONTANET$_", numTabEstContaNET_PolizasSAT.Trim());
            mySql = mySql.Replace("_$POLIZASCONTANETID$_", bookIDPolizasSAT.ToString().Trim());

            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaPolizas"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql, this.ConnectionString);

            //Obtiene UUIDs no asignados o sobrantes
            mySql = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaGetUUIDsSinAsignar.Replace("_$RFC$_", myGeneralConfigEntity.CompanyRFC.Trim());
            // Besides its own table and id, this template receives the RFC and the server prefix
            // like the others.
            mySql = mySql.Replace("_$SERVERANDDATABASE$_", ServerAndDataBase.Trim());
            mySql = mySql.Replace("_$UUIDSSINASIGNARCONTANET$_", numTabEstContabilidadElectronicaGetUUIDsSinAsignar.Trim());
            mySql = mySql.Replace("_$UUIDSSINASIGNARCONTANETID$_", bookIDContabilidadElectronicaGetUUIDsSinAsignar.ToString().Trim());
            // The unassigned-UUID script also refers to the journal-entry table, so it is given
            // the same table name used for the Pólizas procedure.
            mySql = mySql.Replace("_$POLIZASCONTANET$_", numTabEstContaNET_PolizasSAT.Trim());

            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaGetUUIDsSinAsignar"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql, this.ConnectionString);

            //Auxiliar De cuentas
            mySql = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaAuxCuentas.Replace("_$RFC$_", myGeneralConfigEntity.CompanyRFC.Trim());
            // The table for this section is resolved from the catalogue name AuxiliarDeCuentas,
            // which lacks the ContaNET_ prefix carried by most of the other names.
            mySql = mySql.Replace("_$SERVERANDDATABASE$_", ServerAndDataBase.Trim());
            mySql = mySql.Replace("_$AUXCUENTASCONTANET$_", numTabEstContaNET_AuxCuentas.Trim());
            mySql = mySql.Replace("_$AUXCUENTASCONTANETID$_", bookIDAuxCuentas.ToString().Trim());

            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaAuxCuentas"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql, this.ConnectionString);

            //Reporte Vs
            mySql = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaAuditaNETvsContaNET.Replace("_$UUIDSSINASIGNARCONTANET$_", numTabEstContabilidadElectronicaGetUUIDsSinAsignar.Trim());

            // Runs last. Its only token is the unassigned-UUID table name resolved at the top: it
            // takes no RFC, server prefix or book id.
            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaAuditaNETvsContaNET"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql, this.ConnectionString);
        }

        /// <summary>
        /// Single-script install with no token replacement and no try/catch, so SQL errors reach
        /// the caller unchanged.
        /// </summary>
        public void VerifyDefaultProceduresRepComprobantesgMaestra()
        {
            string mySql = "";

            // Created only when missing. The report-to-Excel procedure body is not updated once it
            // exists.
            mySql = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.SP_RPT_REPORTECOMPROBANTES_GMAESTRASAT_2EXCEL;

            if (!this.verifyIfStoredExists("SP_RPT_REPORTECOMPROBANTES_GMAESTRASAT_2EXCEL"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql, this.ConnectionString);
        }

        /// <summary>
        /// Registers or refreshes the catalogue report. The same steps recur in every
        /// getCreateReport method below: read the configuration, build the EXEC text, fetch the
        /// stored report by name or start a new one, and overwrite its fields. It then rebuilds the
        /// month and year prompts, saves when ActualizarPorChk is set and returns an id. The report
        /// stores only the statement, so the procedure from VerifyDefaultProceduresPELRETIA must
        /// exist for the report to run.
        /// </summary>
        public int getCreateReportContabilidadElectronicaCatalogo()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL myGeneralConfigBAL = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            // The statement uses CompanyKey, while the procedure templates were filled with
            // CompanyRFC. These are two separate configuration fields. A null CompanyKey throws on
            // Trim before any report is touched.
            var myGeneralConfigEntity = myGeneralConfigBAL.GetEntityObject();

            int result = 0;
            // The company key is inserted as a quoted literal with its quotes doubled. @ANIO and
            // @MES stay in the text as filter names. They must match the FilterName of the
            // questions built below, so renaming either side alone breaks the link.
            string paramSQLStatement = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaCatalogo '{0}', @ANIO, @MES", myGeneralConfigEntity.CompanyKey.Trim().Replace("'", "''"));
            // This one CLS_ReportBAL both looks up the stored report and saves it at the end.
            CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL rptBAL = new CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();

            // The name is the key GetReport looks up. Changing it means the stored entry is no
            // longer found, and a fresh report object is built instead.
            string ReportName = "Contanet_InterfazInsystLORVAVEX_Catalogo";

            CoreFoundation.eBook.EntityObjects.CLS_ReportInfo reportInfo = rptBAL.GetReport(ReportName);
            // A missing report, or one with a non-positive Id, is treated as new. Otherwise the
            // stored report is updated in place under the same name.
            if (reportInfo == null || reportInfo.Id <= 0)
            {
                // Whether a new report gets saved then depends on the ActualizarPorChk value that
                // a newly constructed CLS_ReportInfo carries.
                reportInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            }

            // These four fields are overwritten on each run, so edits made to them in the stored
            // report are replaced whenever a save follows.
            reportInfo.Name = ReportName;
            reportInfo.Description = "Contanet_InterfazInsystLORVAVEX_Catalogo";
            reportInfo.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.StoreProcedure;
            reportInfo.SQLStatement = paramSQLStatement;

            // The prompt list is built from scratch on each run and holds the month prompt first,
            // then the year prompt. Save receives exactly these two.
            List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> reportQuestionInfo = new List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            // Unlike the year prompt below, the month prompt gets no DefaultValue.
            questionInfo.FilterName = "@MES";
            questionInfo.FilterPrompt = "MesPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            // The prompt is tied to the months help table. A HelpId of 0 is used when that table
            // is not found.
            questionInfo.HelpId = GetOrCreateMesesHelp();
            reportQuestionInfo.Add(questionInfo);

            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@ANIO";
            questionInfo.FilterPrompt = "AñoPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            // The default year is taken from the clock when the report is registered. It stays the
            // year of that run until the report is saved again.
            questionInfo.DefaultValue = Convert.ToString(DateTime.Now.Year);
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateAniosHelp();
            reportQuestionInfo.Add(questionInfo);

            // Saving happens only when ActualizarPorChk is set on the report object. Otherwise the
            // catalogue entry and its prompts are left as they were.
            if (reportInfo.ActualizarPorChk)
            {
                result = rptBAL.Save(reportInfo, reportQuestionInfo);
            }

            // The return value is the Save result, replaced by the report's own Id when that Id is
            // positive. It is 0 when nothing was saved and the report had no Id.
            if (reportInfo.Id > 0)
                result = reportInfo.Id;

            return result;
        }

        /// <summary>
        /// Level-3 balance report, built the same way as the catalogue report but over
        /// sp_INTERFAZ_ContabilidadElectronicaBalanza.
        /// </summary>
        public int getCreateReportContabilidadElectronicaBalanzaCorporativaNiv3()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL myGeneralConfigBAL = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            var myGeneralConfigEntity = myGeneralConfigBAL.GetEntityObject();

            int result = 0;
            // The trailing '3' is a fixed level argument. The Niv2 and Niv1 variants register the
            // same procedure with '2' and '1' under their own report names.
            string paramSQLStatement = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza '{0}', @ANIO, @MES,'3'", myGeneralConfigEntity.CompanyKey.Trim().Replace("'", "''"));
            CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL rptBAL = new CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel3";

            CoreFoundation.eBook.EntityObjects.CLS_ReportInfo reportInfo = rptBAL.GetReport(ReportName);
            if (reportInfo == null || reportInfo.Id <= 0)
            {
                reportInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            }

            reportInfo.Name = ReportName;
            // Only this level's description adds the word Corporativa. The level 2 and level 1
            // reports use their bare report names as descriptions.
            reportInfo.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel3 Corporativa";
            reportInfo.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.StoreProcedure;
            reportInfo.SQLStatement = paramSQLStatement;

            List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> reportQuestionInfo = new List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@MES";
            questionInfo.FilterPrompt = "MesPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            // Each help getter repeats its lookup on every call. Once the help entry exists, it
            // returns that entry's id without creating another, so all reports share one months
            // entry and one years entry.
            questionInfo.HelpId = GetOrCreateMesesHelp();
            reportQuestionInfo.Add(questionInfo);

            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@ANIO";
            questionInfo.FilterPrompt = "AñoPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.DefaultValue = Convert.ToString(DateTime.Now.Year);
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateAniosHelp();
            reportQuestionInfo.Add(questionInfo);

            if (reportInfo.ActualizarPorChk)
            {
                result = rptBAL.Save(reportInfo, reportQuestionInfo);
            }

            if (reportInfo.Id > 0)
                result = reportInfo.Id;

            return result;
        }

        /// <summary>
        /// Level-2 balance report. Apart from the level argument, only the report name and the
        /// description differ from level 3.
        /// </summary>
        public int getCreateReportContabilidadElectronicaBalanzaCorporativaNiv2()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL myGeneralConfigBAL = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            var myGeneralConfigEntity = myGeneralConfigBAL.GetEntityObject();

            int result = 0;
            // Same procedure as the level 3 report, differing only in the fixed level argument
            // '2'.
            string paramSQLStatement = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza '{0}', @ANIO, @MES,'2'", myGeneralConfigEntity.CompanyKey.Trim().Replace("'", "''"));
            CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL rptBAL = new CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();

            // Each level has its own report name, so the three levels are three separate catalogue
            // entries calling one procedure.
            string ReportName = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel2";

            CoreFoundation.eBook.EntityObjects.CLS_ReportInfo reportInfo = rptBAL.GetReport(ReportName);
            if (reportInfo == null || reportInfo.Id <= 0)
            {
                reportInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            }

            reportInfo.Name = ReportName;
            reportInfo.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel2";
            reportInfo.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.StoreProcedure;
            reportInfo.SQLStatement = paramSQLStatement;

            List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> reportQuestionInfo = new List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@MES";
            questionInfo.FilterPrompt = "MesPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateMesesHelp();
            reportQuestionInfo.Add(questionInfo);

            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@ANIO";
            questionInfo.FilterPrompt = "AñoPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.DefaultValue = Convert.ToString(DateTime.Now.Year);
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateAniosHelp();
            reportQuestionInfo.Add(questionInfo);

            if (reportInfo.ActualizarPorChk)
            {
                result = rptBAL.Save(reportInfo, reportQuestionInfo);
            }

            if (reportInfo.Id > 0)
                result = reportInfo.Id;

            return result;
        }

        /// <summary>
        /// Level-1 balance report, the third catalogue entry over the same procedure.
        /// </summary>
        public int getCreateReportContabilidadElectronicaBalanzaCorporativaNiv1()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL myGeneralConfigBAL = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            var myGeneralConfigEntity = myGeneralConfigBAL.GetEntityObject();

            int result = 0;
            // Same procedure again, with the fixed level argument '1'.
            string paramSQLStatement = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza '{0}', @ANIO, @MES,'1'", myGeneralConfigEntity.CompanyKey.Trim().Replace("'", "''"));
            CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL rptBAL = new CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel1";

            CoreFoundation.eBook.EntityObjects.CLS_ReportInfo reportInfo = rptBAL.GetReport(ReportName);
            if (reportInfo == null || reportInfo.Id <= 0)
            {
                reportInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            }

            reportInfo.Name = ReportName;
            reportInfo.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel1";
            reportInfo.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.StoreProcedure;
            reportInfo.SQLStatement = paramSQLStatement;

            List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> reportQuestionInfo = new List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@MES";
            questionInfo.FilterPrompt = "MesPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateMesesHelp();
            reportQuestionInfo.Add(questionInfo);

            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@ANIO";
            questionInfo.FilterPrompt = "AñoPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.DefaultValue = Convert.ToString(DateTime.Now.Year);
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateAniosHelp();
            reportQuestionInfo.Add(questionInfo);

            if (reportInfo.ActualizarPorChk)
            {
                result = rptBAL.Save(reportInfo, reportQuestionInfo);
            }

            if (reportInfo.Id > 0)
                result = reportInfo.Id;

            return result;
        }

        /// <summary>
        /// The statement of the presentation variant has no level argument: it passes company key,
        /// year and month only.
        /// </summary>
        public int getCreateReportContabilidadElectronicaBalanza_PRESENTACION_GARMETRA_RESORTS()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL myGeneralConfigBAL = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            var myGeneralConfigEntity = myGeneralConfigBAL.GetEntityObject();

            int result = 0;
            string paramSQLStatement = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza_PRESENTACION_GARMETRA_RESORTS '{0}', @ANIO, @MES", myGeneralConfigEntity.CompanyKey.Trim().Replace("'", "''"));
            CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL rptBAL = new CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_BalanzaPresentacionEsp";

            CoreFoundation.eBook.EntityObjects.CLS_ReportInfo reportInfo = rptBAL.GetReport(ReportName);
            if (reportInfo == null || reportInfo.Id <= 0)
            {
                reportInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            }

            reportInfo.Name = ReportName;
            reportInfo.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaPresentacionEsp";
            reportInfo.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.StoreProcedure;
            reportInfo.SQLStatement = paramSQLStatement;

            List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> reportQuestionInfo = new List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@MES";
            questionInfo.FilterPrompt = "MesPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateMesesHelp();
            reportQuestionInfo.Add(questionInfo);

            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@ANIO";
            questionInfo.FilterPrompt = "AñoPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.DefaultValue = Convert.ToString(DateTime.Now.Year);
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateAniosHelp();
            reportQuestionInfo.Add(questionInfo);

            if (reportInfo.ActualizarPorChk)
            {
                result = rptBAL.Save(reportInfo, reportQuestionInfo);
            }

            if (reportInfo.Id > 0)
                result = reportInfo.Id;

            return result;
        }

        /// <summary>
        /// This report is registered whether or not the Nomina flag let
        /// VerifyDefaultProceduresPELRETIA create its procedure.
        /// </summary>
        public int getCreateReportContabilidadElectronicaAuxFolios()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL myGeneralConfigBAL = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            var myGeneralConfigEntity = myGeneralConfigBAL.GetEntityObject();

            int result = 0;
            string paramSQLStatement = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaAuxFolios '{0}', @ANIO, @MES", myGeneralConfigEntity.CompanyKey.Trim().Replace("'", "''"));
            CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL rptBAL = new CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_AuxFolios";

            CoreFoundation.eBook.EntityObjects.CLS_ReportInfo reportInfo = rptBAL.GetReport(ReportName);
            if (reportInfo == null || reportInfo.Id <= 0)
            {
                reportInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            }

            reportInfo.Name = ReportName;
            reportInfo.Description = "Contanet_InterfazInsystLORVAVEX_AuxFolios";
            reportInfo.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.StoreProcedure;
            reportInfo.SQLStatement = paramSQLStatement;

            List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> reportQuestionInfo = new List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@MES";
            questionInfo.FilterPrompt = "MesPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateMesesHelp();
            reportQuestionInfo.Add(questionInfo);

            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@ANIO";
            questionInfo.FilterPrompt = "AñoPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.DefaultValue = Convert.ToString(DateTime.Now.Year);
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateAniosHelp();
            reportQuestionInfo.Add(questionInfo);

            if (reportInfo.ActualizarPorChk)
            {
                result = rptBAL.Save(reportInfo, reportQuestionInfo);
            }

            if (reportInfo.Id > 0)
                result = reportInfo.Id;

            return result;
        }

        /// <summary>
        /// Balance variant over the Afectables procedure, with no level argument.
        /// </summary>
        public int getCreateReportContabilidadElectronicaBalanza_Afectables()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL myGeneralConfigBAL = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            var myGeneralConfigEntity = myGeneralConfigBAL.GetEntityObject();

            int result = 0;
            string paramSQLStatement = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza_Afectables '{0}', @ANIO, @MES", myGeneralConfigEntity.CompanyKey.Trim().Replace("'", "''"));
            CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL rptBAL = new CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();

            // The report name contains NivelAfectables, like the level reports, although no level
            // value is passed in the statement.
            string ReportName = "Contanet_InterfazInsystLORVAVEX_BalanzaNivelAfectables";

            CoreFoundation.eBook.EntityObjects.CLS_ReportInfo reportInfo = rptBAL.GetReport(ReportName);
            if (reportInfo == null || reportInfo.Id <= 0)
            {
                reportInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            }

            reportInfo.Name = ReportName;
            reportInfo.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaNivelAfectables";
            reportInfo.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.StoreProcedure;
            reportInfo.SQLStatement = paramSQLStatement;

            List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> reportQuestionInfo = new List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@MES";
            questionInfo.FilterPrompt = "MesPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateMesesHelp();
            reportQuestionInfo.Add(questionInfo);

            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@ANIO";
            questionInfo.FilterPrompt = "AñoPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.DefaultValue = Convert.ToString(DateTime.Now.Year);
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateAniosHelp();
            reportQuestionInfo.Add(questionInfo);

            if (reportInfo.ActualizarPorChk)
            {
                result = rptBAL.Save(reportInfo, reportQuestionInfo);
            }

            if (reportInfo.Id > 0)
                result = reportInfo.Id;

            return result;
        }

        /// <summary>
        /// Registers the report over sp_INTERFAZ_ContabilidadElectronicaCatalogoCtasEnBalanza, with
        /// the usual company key, year and month arguments.
        /// </summary>
        public int getCreateReportContabilidadElectronicaCatalogoCtasEnBalanza()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL myGeneralConfigBAL = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            var myGeneralConfigEntity = myGeneralConfigBAL.GetEntityObject();

            int result = 0;
            string paramSQLStatement = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaCatalogoCtasEnBalanza '{0}', @ANIO, @MES", myGeneralConfigEntity.CompanyKey.Trim().Replace("'", "''"));
            CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL rptBAL = new CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_CatalogoCtasEnBalanza";

            CoreFoundation.eBook.EntityObjects.CLS_ReportInfo reportInfo = rptBAL.GetReport(ReportName);
            if (reportInfo == null || reportInfo.Id <= 0)
            {
                reportInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            }

            reportInfo.Name = ReportName;
            reportInfo.Description = "Contanet_InterfazInsystLORVAVEX_CatalogoCtasEnBalanza";
            reportInfo.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.StoreProcedure;
            reportInfo.SQLStatement = paramSQLStatement;

            List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> reportQuestionInfo = new List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@MES";
            questionInfo.FilterPrompt = "MesPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateMesesHelp();
            reportQuestionInfo.Add(questionInfo);

            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@ANIO";
            questionInfo.FilterPrompt = "AñoPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.DefaultValue = Convert.ToString(DateTime.Now.Year);
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateAniosHelp();
            reportQuestionInfo.Add(questionInfo);

            if (reportInfo.ActualizarPorChk)
            {
                result = rptBAL.Save(reportInfo, reportQuestionInfo);
            }

            if (reportInfo.Id > 0)
                result = reportInfo.Id;

            return result;
        }

        /// <summary>
        /// Registers the report over sp_INTERFAZ_ContabilidadElectronicaPolizas, following the same
        /// steps as the catalogue report.
        /// </summary>
        public int getCreateReportContabilidadElectronicaPolizas()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL myGeneralConfigBAL = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            var myGeneralConfigEntity = myGeneralConfigBAL.GetEntityObject();
            int result = 0;
            string paramSQLStatement = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaPolizas '{0}', @ANIO, @MES", myGeneralConfigEntity.CompanyKey.Trim().Replace("'", "''"));
            CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL rptBAL = new CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_Polizas";

            CoreFoundation.eBook.EntityObjects.CLS_ReportInfo reportInfo = rptBAL.GetReport(ReportName);
            if (reportInfo == null || reportInfo.Id <= 0)
            {
                reportInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            }

            reportInfo.Name = ReportName;
            reportInfo.Description = "Contanet_InterfazInsystLORVAVEX_Polizas";
            reportInfo.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.StoreProcedure;
            reportInfo.SQLStatement = paramSQLStatement;

            List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> reportQuestionInfo = new List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@MES";
            questionInfo.FilterPrompt = "MesPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateMesesHelp();
            reportQuestionInfo.Add(questionInfo);

            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@ANIO";
            questionInfo.FilterPrompt = "AñoPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.DefaultValue = Convert.ToString(DateTime.Now.Year);
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateAniosHelp();
            reportQuestionInfo.Add(questionInfo);

            if (reportInfo.ActualizarPorChk)
            {
                result = rptBAL.Save(reportInfo, reportQuestionInfo);
            }

            if (reportInfo.Id > 0)
                result = reportInfo.Id;

            return result;
        }

        /// <summary>
        /// Registers the report over sp_INTERFAZ_ContabilidadElectronicaGetUUIDsSinAsignar,
        /// following the same steps as the catalogue report.
        /// </summary>
        public int getCreateReportContabilidadElectronicaGetUUIDsSinAsignar()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL myGeneralConfigBAL = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            var myGeneralConfigEntity = myGeneralConfigBAL.GetEntityObject();

            int result = 0;
            string paramSQLStatement = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaGetUUIDsSinAsignar '{0}', @ANIO, @MES", myGeneralConfigEntity.CompanyKey.Trim().Replace("'", "''"));
            CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL rptBAL = new CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_GetUUIDsSinAsignar";

            CoreFoundation.eBook.EntityObjects.CLS_ReportInfo reportInfo = rptBAL.GetReport(ReportName);
            if (reportInfo == null || reportInfo.Id <= 0)
            {
                reportInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            }

            reportInfo.Name = ReportName;
            reportInfo.Description = "Contanet_InterfazInsystLORVAVEX_GetUUIDsSinAsignar";
            reportInfo.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.StoreProcedure;
            reportInfo.SQLStatement = paramSQLStatement;

            List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> reportQuestionInfo = new List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@MES";
            questionInfo.FilterPrompt = "MesPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateMesesHelp();
            reportQuestionInfo.Add(questionInfo);

            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@ANIO";
            questionInfo.FilterPrompt = "AñoPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.DefaultValue = Convert.ToString(DateTime.Now.Year);
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateAniosHelp();
            reportQuestionInfo.Add(questionInfo);

            if (reportInfo.ActualizarPorChk)
            {
                result = rptBAL.Save(reportInfo, reportQuestionInfo);
            }

            if (reportInfo.Id > 0)
                result = reportInfo.Id;

            return result;
        }

        /// <summary>
        /// Registers the report over sp_INTERFAZ_ContabilidadElectronicaAuxCuentas, following the
        /// same steps as the catalogue report.
        /// </summary>
        public int getCreateReportContabilidadElectronicaAuxCuentas()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL myGeneralConfigBAL = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            var myGeneralConfigEntity = myGeneralConfigBAL.GetEntityObject();
            int result = 0;
            string paramSQLStatement = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaAuxCuentas '{0}', @ANIO, @MES", myGeneralConfigEntity.CompanyKey.Trim().Replace("'", "''"));
            CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL rptBAL = new CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_AuxCuentas";

            CoreFoundation.eBook.EntityObjects.CLS_ReportInfo reportInfo = rptBAL.GetReport(ReportName);
            if (reportInfo == null || reportInfo.Id <= 0)
            {
                reportInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            }

            reportInfo.Name = ReportName;
            reportInfo.Description = "Contanet_InterfazInsystLORVAVEX_AuxCuentas";
            reportInfo.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.StoreProcedure;
            reportInfo.SQLStatement = paramSQLStatement;

            List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> reportQuestionInfo = new List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@MES";
            questionInfo.FilterPrompt = "MesPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateMesesHelp();
            reportQuestionInfo.Add(questionInfo);

            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@ANIO";
            questionInfo.FilterPrompt = "AñoPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.DefaultValue = Convert.ToString(DateTime.Now.Year);
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateAniosHelp();
            reportQuestionInfo.Add(questionInfo);

            if (reportInfo.ActualizarPorChk)
            {
                result = rptBAL.Save(reportInfo, reportQuestionInfo);
            }

            if (reportInfo.Id > 0)
                result = reportInfo.Id;

            return result;
        }

        /// <summary>
        /// Its procedure was created with the unassigned-UUID table name fixed in its body. This
        /// report therefore reads whatever table VerifyDefaultProceduresPELRETIA resolved when it
        /// created that procedure.
        /// </summary>
        public int getCreateReportContabilidadElectronicaAuditaNETvsContaNET()
        {
            int result = 0;
            // This procedure takes no company key, only year and month, so the configuration is
            // not read here.
            string paramSQLStatement = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaAuditaNETvsContaNET @ANIO, @MES");
            CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL rptBAL = new CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();

            string ReportName = "Contanet_InterfazInsystLORVAVEX_AuditaNETvsContaNET";

            CoreFoundation.eBook.EntityObjects.CLS_ReportInfo reportInfo = rptBAL.GetReport(ReportName);
            if (reportInfo == null || reportInfo.Id <= 0)
            {
                reportInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            }

            reportInfo.Name = ReportName;
            reportInfo.Description = "Contanet_InterfazInsystLORVAVEX_AuditaNETvsContaNET";
            reportInfo.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.StoreProcedure;
            reportInfo.SQLStatement = paramSQLStatement;

            List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> reportQuestionInfo = new List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@MES";
            questionInfo.FilterPrompt = "MesPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateMesesHelp();
            reportQuestionInfo.Add(questionInfo);

            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@ANIO";
            questionInfo.FilterPrompt = "AñoPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.DefaultValue = Convert.ToString(DateTime.Now.Year);
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateAniosHelp();
            reportQuestionInfo.Add(questionInfo);

            if (reportInfo.ActualizarPorChk)
            {
                result = rptBAL.Save(reportInfo, reportQuestionInfo);
            }

            if (reportInfo.Id > 0)
                result = reportInfo.Id;

            return result;
        }

        /// <summary>
        /// Registers the report over SP_ContaNET_Auditoria_VsAuditaNET, the procedure installed by
        /// VerifyDefaultProcedures rather than by the PELRETIA method. Like the previous report, it
        /// reads no configuration.
        /// </summary>
        public int getCreateReportContaNETAuditoriaVsAuditaNET()
        {
            int result = 0;
            // Four filters are passed by name. Each one needs a question below with the same
            // FilterName.
            string paramSQLStatement = string.Format("EXEC SP_ContaNET_Auditoria_VsAuditaNET @ANIO, @MES, @PORFECHATIMBRADO, @ORIGEN");
            CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL rptBAL = new CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();

            string ReportName = "Contanet_Auditoria_ContaNETvsAuditaNET";

            CoreFoundation.eBook.EntityObjects.CLS_ReportInfo reportInfo = rptBAL.GetReport(ReportName);
            if (reportInfo == null || reportInfo.Id <= 0)
            {
                reportInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            }

            reportInfo.Name = ReportName;
            // Unlike the other reports, the description is free text instead of the report name.
            reportInfo.Description = "ContaNET Auditoria UUIDs Polizas vs AuditaNET";
            reportInfo.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.StoreProcedure;
            reportInfo.SQLStatement = paramSQLStatement;

            // Month and year come first, as in the other reports, followed by the two extra
            // prompts.
            List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> reportQuestionInfo = new List<CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@MES";
            questionInfo.FilterPrompt = "MesPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateMesesHelp();
            reportQuestionInfo.Add(questionInfo);

            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@ANIO";
            questionInfo.FilterPrompt = "AñoPeriodo";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.DefaultValue = Convert.ToString(DateTime.Now.Year);
            questionInfo.Obligatorio = true;
            questionInfo.HelpId = GetOrCreateAniosHelp();
            reportQuestionInfo.Add(questionInfo);

            // These two prompts have no help table attached, so the user enters the values
            // directly. PORFECHATIMBRADO is numeric and ORIGEN is text.
            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@PORFECHATIMBRADO";
            questionInfo.FilterPrompt = "PORFECHATIMBRADO";
            questionInfo.FieldType = "NUMERO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            reportQuestionInfo.Add(questionInfo);

            questionInfo = new CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            questionInfo.FilterName = "@ORIGEN";
            questionInfo.FilterPrompt = "ORIGEN";
            questionInfo.FieldType = "TEXTO";
            questionInfo.CompareOperator = "=";
            questionInfo.Obligatorio = true;
            reportQuestionInfo.Add(questionInfo);

            if (reportInfo.ActualizarPorChk)
            {
                result = rptBAL.Save(reportInfo, reportQuestionInfo);
            }

            if (reportInfo.Id > 0)
                result = reportInfo.Id;

            return result;
        }

        /// <summary>
        /// Builds the bracketed prefix used to reach the PELRETIA tables. Examples: server "S1" with
        /// database "D1" gives "[S1].[D1]". A blank server with database "D1" gives "[D1]". Server
        /// "S1" with a blank database gives an empty string. Names are wrapped in brackets as they
        /// are, without escaping.
        /// </summary>
        private string BuildParamServerPELRETIA(LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info, bool getNominaDataBase = false)
        {
            // The argument must be non-null, because every branch reads its fields.
            // Whitespace-only values count as blank, while non-blank values go into the brackets
            // untrimmed. For example, a blank server with database " D1" gives "[ D1]", and the
            // caller's Trim does not reach inside the brackets.
            string _BuildParamServer = string.Empty;

            // Each test picks the payroll or the main field depending on getNominaDataBase, so one
            // method serves both sets of settings.
            if (!string.IsNullOrWhiteSpace(getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaServer : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaServer))
            {
                if (!string.IsNullOrWhiteSpace(getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaDataBase : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaDataBase))
                {
                    _BuildParamServer = string.Format("[{0}].[{1}]", (getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaServer : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaServer), (getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaDataBase : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaDataBase));
                }
            }
            else if (!string.IsNullOrWhiteSpace(getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaDataBase : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaDataBase))
            {
                _BuildParamServer = string.Format("[{0}]", (getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaDataBase : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaDataBase));
            }

            return _BuildParamServer;
        }

        /// <summary>
        /// Returns the id of the "AYUDA-Anios" help entry, creating it when no entry with that
        /// description exists. When several entries match, the first one wins. It returns 0 when
        /// the Anios table is not found, and then nothing is created.
        /// </summary>
        private int GetOrCreateAniosHelp()
        {
            CoreFoundation.eBOOK.BusinessLayer.CLS_Book myBookBAL = new CoreFoundation.eBOOK.BusinessLayer.CLS_Book();
            CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA myDataMaestra = new CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA();

            // Only an existing header table is used. This method adds a help entry over that table
            // and never creates the table itself.
            string numTabEst = myDataMaestra.GetHeaderTableName("Anios");
            int help_ID = 0;

            // IsNullOrEmpty is the test, so a whitespace-only table name still goes on to the
            // lookup and the creation.
            if (!string.IsNullOrEmpty(numTabEst))
            {
                CoreFoundation.eBook.DataLayer.CLS_HELP help = new CoreFoundation.eBook.DataLayer.CLS_HELP();
                // This object first serves as the search criteria. When nothing matches, it
                // becomes the row that is inserted, after its other fields are filled.
                CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo TE_Settings = new CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo() { Description = "AYUDA-Anios" };
                List<CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo> TE_Settings_Search = help.FindBy(TE_Settings);
                // A null result is handled like an empty list and leads to creation.
                if (TE_Settings_Search != null && TE_Settings_Search.Count > 0)
                {
                    help_ID = TE_Settings_Search[0].Id;
                }
                else
                {
                    // Code is "AF4-" followed by the table's book id; for example, book id 12
                    // gives "AF4-12".
                    TE_Settings.Field1 = "NumeroAnio"; TE_Settings.Code = string.Format("AF4-{0}", myDataMaestra.GetBookIdbyTableName(numTabEst));
                    // TableName ties the help entry to the resolved header table name, not to the
                    // literal catalogue name Anios.
                    TE_Settings.Header1 = "Número De Anio"; TE_Settings.TableName = numTabEst;
                    // The insert goes through the CLS_TAB_EST view of the help object, and its
                    // returned id becomes the help id.
                    TE_Settings.Id = ((CoreFoundation.eBook.DataLayer.CLS_TAB_EST)help).Insert(TE_Settings);
                    // Whatever id Insert returns, including 0 or a negative value, becomes the
                    // HelpId of the year prompt in the report being registered.
                    help_ID = TE_Settings.Id;
                }
            }

            return help_ID;
        }

        /// <summary>
        /// Same lookup-or-create pattern for "AYUDA-Meses". This one has two columns: month number
        /// and month name.
        /// </summary>
        private int GetOrCreateMesesHelp()
        {
            CoreFoundation.eBOOK.BusinessLayer.CLS_Book myBookBAL = new CoreFoundation.eBOOK.BusinessLayer.CLS_Book();
            CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA myDataMaestra = new CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA();

            // The months header table is resolved by its catalogue name. When it is missing, 0 is
            // returned, as for the years help.
            string numTabEst = myDataMaestra.GetHeaderTableName("Meses");
            int help_ID = 0;

            if (!string.IsNullOrEmpty(numTabEst))
            {

                CoreFoundation.eBook.DataLayer.CLS_HELP help = new CoreFoundation.eBook.DataLayer.CLS_HELP();
                CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo TE_Settings = new CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo() { Description = "AYUDA-Meses" };
                List<CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo> TE_Settings_Search = help.FindBy(TE_Settings);
                if (TE_Settings_Search != null && TE_Settings_Search.Count > 0)
                {
                    help_ID = TE_Settings_Search[0].Id;
                }
                else
                {
                    // Code uses the same AF4- prefix as the years help, so the two entries differ
                    // only by their table's book id. For example, book ids 12 and 13 give AF4-12
                    // and AF4-13.
                    TE_Settings.Field1 = "NumeroMes"; TE_Settings.Field2 = "NombreMes"; TE_Settings.Code = string.Format("AF4-{0}", myDataMaestra.GetBookIdbyTableName(numTabEst));
                    TE_Settings.Header1 = "Número De Mes"; TE_Settings.Header2 = "Nombre De Mes"; TE_Settings.TableName = numTabEst;
                    // The insert goes through the same CLS_TAB_EST view as in the years help, and
                    // its returned id is used unchanged.
                    TE_Settings.Id = ((CoreFoundation.eBook.DataLayer.CLS_TAB_EST)help).Insert(TE_Settings);
                    help_ID = TE_Settings.Id;
                }
            }

            return help_ID;
        }

        /// <summary>
        /// The function is always executed. ALTER is used when an object named
        /// RemoveNonAlphaCharacters already exists and CREATE otherwise, so every run refreshes the
        /// body.
        /// </summary>
        public void VerifyDefaultFunctions()
        {
            try
            {
                // The whole function is built as one batch. CREATE or ALTER FUNCTION must be the
                // only statement in its batch, and nothing else is appended to this text.
                StringBuilder mySql = new StringBuilder();
                //Remove NonAlphaCharacters
                if (verifyIfStoredExists("RemoveNonAlphaCharacters"))
                {
                    // ALTER keeps the object's id and any permissions granted on the function,
                    // which dropping and recreating it would not.
                    mySql.AppendLine("ALTER Function [dbo].[RemoveNonAlphaCharacters](@Temp VarChar(1000))");
                }
                else
                {
                    // CREATE path for a database that lacks the object. The rest of the script is
                    // identical for both paths.
                    mySql.AppendLine("CREATE Function [dbo].[RemoveNonAlphaCharacters](@Temp VarChar(1000))");
                }

                // Input and output are limited to 1000 characters, and longer input is cut by the
                // varchar(1000) parameter.
                mySql.AppendLine("Returns VarChar(1000)");
                mySql.AppendLine("AS");
                mySql.AppendLine("Begin");
                // The commented-out line below holds a letters-only pattern that is not applied.
                // Only the assignment after it takes effect.
                mySql.AppendLine("    Declare @KeepValues as varchar(50)");
                mySql.AppendLine("    --Set @KeepValues = '%[^a-z]%'");
                // Any character outside letters, digits, dot and space is removed one at a time,
                // with one Stuff call per loop pass. Example: "ab-c_1" becomes "abc1". Whether
                // upper-case letters match a-z depends on the column collation.
                mySql.AppendLine("    Set @KeepValues = '%[^a-z0-9. ]%'");
                // Each pass removes exactly one character, so a string with n unwanted characters
                // takes n passes. For example, "a#b#" takes two. A string with nothing to remove
                // skips the loop.
                mySql.AppendLine("    While PatIndex(@KeepValues, @Temp) > 0");
                // Stuff replaces the one character at the found position with an empty string, so
                // @Temp is one character shorter after each pass.
                mySql.AppendLine("        Set @Temp = Stuff(@Temp, PatIndex(@KeepValues, @Temp), 1, '')");
                mySql.AppendLine("    --Tratar de eliminar espacios en blanco extra entre palabras");
                // Runs of spaces collapse to one through a CHAR(8) marker. Example: "a   b"
                // becomes "a b". The step above has already stripped CHAR(8) from the input, so
                // the marker cannot collide with real data.
                mySql.AppendLine("    set @Temp= LTRIM(RTRIM(REPLACE(REPLACE(REPLACE(@Temp, ' ', CHAR(8)+' '), ' '+CHAR(8), ''), CHAR(8)+' ', ' ')))");
                // A null input never enters the loop, because PatIndex on null gives null and the
                // condition is not true. Replace and the trims also keep it null, so null comes
                // back.
                mySql.AppendLine("    Return @Temp");
                mySql.AppendLine("End");

                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql.ToString(), this.ConnectionString);
            }
            catch (Exception ex)
            {
                // Only the message is rethrown. Callers get a plain Exception without the original
                // type or stack.
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Installs or refreshes four scalar functions that read tax amounts from a CFDI XML. Each
        /// one is rebuilt on every run via ALTER or CREATE.
        /// </summary>
        public void VerifyDefaultFunctionsImpuestos()
        {
            // The four functions are installed in order inside one try block. A failure in one
            // stops the rest, while the earlier ones stay applied.
            try
            {
                //Obten impuesto retenido por clave impuesto
                StringBuilder mySql = new StringBuilder();
                // Each function gets its own existence check and a new builder, so nothing from
                // the previous script carries into the next one.
                if (verifyIfStoredExists("fnt_ObtenImpuestoRetenido_PorClaveImpuesto"))
                {
                    mySql.AppendLine("ALTER Function [dbo].[fnt_ObtenImpuestoRetenido_PorClaveImpuesto]");
                }
                else
                {
                    mySql.AppendLine("CREATE Function [dbo].[fnt_ObtenImpuestoRetenido_PorClaveImpuesto]");
                }
                mySql.AppendLine("(");
                // @ClaveImpuesto is nvarchar(5), so a longer key is cut to five characters before
                // it is compared.
                mySql.AppendLine("    @CFDXML xml, @ClaveImpuesto nvarchar(5)");
                mySql.AppendLine(")");
                // Results are float, so decimal amounts such as 0.1 come back approximated.
                mySql.AppendLine("RETURNS float");
                mySql.AppendLine("AS");
                mySql.AppendLine("BEGIN");
                mySql.AppendLine("    declare @Result float;");
                // The declare line above ends in a semicolon because a WITH clause must start a
                // new statement. Without it the batch does not parse.
                mySql.AppendLine("    WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                mySql.AppendLine("    --@CFDXML.value('(cfdi:Comprobante/cfdi:Conceptos/cfdi:Concepto[@NoIdentificacion=sql:variable(\"@ClaveProducto\")]/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Impuesto=sql:variable(\"@ClaveImpuesto\")]/@Importe)[1]', 'float');");
                // Returns the Importe of the first document-level Retencion whose Impuesto equals
                // the given key. It returns 0 when there is no match. Only elements in the cfd/3
                // namespace are seen, so a document in another namespace also yields 0.
                mySql.AppendLine("    select @Result = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/cfdi:Retenciones/cfdi:Retencion[@Impuesto=sql:variable(\"@ClaveImpuesto\")]/@Importe)[1]', 'float');");
                mySql.AppendLine("    return isnull(@Result,0);");
                mySql.AppendLine("END");
                // Each function is executed as soon as its text is complete, before the next one
                // is built.
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql.ToString(), this.ConnectionString);


                //Obten impuestos retenidos
                mySql = new StringBuilder();
                if (verifyIfStoredExists("fnt_ObtenImpuestosRetenidos"))
                {
                    mySql.AppendLine("ALTER Function [dbo].[fnt_ObtenImpuestosRetenidos] ");
                }
                else
                {
                    mySql.AppendLine("CREATE Function [dbo].[fnt_ObtenImpuestosRetenidos] ");
                }
                mySql.AppendLine("(");
                mySql.AppendLine("    @CFDXML xml");
                mySql.AppendLine(")");
                mySql.AppendLine("RETURNS float");
                mySql.AppendLine("AS");
                mySql.AppendLine("BEGIN");
                mySql.AppendLine("    DECLARE @ImpuestosRetenidos float;");
                mySql.AppendLine("    declare @Version float;");
                mySql.AppendLine("    WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                mySql.AppendLine("    select @Version = @CFDXML.value('(cfdi:Comprobante/@version)[1]', 'float');");
                mySql.AppendLine("    --if (@Version = '3.2') --or @Version = '3.3')");
                mySql.AppendLine("    --begin");
                // WITH XMLNAMESPACES covers only the statement it starts, so this second query
                // needs its own declaration.
                mySql.AppendLine("        WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                mySql.AppendLine("        --select @IvaTrasladado = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Tasa=\"16\"]/@importe)[1]', 'float');");
                // Reads the document-level TotalImpuestosRetenidos attribute. The result is 0 when
                // the attribute is absent.
                mySql.AppendLine("        select @ImpuestosRetenidos = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/@TotalImpuestosRetenidos)[1]', 'float');");
                mySql.AppendLine("        ----if (@ImpuestosRetenidos = 0)");
                mySql.AppendLine("        ----\tbegin");
                mySql.AppendLine("        ----\t\tWITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                mySql.AppendLine("        ----\t\tselect @ImpuestosRetenidos = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/@totalImpuestosRetenidos)[1]', 'float');");
                mySql.AppendLine("        ----\tend");
                mySql.AppendLine("    --else");
                mySql.AppendLine("    --\tset @ImpuestosRetenidos = 0;");
                mySql.AppendLine("    -- Return the result of the function");
                // Comment lines inside the script are sent to SQL Server as they are and become
                // part of the stored function text.
                mySql.AppendLine("    RETURN isnull(@ImpuestosRetenidos, 0)");
                mySql.AppendLine("END");
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql.ToString(), this.ConnectionString);


                //Obten impuesto trasladado por clave impuesto
                mySql = new StringBuilder();
                if (verifyIfStoredExists("fnt_ObtenImpuestoTrasladado_PorClaveImpuesto"))
                {
                    mySql.AppendLine("ALTER Function [dbo].[fnt_ObtenImpuestoTrasladado_PorClaveImpuesto]");
                }
                else
                {
                    mySql.AppendLine("CREATE Function [dbo].[fnt_ObtenImpuestoTrasladado_PorClaveImpuesto]");
                }
                mySql.AppendLine("(");
                mySql.AppendLine("    @CFDXML xml, @ClaveImpuesto nvarchar(5)");
                mySql.AppendLine(")");
                mySql.AppendLine("RETURNS float");
                mySql.AppendLine("AS");
                mySql.AppendLine("BEGIN");
                mySql.AppendLine("    declare @Result float;");
                mySql.AppendLine("    WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                mySql.AppendLine("    --@CFDXML.value('(cfdi:Comprobante/cfdi:Conceptos/cfdi:Concepto[@NoIdentificacion=sql:variable(\"@ClaveProducto\")]/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Impuesto=sql:variable(\"@ClaveImpuesto\")]/@Importe)[1]', 'float');");
                // Same as the withheld-tax function but over Traslados: the first matching
                // Traslado's Importe, or 0.
                mySql.AppendLine("    select @Result = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Impuesto=sql:variable(\"@ClaveImpuesto\")]/@Importe)[1]', 'float');");
                mySql.AppendLine("    return isnull(@Result,0);");
                mySql.AppendLine("END");
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql.ToString(), this.ConnectionString);



                //Obten Iva Trasladado
                mySql = new StringBuilder();
                // Unlike the two key-based functions, this one takes only the XML, and the tax key
                // is fixed inside the script.
                if (verifyIfStoredExists("fnt_ObtenIvaTrasladado"))
                {
                    mySql.AppendLine("ALTER Function [dbo].[fnt_ObtenIvaTrasladado] ");
                }
                else
                {
                    mySql.AppendLine("CREATE Function [dbo].[fnt_ObtenIvaTrasladado] ");
                }
                mySql.AppendLine("(");
                mySql.AppendLine("    @CFDXML xml");
                mySql.AppendLine(")");
                mySql.AppendLine("RETURNS float");
                mySql.AppendLine("AS");
                mySql.AppendLine("BEGIN");
                mySql.AppendLine("    DECLARE @IvaTrasladado float;");
                mySql.AppendLine("    declare @Version float;");
                mySql.AppendLine("    WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                // The blank line and the commented query between WITH XMLNAMESPACES and the select
                // are ignored by the parser, so the namespace still applies to the sum query.
                mySql.AppendLine();
                mySql.AppendLine("    --select @IvaTrasladado = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Tasa=\"16\"]/@importe)[1]', 'float');");
                // Returns the sum of the document-level Traslado amounts whose Impuesto is VAT
                // (key 002), or 0 when there is none.
                mySql.AppendLine("    select @IvaTrasladado = @CFDXML.value('sum(cfdi:Comprobante/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Impuesto=\"002\"]/@Importe)', 'float');");
                // sum over no matching nodes yields 0. A null XML input makes the value call
                // return null, which isnull also turns into 0.
                mySql.AppendLine("RETURN isnull(@IvaTrasladado, 0)");
                mySql.AppendLine("END");

                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySql.ToString(), this.ConnectionString);
            }
            catch (Exception ex)
            {
                // The message does not say which of the four functions failed.
                throw new Exception(ex.Message);
            }
        }

    }
}

/*
 * Prepares a SQL Server database for the electronic-accounting interface reports and registers
 * those reports in the report catalog. VerifyDefaultProcedures reads the company configuration and
 * resolves book table names and ids. It fills placeholders in SQL scripts kept as project
 * resources and runs each script only when no object of that name exists yet. The two
 * VerifyDefaultFunctions methods instead create or alter their scalar functions on every call. The
 * getCreateReport methods store an EXEC statement for one of those procedures, plus required month
 * and year prompts whose lookup helps are found or created first. The direct SqlHelper calls use
 * ConnectionString, which the constructor sets from global configuration.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer
{
    /// <summary>
    /// Holds no state besides ConnectionString. Each method creates its own configuration, catalog
    /// and data-layer helpers, so the methods do not depend on one another's calls. A registered
    /// report can only run successfully once the procedure named in its EXEC text has been
    /// installed in the database it queries.
    /// </summary>
    public class CLS_Reports_BAL
    {
        /// <summary>
        /// Copies the global system connection string once. Later changes to the global value do
        /// not reach this instance, but the public setter can point it at another database before
        /// any method runs.
        /// </summary>
        public CLS_Reports_BAL()
        {
            //Inicializa a los atributos de la clase con la configuración de la Base de Datos.
            ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString;
        }
        #region Atributos
        /// <summary>
        /// Read by verifyIfStoredExists and by each direct SqlHelper call in this class. The
        /// catalog, configuration and report helper classes created inside the methods are not
        /// given this value.
        /// </summary>
        public string ConnectionString { get; set; }
        #endregion
        #region Eventos
        /// <summary>
        /// Answers whether any row in sysobjects carries the given name, whatever the object type,
        /// so a table or view with the same name as a procedure or function also counts as
        /// existing. The install methods use the answer to decide between skipping a script, CREATE
        /// and ALTER.
        /// </summary>
        public Boolean verifyIfStoredExists(string StoredName)
        {
            try
            {
                StringBuilder sb = new StringBuilder();
                // Single quotes are doubled so the name stays inside the string literal; for
                // example, sp_a'b becomes sp_a''b. A null name is turned into an empty string
                // before escaping, so it does not throw at this point.
                sb.AppendLine("IF EXISTS (SELECT * FROM sysobjects WHERE name='" + (StoredName ?? "").Replace("'", "''") + "') BEGIN");
                sb.AppendLine("SELECT 1");
                sb.AppendLine("END");
                sb.AppendLine("ELSE BEGIN");
                sb.AppendLine("SELECT 0");
                sb.AppendLine("END");
                // The batch yields a single 1 or 0. ExecuteScalar returns that first column of the
                // first row, and Convert.ToBoolean maps 1 to true and 0 to false.
                return Convert.ToBoolean(LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sb.ToString(), ConnectionString));
            }
            catch (Exception ex)
            {
                // Any failure, including an unreachable server, is rethrown as a plain Exception
                // that carries only the message text. Callers therefore cannot catch it by the
                // original exception type, and the original stack is not attached.
                throw new Exception(ex.Message);
            }
        }
        /// <summary>
        /// Builds and installs the interface stored procedures in a fixed sequence, each as its own
        /// ExecuteNonQuery call with nothing wrapping them in one transaction. If a script fails
        /// partway, the procedures installed before it stay in place and the later ones are not
        /// attempted.
        /// </summary>
        public void VerifyDefaultProcedures()
        {
            LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA CLS_MAESTRA_DAL = new LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA();
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_Bal = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            // The configuration entity is read once and shared by every script built below.
            // CompanyRFC is trimmed in each block, so it must be non-null or the first Replace
            // throws before anything is installed.
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_Bal.GetEntityObject();
            // The main server prefix takes the form "[SRV].[DB]" or "[DB]", or is an empty string.
            // It fills _$SERVERANDDATABASE$_ in each script except the AuditaNETvsContaNET one.
            string PelretiaServerAndDB = BuildParamServerPELRETIA(GeneralConfigLORVAVEX_PELRETIA_Info, false);

            // Each pair maps a logical book name to its physical header table and then to that
            // table's book id, and the pairs fill the table and id placeholders of the scripts
            // below. The Balanza table name is shared by four scripts, and the Catalogo, Polizas
            // and UUIDs names by two each. A null name only throws when its own script is built,
            // which can happen after earlier procedures are already installed.
            string ContaNETCatalogo = CLS_MAESTRA_DAL.GetHeaderTableName("ContaNET_CatalogoSAT");
            int ContaNETCatalogoID = CLS_MAESTRA_DAL.GetBookIdbyTableName(ContaNETCatalogo);
            string ContaNETBalanza = CLS_MAESTRA_DAL.GetHeaderTableName("ContaNET_BalanzaSAT");
            int ContaNETBalanzaID = CLS_MAESTRA_DAL.GetBookIdbyTableName(ContaNETBalanza);
            string ContaNETPolizas = CLS_MAESTRA_DAL.GetHeaderTableName("ContaNET_NewPolizasSAT");
            int ContaNETPolizasID = CLS_MAESTRA_DAL.GetBookIdbyTableName(ContaNETPolizas);
            // The AuxFolios table and id are looked up even when Nomina is not 1, in which case
            // they are never substituted.
            string ContaNETAuxFolios = CLS_MAESTRA_DAL.GetHeaderTableName("ContaNET_AuxFolios");
            int ContaNETAuxFoliosID = CLS_MAESTRA_DAL.GetBookIdbyTableName(ContaNETAuxFolios);
            string ContaNETAuxCuentas = CLS_MAESTRA_DAL.GetHeaderTableName("AuxiliarDeCuentas");
            int ContaNETAuxCuentasID = CLS_MAESTRA_DAL.GetBookIdbyTableName(ContaNETAuxCuentas);
            string ContaNETGetUUIDsSinAsignar = CLS_MAESTRA_DAL.GetHeaderTableName("ContanetGARMETRA_UUIDsSob");
            int ContaNETGetUUIDsSinAsignarID = CLS_MAESTRA_DAL.GetBookIdbyTableName(ContaNETGetUUIDsSinAsignar);

            // StoredProcedure is reused, but each block starts over from a fresh resource string,
            // so no substituted text carries from one script into the next.
            string StoredProcedure = "";
            // string.Replace swaps every occurrence of a token and ignores tokens the resource
            // does not contain. A token that a resource holds but that is not replaced here stays
            // in the SQL text literally.
            StoredProcedure = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaCatalogo.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            StoredProcedure = StoredProcedure.Replace("_$SERVERANDDATABASE$_", PelretiaServerAndDB.Trim());
            StoredProcedure = StoredProcedure.Replace("_$CATALOGOCONTANET$_", ContaNETCatalogo.Trim());
            StoredProcedure = StoredProcedure.Replace("_$CATALOGOCONTANETID$_", ContaNETCatalogoID.ToString().Trim());
            // Existence is checked by name only, and an existing procedure is left untouched.
            // Edits to a resource script, or a changed RFC, server or table name, reach the
            // database only after the old procedure has been dropped. The script text is still
            // built on each call even when it is skipped.
            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaCatalogo"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(StoredProcedure, ConnectionString);


            // The Balanza script takes the same RFC and main server prefix, plus the Balanza table
            // name and its book id.
            StoredProcedure = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaBalanza.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            StoredProcedure = StoredProcedure.Replace("_$SERVERANDDATABASE$_", PelretiaServerAndDB.Trim());
            StoredProcedure = StoredProcedure.Replace("_$BALANZACONTANET$_", ContaNETBalanza.Trim());
            StoredProcedure = StoredProcedure.Replace("_$BALANZACONTANETID$_", ContaNETBalanzaID.ToString().Trim());
            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaBalanza"))
                //Grabar el Stored Procedure
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(StoredProcedure, ConnectionString);

            // The presentation variant is filled with exactly the same four values as the plain
            // Balanza script; only the resource text and the procedure name differ.
            StoredProcedure = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaBalanza_PRESENTACION_GARMETRA_RESORTS.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            StoredProcedure = StoredProcedure.Replace("_$SERVERANDDATABASE$_", PelretiaServerAndDB.Trim());
            StoredProcedure = StoredProcedure.Replace("_$BALANZACONTANET$_", ContaNETBalanza.Trim());
            StoredProcedure = StoredProcedure.Replace("_$BALANZACONTANETID$_", ContaNETBalanzaID.ToString().Trim());
            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaBalanza_PRESENTACION_GARMETRA_RESORTS"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(StoredProcedure, ConnectionString);


            // Only a Nomina value of exactly 1 installs the AuxFolios procedure; any other value
            // skips it. The AuxFolios report registered further down is created either way, so
            // without Nomina it names a procedure this class has not installed.
            if (GeneralConfigLORVAVEX_PELRETIA_Info.Nomina == 1)
            {
                // Built from the Nomina server and database fields. For example,
                // NominaPelretiaServer "N1" with NominaPelretiaDataBase "ND" gives "[N1].[ND]". It
                // is empty when the Nomina database field is blank.
                string NominaPelretiaServerAndDB = BuildParamServerPELRETIA(GeneralConfigLORVAVEX_PELRETIA_Info, true);
                StoredProcedure = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaAuxFolios.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
                // This script receives two prefixes: the main one here and the Nomina one two
                // steps below. Both are trimmed before substitution.
                StoredProcedure = StoredProcedure.Replace("_$SERVERANDDATABASE$_", PelretiaServerAndDB.Trim());
                // NominaPelretiaCompanyKey is trimmed, so it must be set whenever Nomina is 1.
                StoredProcedure = StoredProcedure.Replace("_$COMPANYKEYNOMINA$_", GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaCompanyKey.Trim());
                StoredProcedure = StoredProcedure.Replace("_$SERVERANDDATABASENOMINA$_", NominaPelretiaServerAndDB.Trim());
                StoredProcedure = StoredProcedure.Replace("_$AUXFOLIOSCONTANET$_", ContaNETAuxFolios.Trim());
                StoredProcedure = StoredProcedure.Replace("_$AUXFOLIOSCONTANETID$_", ContaNETAuxFoliosID.ToString().Trim());
                if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaAuxFolios"))
                    LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(StoredProcedure, ConnectionString);
            }


            //sp_INTERFAZ_ContabilidadElectronicaBalanza_Afectables
            StoredProcedure = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaBalanza_Afectables.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            StoredProcedure = StoredProcedure.Replace("_$SERVERANDDATABASE$_", PelretiaServerAndDB.Trim());
            StoredProcedure = StoredProcedure.Replace("_$BALANZACONTANET$_", ContaNETBalanza.Trim());
            StoredProcedure = StoredProcedure.Replace("_$BALANZACONTANETID$_", ContaNETBalanzaID.ToString().Trim());
            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaBalanza_Afectables"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(StoredProcedure, ConnectionString);

            //sp_INTERFAZ_ContabilidadElectronicaCatalogoCtasEnBalanza
            StoredProcedure = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaCatalogoCtasEnBalanza.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            StoredProcedure = StoredProcedure.Replace("_$SERVERANDDATABASE$_", PelretiaServerAndDB.Trim());
            StoredProcedure = StoredProcedure.Replace("_$CATALOGOCONTANET$_", ContaNETCatalogo.Trim());
            StoredProcedure = StoredProcedure.Replace("_$CATALOGOCONTANETID$_", ContaNETCatalogoID.ToString().Trim());
            StoredProcedure = StoredProcedure.Replace("_$BALANZACONTANET$_", ContaNETBalanza.Trim());
            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaCatalogoCtasEnBalanza"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(StoredProcedure, ConnectionString);

            //sp_INTERFAZ_ContabilidadElectronicaPolizas
            StoredProcedure = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaPolizas.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            StoredProcedure = StoredProcedure.Replace("_$SERVERANDDATABASE$_", PelretiaServerAndDB.Trim());
            StoredProcedure = StoredProcedure.Replace("_$POLIZASCONTANET$_", ContaNETPolizas.Trim());
            StoredProcedure = StoredProcedure.Replace("_$POLIZASCONTANETID$_", ContaNETPolizasID.ToString().Trim());
            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaPolizas"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(StoredProcedure, ConnectionString);

            //sp_INTERFAZ_ContabilidadElectronicaGetUUIDsSinAsignar
            StoredProcedure = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaGetUUIDsSinAsignar.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            StoredProcedure = StoredProcedure.Replace("_$SERVERANDDATABASE$_", PelretiaServerAndDB.Trim());
            StoredProcedure = StoredProcedure.Replace("_$UUIDSSINASIGNARCONTANET$_", ContaNETGetUUIDsSinAsignar.Trim());
            StoredProcedure = StoredProcedure.Replace("_$UUIDSSINASIGNARCONTANETID$_", ContaNETGetUUIDsSinAsignarID.ToString().Trim());
            StoredProcedure = StoredProcedure.Replace("_$POLIZASCONTANET$_", ContaNETPolizas.Trim());
            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaGetUUIDsSinAsignar"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(StoredProcedure, ConnectionString);

            //sp_INTERFAZ_ContabilidadElectronicaAuxCuentas
            StoredProcedure = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaAuxCuentas.Replace("_$RFC$_", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyRFC.Trim());
            StoredProcedure = StoredProcedure.Replace("_$SERVERANDDATABASE$_", PelretiaServerAndDB.Trim());
            StoredProcedure = StoredProcedure.Replace("_$AUXCUENTASCONTANET$_", ContaNETAuxCuentas.Trim());
            StoredProcedure = StoredProcedure.Replace("_$AUXCUENTASCONTANETID$_", ContaNETAuxCuentasID.ToString().Trim());
            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaAuxCuentas"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(StoredProcedure, ConnectionString);

            //sp_INTERFAZ_ContabilidadElectronicaAuditaNETvsContaNET
            StoredProcedure = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.sp_INTERFAZ_ContabilidadElectronicaAuditaNETvsContaNET.Replace("_$UUIDSSINASIGNARCONTANET$_", ContaNETGetUUIDsSinAsignar.Trim());
            if (!verifyIfStoredExists("sp_INTERFAZ_ContabilidadElectronicaAuditaNETvsContaNET"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(StoredProcedure, ConnectionString);


        }
        /// <summary>
        /// Installs the comprobantes report procedure from its resource exactly as stored, with no
        /// placeholder substitution. As with the other procedures, an existing object of that name
        /// is left untouched.
        /// </summary>
        public void VerifyDefaultProceduresRepComprobantesgMaestra()
        {
            string StoredProcedure = "";
            StoredProcedure = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.SP_RPT_REPORTECOMPROBANTES_GMAESTRASAT_2EXCEL;
            if (!verifyIfStoredExists("SP_RPT_REPORTECOMPROBANTES_GMAESTRASAT_2EXCEL"))
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(StoredProcedure, ConnectionString);
        }
        /// <summary>
        /// Finds or creates the catalog report for the Catalogo procedure and returns its id. The
        /// same steps are shared by the other getCreateReport methods. It looks the report up by
        /// name, falls back to a new entity when it is missing, and overwrites the name,
        /// description, type and SQL text. It then builds required month and year prompts, saves
        /// only when ActualizarPorChk is set, and finally prefers the stored Id over Save's result.
        /// </summary>
        public int getCreateReportContabilidadElectronicaCatalogo()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_Bal = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_Bal.GetEntityObject();
            // iId stays 0 when nothing is saved and no stored report exists. The EXEC text built
            // next embeds the trimmed company key as a quoted literal with quotes doubled; for
            // example, key A'B gives 'A''B', @ANIO, @MES. @ANIO and @MES stay as tokens matching
            // the prompts' FilterName values. A null CompanyKey throws before the catalog is
            // touched.
            int iId = 0;
            #region "ContaNET_InterfazInsystLORVAVEX_Catalogo"
            //Armamos el replace que va a tener el reporte
            string StoreProcedure = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaCatalogo '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            //Instanciamos la clase del BAL de los Reportes
            LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL ReportBAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();
            // The report name is the lookup key in the catalog. Changing it makes the next call
            // create a separate report instead of updating this one.
            string NameReport = "Contanet_InterfazInsystLORVAVEX_Catalogo";
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo ReportInfo = ReportBAL.GetReport(NameReport);
            // A null result or a non-positive Id counts as not found. A returned entity with Id 0
            // is discarded in favour of a new, empty one.
            if ((ReportInfo == null) || (!(ReportInfo.Id > 0)))
                ReportInfo = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            // These four fields are overwritten on both paths, so whatever an existing stored
            // report holds for them is replaced in memory. The new values reach storage only if
            // Save runs below.
            ReportInfo.Name = NameReport;
            ReportInfo.Description = "Contanet_InterfazInsystLORVAVEX_Catalogo";
            ReportInfo.ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta;
            ReportInfo.SQLStatement = StoreProcedure;

            //Agregamos lo de los filtros
            List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> iListFilter = new List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            // FilterName must match the @MES token in SQLStatement exactly. FieldType NUMERO with
            // the = operator describes a single numeric value.
            iFilter.FilterName = "@MES";
            iFilter.FilterPrompt = "MesPeriodo";
            iFilter.FieldType = "NUMERO";
            iFilter.CompareOperator = "=";
            iFilter.Obligatorio = true;
            // HelpId is the month lookup help. It is 0 when no Meses book table is found, and the
            // prompt is added anyway.
            iFilter.HelpId = GetOrCreateMesesHelp();
            iListFilter.Add(iFilter);
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter2 = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter2.FilterName = "@ANIO";
            iFilter2.FilterPrompt = "AñoPeriodo";
            iFilter2.FieldType = "NUMERO";
            iFilter2.CompareOperator = "=";
            // The default is the year of the machine clock when this method runs, stored as text.
            // The stored default moves to a later year only when the report is saved again.
            iFilter2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            iFilter2.Obligatorio = true;
            // The year lookup help from GetOrCreateAniosHelp; it is 0 when no Anios book table is
            // found.
            iFilter2.HelpId = GetOrCreateAniosHelp();
            iListFilter.Add(iFilter2);
            //Si hay que actualizar el report mandamos actualizar
            if (ReportInfo.ActualizarPorChk)
                iId = ReportBAL.Save(ReportInfo, iListFilter);

            // Worked cases: a stored report with Id 42 and ActualizarPorChk true is saved and
            // still returns 42. Id 42 with the flag false returns 42 without saving. A new entity
            // with the flag true returns Save's result, since its Id stays non-positive unless
            // Save sets it. A new entity with the flag false saves nothing and returns 0.
            if (ReportInfo.Id > 0)
                iId = ReportInfo.Id;
            #endregion
            return iId;
        }
        public int getCreateReportContabilidadElectronicaBalanzaCorporativaNiv3()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_Bal = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_Bal.GetEntityObject();
            // Each report method loads its own configuration entity rather than sharing one, so a
            // changed company key is picked up the next time the method runs.
            int iId = 0;
            #region "ContaNET_InterfazInsystLORVAVEX_BalanzaNivel3"
            //Armamos el replace que va a tener el reporte
            string StoreProcedure = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza '{0}', @ANIO, @MES,'3'", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            //Instanciamos la clase del BAL de los Reportes
            LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL ReportBAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();
            // The level 3, 2 and 1 reports differ only in this name, the level literal and the
            // description; all three call the same Balanza procedure.
            string NameReport = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel3";
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo ReportInfo = ReportBAL.GetReport(NameReport);
            if ((ReportInfo == null) || (!(ReportInfo.Id > 0)))
                ReportInfo = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            ReportInfo.Name = NameReport;
            // Unlike the other reports, this description carries a Corporativa suffix, so it
            // differs from the report name.
            ReportInfo.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel3 Corporativa";
            ReportInfo.ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta;
            ReportInfo.SQLStatement = StoreProcedure;

            //Agregamos lo de los filtros
            List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> iListFilter = new List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter.FilterName = "@MES";
            iFilter.FilterPrompt = "MesPeriodo";
            iFilter.FieldType = "NUMERO";
            iFilter.CompareOperator = "=";
            iFilter.Obligatorio = true;
            // The help lookups run once per report method, each as catalog queries. After the
            // first method creates a help, later calls find it by its description instead of
            // inserting another.
            iFilter.HelpId = GetOrCreateMesesHelp();
            iListFilter.Add(iFilter);
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter2 = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter2.FilterName = "@ANIO";
            iFilter2.FilterPrompt = "AñoPeriodo";
            iFilter2.FieldType = "NUMERO";
            iFilter2.CompareOperator = "=";
            iFilter2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            iFilter2.Obligatorio = true;
            iFilter2.HelpId = GetOrCreateAniosHelp();
            iListFilter.Add(iFilter2);
            //Si hay que actualizar el report mandamos actualizar
            if (ReportInfo.ActualizarPorChk)
                iId = ReportBAL.Save(ReportInfo, iListFilter);

            if (ReportInfo.Id > 0)
                iId = ReportInfo.Id;
            #endregion
            return iId;

        }

        /// <summary>
        /// Registers the level-2 balance report. The EXEC text passes '2' as the fourth argument to
        /// the Balanza procedure.
        /// </summary>
        public int getCreateReportContabilidadElectronicaBalanzaCorporativaNiv2()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_Bal = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_Bal.GetEntityObject();
            int iId = 0;
            #region "ContaNET_InterfazInsystLORVAVEX_BalanzaNivel2"
            //Armamos el replace que va a tener el reporte
            string StoreProcedure = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza '{0}', @ANIO, @MES,'2'", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            //Instanciamos la clase del BAL de los Reportes
            LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL ReportBAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();
            // This name keeps a catalog entry separate from the level-3 and level-1 entries, even
            // though all three execute the same procedure.
            string NameReport = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel2";
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo ReportInfo = ReportBAL.GetReport(NameReport);
            if ((ReportInfo == null) || (!(ReportInfo.Id > 0)))
                ReportInfo = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            ReportInfo.Name = NameReport;
            ReportInfo.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel2";
            ReportInfo.ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta;
            ReportInfo.SQLStatement = StoreProcedure;

            //Agregamos lo de los filtros
            List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> iListFilter = new List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter.FilterName = "@MES";
            iFilter.FilterPrompt = "MesPeriodo";
            iFilter.FieldType = "NUMERO";
            iFilter.CompareOperator = "=";
            iFilter.Obligatorio = true;
            iFilter.HelpId = GetOrCreateMesesHelp();
            iListFilter.Add(iFilter);
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter2 = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter2.FilterName = "@ANIO";
            iFilter2.FilterPrompt = "AñoPeriodo";
            iFilter2.FieldType = "NUMERO";
            iFilter2.CompareOperator = "=";
            iFilter2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            iFilter2.Obligatorio = true;
            iFilter2.HelpId = GetOrCreateAniosHelp();
            iListFilter.Add(iFilter2);
            //Si hay que actualizar el report mandamos actualizar
            if (ReportInfo.ActualizarPorChk)
                iId = ReportBAL.Save(ReportInfo, iListFilter);

            if (ReportInfo.Id > 0)
                iId = ReportInfo.Id;
            #endregion
            return iId;
        }
        /// <summary>
        /// Registers the level-1 balance report. The EXEC text passes '1' as the fourth argument;
        /// everything else follows the level-2 method.
        /// </summary>
        public int getCreateReportContabilidadElectronicaBalanzaCorporativaNiv1()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_Bal = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_Bal.GetEntityObject();
            int iId = 0;
            #region "ContaNET_InterfazInsystLORVAVEX_BalanzaNivel1"
            //Armamos el replace que va a tener el reporte
            string StoreProcedure = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza '{0}', @ANIO, @MES,'1'", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            //Instanciamos la clase del BAL de los Reportes
            LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL ReportBAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();
            string NameReport = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel1";
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo ReportInfo = ReportBAL.GetReport(NameReport);
            // The same not-found rule applies here: a missing report or a non-positive Id starts a
            // new entity.
            if ((ReportInfo == null) || (!(ReportInfo.Id > 0)))
                ReportInfo = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            ReportInfo.Name = NameReport;
            ReportInfo.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaNivel1";
            ReportInfo.ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta;
            ReportInfo.SQLStatement = StoreProcedure;

            //Agregamos lo de los filtros
            List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> iListFilter = new List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter.FilterName = "@MES";
            iFilter.FilterPrompt = "MesPeriodo";
            iFilter.FieldType = "NUMERO";
            iFilter.CompareOperator = "=";
            iFilter.Obligatorio = true;
            iFilter.HelpId = GetOrCreateMesesHelp();
            iListFilter.Add(iFilter);
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter2 = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter2.FilterName = "@ANIO";
            iFilter2.FilterPrompt = "AñoPeriodo";
            iFilter2.FieldType = "NUMERO";
            iFilter2.CompareOperator = "=";
            iFilter2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            iFilter2.Obligatorio = true;
            iFilter2.HelpId = GetOrCreateAniosHelp();
            iListFilter.Add(iFilter2);
            //Si hay que actualizar el report mandamos actualizar
            if (ReportInfo.ActualizarPorChk)
                iId = ReportBAL.Save(ReportInfo, iListFilter);

            if (ReportInfo.Id > 0)
                iId = ReportInfo.Id;
            #endregion
            return iId;
        }

        /// <summary>
        /// Registers the report for the presentation Balanza procedure. It calls the procedure with
        /// company key, year and month only, without the level argument the plain Balanza reports
        /// add.
        /// </summary>
        public int getCreateReportContabilidadElectronicaBalanza_PRESENTACION_GARMETRA_RESORTS()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_Bal = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_Bal.GetEntityObject();
            int iId = 0;
            #region "ContaNET_InterfazInsystLORVAVEX_BalanzaPresentacionEsp"
            //Armamos el replace que va a tener el reporte
            string StoreProcedure = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza_PRESENTACION_GARMETRA_RESORTS '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            //Instanciamos la clase del BAL de los Reportes
            LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL ReportBAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();
            // The catalog name ends in PresentacionEsp while the procedure name does not. The two
            // are linked only through the EXEC text stored in SQLStatement.
            string NameReport = "Contanet_InterfazInsystLORVAVEX_BalanzaPresentacionEsp";
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo ReportInfo = ReportBAL.GetReport(NameReport);
            if ((ReportInfo == null) || (!(ReportInfo.Id > 0)))
                ReportInfo = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            ReportInfo.Name = NameReport;
            ReportInfo.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaPresentacionEsp";
            ReportInfo.ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta;
            ReportInfo.SQLStatement = StoreProcedure;

            //Agregamos lo de los filtros
            List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> iListFilter = new List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter.FilterName = "@MES";
            iFilter.FilterPrompt = "MesPeriodo";
            iFilter.FieldType = "NUMERO";
            iFilter.CompareOperator = "=";
            iFilter.Obligatorio = true;
            iFilter.HelpId = GetOrCreateMesesHelp();
            iListFilter.Add(iFilter);
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter2 = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter2.FilterName = "@ANIO";
            iFilter2.FilterPrompt = "AñoPeriodo";
            iFilter2.FieldType = "NUMERO";
            iFilter2.CompareOperator = "=";
            iFilter2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            iFilter2.Obligatorio = true;
            iFilter2.HelpId = GetOrCreateAniosHelp();
            iListFilter.Add(iFilter2);
            //Si hay que actualizar el report mandamos actualizar
            if (ReportInfo.ActualizarPorChk)
                iId = ReportBAL.Save(ReportInfo, iListFilter);

            if (ReportInfo.Id > 0)
                iId = ReportInfo.Id;
            #endregion
            return iId;
        }
        /// <summary>
        /// Registers the AuxFolios report whatever the Nomina setting. VerifyDefaultProcedures
        /// installs its procedure only when Nomina is 1.
        /// </summary>
        public int getCreateReportContabilidadElectronicaAuxFolios()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_Bal = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_Bal.GetEntityObject();
            int iId = 0;
            #region "ContaNET_InterfazInsystLORVAVEX_AuxFolios"
            //Armamos el replace que va a tener el reporte
            string StoreProcedure = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaAuxFolios '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            //Instanciamos la clase del BAL de los Reportes
            LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL ReportBAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();
            // Like the other reports, renaming this entry makes the next call register a second
            // report rather than update the first.
            string NameReport = "Contanet_InterfazInsystLORVAVEX_AuxFolios";
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo ReportInfo = ReportBAL.GetReport(NameReport);
            if ((ReportInfo == null) || (!(ReportInfo.Id > 0)))
                ReportInfo = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            ReportInfo.Name = NameReport;
            ReportInfo.Description = "Contanet_InterfazInsystLORVAVEX_AuxFolios";
            ReportInfo.ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta;
            ReportInfo.SQLStatement = StoreProcedure;

            //Agregamos lo de los filtros
            List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> iListFilter = new List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter.FilterName = "@MES";
            iFilter.FilterPrompt = "MesPeriodo";
            iFilter.FieldType = "NUMERO";
            iFilter.CompareOperator = "=";
            iFilter.Obligatorio = true;
            iFilter.HelpId = GetOrCreateMesesHelp();
            iListFilter.Add(iFilter);
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter2 = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter2.FilterName = "@ANIO";
            iFilter2.FilterPrompt = "AñoPeriodo";
            iFilter2.FieldType = "NUMERO";
            iFilter2.CompareOperator = "=";
            iFilter2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            iFilter2.Obligatorio = true;
            iFilter2.HelpId = GetOrCreateAniosHelp();
            iListFilter.Add(iFilter2);
            //Si hay que actualizar el report mandamos actualizar
            if (ReportInfo.ActualizarPorChk)
                iId = ReportBAL.Save(ReportInfo, iListFilter);

            if (ReportInfo.Id > 0)
                iId = ReportInfo.Id;
            #endregion
            return iId;
        }
        /// <summary>
        /// Registers the Afectables balance report, with company key, year and month as arguments.
        /// </summary>
        public int getCreateReportContabilidadElectronicaBalanza_Afectables()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_Bal = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_Bal.GetEntityObject();
            int iId = 0;
            #region "ContaNET_InterfazInsystLORVAVEX_BalanzaNivelAfectables"
            //Armamos el replace que va a tener el reporte
            string StoreProcedure = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaBalanza_Afectables '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            //Instanciamos la clase del BAL de los Reportes
            LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL ReportBAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();
            // The catalog name ends in BalanzaNivelAfectables, which is the key GetReport matches
            // on.
            string NameReport = "Contanet_InterfazInsystLORVAVEX_BalanzaNivelAfectables";
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo ReportInfo = ReportBAL.GetReport(NameReport);
            if ((ReportInfo == null) || (!(ReportInfo.Id > 0)))
                ReportInfo = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            ReportInfo.Name = NameReport;
            ReportInfo.Description = "Contanet_InterfazInsystLORVAVEX_BalanzaNivelAfectables";
            ReportInfo.ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta;
            ReportInfo.SQLStatement = StoreProcedure;

            //Agregamos lo de los filtros
            List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> iListFilter = new List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter.FilterName = "@MES";
            iFilter.FilterPrompt = "MesPeriodo";
            iFilter.FieldType = "NUMERO";
            iFilter.CompareOperator = "=";
            iFilter.Obligatorio = true;
            iFilter.HelpId = GetOrCreateMesesHelp();
            iListFilter.Add(iFilter);
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter2 = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter2.FilterName = "@ANIO";
            iFilter2.FilterPrompt = "AñoPeriodo";
            iFilter2.FieldType = "NUMERO";
            iFilter2.CompareOperator = "=";
            iFilter2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            iFilter2.Obligatorio = true;
            iFilter2.HelpId = GetOrCreateAniosHelp();
            iListFilter.Add(iFilter2);
            //Si hay que actualizar el report mandamos actualizar
            if (ReportInfo.ActualizarPorChk)
                iId = ReportBAL.Save(ReportInfo, iListFilter);

            if (ReportInfo.Id > 0)
                iId = ReportInfo.Id;
            #endregion
            return iId;
        }
        /// <summary>
        /// Registers the report for the procedure that combines the Catalogo and Balanza tables. It
        /// passes company key, year and month.
        /// </summary>
        public int getCreateReportContabilidadElectronicaCatalogoCtasEnBalanza()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_Bal = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_Bal.GetEntityObject();
            int iId = 0;
            #region "ContaNET_InterfazInsystLORVAVEX_CatalogoCtasEnBalanza"
            //Armamos el replace que va a tener el reporte
            string StoreProcedure = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaCatalogoCtasEnBalanza '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            //Instanciamos la clase del BAL de los Reportes
            LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL ReportBAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();
            // This name is the lookup key; the description below repeats it unchanged.
            string NameReport = "Contanet_InterfazInsystLORVAVEX_CatalogoCtasEnBalanza";
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo ReportInfo = ReportBAL.GetReport(NameReport);
            if ((ReportInfo == null) || (!(ReportInfo.Id > 0)))
                ReportInfo = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            ReportInfo.Name = NameReport;
            ReportInfo.Description = "Contanet_InterfazInsystLORVAVEX_CatalogoCtasEnBalanza";
            ReportInfo.ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta;
            ReportInfo.SQLStatement = StoreProcedure;

            //Agregamos lo de los filtros
            List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> iListFilter = new List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter.FilterName = "@MES";
            iFilter.FilterPrompt = "MesPeriodo";
            iFilter.FieldType = "NUMERO";
            iFilter.CompareOperator = "=";
            iFilter.Obligatorio = true;
            iFilter.HelpId = GetOrCreateMesesHelp();
            iListFilter.Add(iFilter);
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter2 = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter2.FilterName = "@ANIO";
            iFilter2.FilterPrompt = "AñoPeriodo";
            iFilter2.FieldType = "NUMERO";
            iFilter2.CompareOperator = "=";
            iFilter2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            iFilter2.Obligatorio = true;
            iFilter2.HelpId = GetOrCreateAniosHelp();
            iListFilter.Add(iFilter2);
            //Si hay que actualizar el report mandamos actualizar
            if (ReportInfo.ActualizarPorChk)
                iId = ReportBAL.Save(ReportInfo, iListFilter);

            if (ReportInfo.Id > 0)
                iId = ReportInfo.Id;
            #endregion
            return iId;
        }
        /// <summary>
        /// Registers the Polizas report with company key, year and month.
        /// </summary>
        public int getCreateReportContabilidadElectronicaPolizas()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_Bal = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_Bal.GetEntityObject();
            int iId = 0;
            #region "ContaNET_InterfazInsystLORVAVEX_Polizas"
            //Armamos el replace que va a tener el reporte
            string StoreProcedure = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaPolizas '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            //Instanciamos la clase del BAL de los Reportes
            LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL ReportBAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();
            // The stored SQLStatement for this entry is replaced with the text built above
            // whenever the method runs, though it is persisted only if Save is reached.
            string NameReport = "Contanet_InterfazInsystLORVAVEX_Polizas";
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo ReportInfo = ReportBAL.GetReport(NameReport);
            if ((ReportInfo == null) || (!(ReportInfo.Id > 0)))
                ReportInfo = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            ReportInfo.Name = NameReport;
            ReportInfo.Description = "Contanet_InterfazInsystLORVAVEX_Polizas";
            ReportInfo.ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta;
            ReportInfo.SQLStatement = StoreProcedure;

            //Agregamos lo de los filtros
            List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> iListFilter = new List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter.FilterName = "@MES";
            iFilter.FilterPrompt = "MesPeriodo";
            iFilter.FieldType = "NUMERO";
            iFilter.CompareOperator = "=";
            iFilter.Obligatorio = true;
            iFilter.HelpId = GetOrCreateMesesHelp();
            iListFilter.Add(iFilter);
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter2 = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter2.FilterName = "@ANIO";
            iFilter2.FilterPrompt = "AñoPeriodo";
            iFilter2.FieldType = "NUMERO";
            iFilter2.CompareOperator = "=";
            iFilter2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            iFilter2.Obligatorio = true;
            iFilter2.HelpId = GetOrCreateAniosHelp();
            iListFilter.Add(iFilter2);
            //Si hay que actualizar el report mandamos actualizar
            if (ReportInfo.ActualizarPorChk)
                iId = ReportBAL.Save(ReportInfo, iListFilter);

            if (ReportInfo.Id > 0)
                iId = ReportInfo.Id;
            #endregion
            return iId;
        }
        /// <summary>
        /// Registers the report for the GetUUIDsSinAsignar procedure with company key, year and
        /// month.
        /// </summary>
        public int getCreateReportContabilidadElectronicaGetUUIDsSinAsignar()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_Bal = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_Bal.GetEntityObject();
            int iId = 0;
            #region "ContaNET_InterfazInsystLORVAVEX_GetUUIDsSinAsignar"
            //Armamos el replace que va a tener el reporte
            string StoreProcedure = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaGetUUIDsSinAsignar '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            //Instanciamos la clase del BAL de los Reportes
            LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL ReportBAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();
            // Found by this exact name; a non-positive Id on the returned entity makes the method
            // start from a new one.
            string NameReport = "Contanet_InterfazInsystLORVAVEX_GetUUIDsSinAsignar";
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo ReportInfo = ReportBAL.GetReport(NameReport);
            if ((ReportInfo == null) || (!(ReportInfo.Id > 0)))
                ReportInfo = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            ReportInfo.Name = NameReport;
            ReportInfo.Description = "Contanet_InterfazInsystLORVAVEX_GetUUIDsSinAsignar";
            ReportInfo.ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta;
            ReportInfo.SQLStatement = StoreProcedure;

            //Agregamos lo de los filtros
            List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> iListFilter = new List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter.FilterName = "@MES";
            iFilter.FilterPrompt = "MesPeriodo";
            iFilter.FieldType = "NUMERO";
            iFilter.CompareOperator = "=";
            iFilter.Obligatorio = true;
            iFilter.HelpId = GetOrCreateMesesHelp();
            iListFilter.Add(iFilter);
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter2 = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter2.FilterName = "@ANIO";
            iFilter2.FilterPrompt = "AñoPeriodo";
            iFilter2.FieldType = "NUMERO";
            iFilter2.CompareOperator = "=";
            iFilter2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            iFilter2.Obligatorio = true;
            iFilter2.HelpId = GetOrCreateAniosHelp();
            iListFilter.Add(iFilter2);
            //Si hay que actualizar el report mandamos actualizar
            if (ReportInfo.ActualizarPorChk)
                iId = ReportBAL.Save(ReportInfo, iListFilter);

            if (ReportInfo.Id > 0)
                iId = ReportInfo.Id;
            #endregion
            return iId;
        }
        /// <summary>
        /// Registers the AuxCuentas report with company key, year and month.
        /// </summary>
        public int getCreateReportContabilidadElectronicaAuxCuentas()
        {
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL GeneralConfigLORVAVEX_PELRETIA_Bal = new LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.BusinessLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
            LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info = GeneralConfigLORVAVEX_PELRETIA_Bal.GetEntityObject();
            int iId = 0;
            #region "ContaNET_InterfazInsystLORVAVEX_AuxCuentas"
            //Armamos el replace que va a tener el reporte
            string StoreProcedure = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaAuxCuentas '{0}', @ANIO, @MES", GeneralConfigLORVAVEX_PELRETIA_Info.CompanyKey.Trim().Replace("'", "''"));

            //Instanciamos la clase del BAL de los Reportes
            LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL ReportBAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();
            // This name is the catalog key for the AuxCuentas report.
            string NameReport = "Contanet_InterfazInsystLORVAVEX_AuxCuentas";
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo ReportInfo = ReportBAL.GetReport(NameReport);
            if ((ReportInfo == null) || (!(ReportInfo.Id > 0)))
                ReportInfo = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            ReportInfo.Name = NameReport;
            ReportInfo.Description = "Contanet_InterfazInsystLORVAVEX_AuxCuentas";
            ReportInfo.ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta;
            ReportInfo.SQLStatement = StoreProcedure;

            //Agregamos lo de los filtros
            List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> iListFilter = new List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter.FilterName = "@MES";
            iFilter.FilterPrompt = "MesPeriodo";
            iFilter.FieldType = "NUMERO";
            iFilter.CompareOperator = "=";
            iFilter.Obligatorio = true;
            iFilter.HelpId = GetOrCreateMesesHelp();
            iListFilter.Add(iFilter);
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter2 = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter2.FilterName = "@ANIO";
            iFilter2.FilterPrompt = "AñoPeriodo";
            iFilter2.FieldType = "NUMERO";
            iFilter2.CompareOperator = "=";
            iFilter2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            iFilter2.Obligatorio = true;
            iFilter2.HelpId = GetOrCreateAniosHelp();
            iListFilter.Add(iFilter2);
            //Si hay que actualizar el report mandamos actualizar
            if (ReportInfo.ActualizarPorChk)
                iId = ReportBAL.Save(ReportInfo, iListFilter);

            if (ReportInfo.Id > 0)
                iId = ReportInfo.Id;
            #endregion
            return iId;
        }
        /// <summary>
        /// Registers the audit report. Unlike the others, it does not load the configuration, and
        /// its EXEC text has no company key.
        /// </summary>
        public int getCreateReportContabilidadElectronicaAuditaNETvsContaNET()
        {
            // The string.Format call below has no arguments and its text holds no braces, so it
            // returns the text unchanged, leaving only the @ANIO and @MES tokens.
            int iId = 0;
            #region "ContaNET_InterfazInsystLORVAVEX_AuditaNETvsContaNET"
            //Armamos el replace que va a tener el reporte
            string StoreProcedure = string.Format("EXEC sp_INTERFAZ_ContabilidadElectronicaAuditaNETvsContaNET @ANIO, @MES");

            //Instanciamos la clase del BAL de los Reportes
            LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL ReportBAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL();
            // Looked up and saved under the same rules as the other reports, with the same month
            // and year prompts.
            string NameReport = "Contanet_InterfazInsystLORVAVEX_AuditaNETvsContaNET";
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo ReportInfo = ReportBAL.GetReport(NameReport);
            if ((ReportInfo == null) || (!(ReportInfo.Id > 0)))
                ReportInfo = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo();
            ReportInfo.Name = NameReport;
            ReportInfo.Description = "Contanet_InterfazInsystLORVAVEX_AuditaNETvsContaNET";
            ReportInfo.ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta;
            ReportInfo.SQLStatement = StoreProcedure;

            //Agregamos lo de los filtros
            List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo> iListFilter = new List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo>();
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter.FilterName = "@MES";
            iFilter.FilterPrompt = "MesPeriodo";
            iFilter.FieldType = "NUMERO";
            iFilter.CompareOperator = "=";
            iFilter.Obligatorio = true;
            iFilter.HelpId = GetOrCreateMesesHelp();
            iListFilter.Add(iFilter);
            LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo iFilter2 = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo();
            iFilter2.FilterName = "@ANIO";
            iFilter2.FilterPrompt = "AñoPeriodo";
            iFilter2.FieldType = "NUMERO";
            iFilter2.CompareOperator = "=";
            iFilter2.DefaultValue = Convert.ToString(DateTime.Now.Year);
            iFilter2.Obligatorio = true;
            iFilter2.HelpId = GetOrCreateAniosHelp();
            iListFilter.Add(iFilter2);
            //Si hay que actualizar el report mandamos actualizar
            if (ReportInfo.ActualizarPorChk)
                iId = ReportBAL.Save(ReportInfo, iListFilter);

            if (ReportInfo.Id > 0)
                iId = ReportInfo.Id;
            #endregion
            return iId;
        }

        /// <summary>
        /// Builds the bracketed server-and-database prefix used in the procedure scripts. The flag
        /// chooses between the Nomina fields and the main fields.
        /// </summary>
        private string BuildParamServerPELRETIA(LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_Info GeneralConfigLORVAVEX_PELRETIA_Info, bool getNominaDataBase = false)
        {
            // Stays empty when the selected database field is null or whitespace. Callers then
            // substitute an empty string for the prefix token.
            string PelretiaServerAndDB = "";
            // Every ternary here reads from the same pair chosen by getNominaDataBase, so both
            // checks and the formatting use matching fields. With both values present the result
            // is "[server].[db]"; with only the database it is "[db]". A server without a database
            // falls through both branches, so the server is not used on its own. Values go between
            // the brackets untrimmed; for example, " S1" and "DB" give "[ S1].[DB]".
            if (!string.IsNullOrWhiteSpace(getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaServer : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaServer) &&
                !string.IsNullOrWhiteSpace(getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaDataBase : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaDataBase))
                PelretiaServerAndDB = string.Format("[{0}].[{1}]", getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaServer : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaServer, getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaDataBase : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaDataBase);
            else if (!string.IsNullOrWhiteSpace(getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaDataBase : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaDataBase))
                PelretiaServerAndDB = string.Format("[{0}]", getNominaDataBase ? GeneralConfigLORVAVEX_PELRETIA_Info.NominaPelretiaDataBase : GeneralConfigLORVAVEX_PELRETIA_Info.PelretiaDataBase);
            // The outer string is trimmed by the callers, but spaces inside the brackets are kept.
            return PelretiaServerAndDB;
        }
        /// <summary>
        /// Returns the id of the year lookup help, creating it on first need. It returns 0 when the
        /// Anios book has no header table.
        /// </summary>
        private int GetOrCreateAniosHelp()
        {
            LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book BookBAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book();
            LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA Maestra_DAL = new LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA();
            // A null or empty table name means the Anios book is absent. The method then returns 0
            // without searching for or creating a help.
            string TableName = Maestra_DAL.GetHeaderTableName("Anios");
            int TabEstID = 0;
            if (!string.IsNullOrEmpty(TableName))
            {
                LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.CLS_HELP Help_DAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.CLS_HELP();
                LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo iTabEstInfoFilter = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo();
                iTabEstInfoFilter.Description = "AYUDA-Anios";
                // Helps are matched on Description only: the filter entity passed to FindBy has
                // just that field set.
                List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo> iTabEstInfoLst = Help_DAL.FindBy(iTabEstInfoFilter);

                // A null or empty result leads to creation. With several matches, the first one's
                // Id is used.
                if ((iTabEstInfoLst != null) && (iTabEstInfoLst.Count > 0))
                    TabEstID = iTabEstInfoLst[0].Id;
                else
                {
                    LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo iTabEstInfo = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo();
                    iTabEstInfo.Description = "AYUDA-Anios";
                    iTabEstInfo.Field1 = "NumeroAnio";
                    // The code is AF4- followed by the book id; for example, book id 12 gives
                    // AF4-12.
                    iTabEstInfo.Code = string.Format("AF4-{0}", Maestra_DAL.GetBookIdbyTableName(TableName));
                    iTabEstInfo.Header1 = "Número De Anio";
                    iTabEstInfo.TableName = TableName;
                    // Insert is reached through a cast of the CLS_HELP instance to CLS_TAB_EST. At
                    // run time the cast throws InvalidCastException unless CLS_HELP is a
                    // CLS_TAB_EST. The id returned by Insert is stored on the entity and becomes
                    // the method's result.
                    iTabEstInfo.Id = ((LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.CLS_TAB_EST)Help_DAL).Insert(iTabEstInfo);
                    TabEstID = iTabEstInfo.Id;
                }
            }
            return TabEstID;
        }
        /// <summary>
        /// Uses the same find-or-create steps as for years, keyed on the Meses book and the
        /// description AYUDA-Meses. The help it creates has two columns, the month number and the
        /// month name, each with its own header.
        /// </summary>
        private int GetOrCreateMesesHelp()
        {
            LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book BookBAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book();
            LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA Maestra_DAL = new LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA();
            string TableName = Maestra_DAL.GetHeaderTableName("Meses");
            int TabEstID = 0;
            if (!string.IsNullOrEmpty(TableName))
            {
                LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.CLS_HELP Help_DAL = new LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.CLS_HELP();
                LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo iTabEstInfoFilter = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo();
                iTabEstInfoFilter.Description = "AYUDA-Meses";
                List<LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo> iTabEstInfoLst = Help_DAL.FindBy(iTabEstInfoFilter);

                // The first match wins when more than one help has this description.
                if ((iTabEstInfoLst != null) && (iTabEstInfoLst.Count > 0))
                    TabEstID = iTabEstInfoLst[0].Id;
                else
                {
                    LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo iTabEstInfo = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo();
                    iTabEstInfo.Description = "AYUDA-Meses";
                    iTabEstInfo.Field1 = "NumeroMes";
                    iTabEstInfo.Field2 = "NombreMes";
                    // Built the same way as the year help's code, so the two codes differ only in
                    // their book id.
                    iTabEstInfo.Code = string.Format("AF4-{0}", Maestra_DAL.GetBookIdbyTableName(TableName));
                    iTabEstInfo.Header1 = "Número De Mes";
                    iTabEstInfo.Header2 = "Nombre De Mes";
                    iTabEstInfo.TableName = TableName;
                    iTabEstInfo.Id = ((LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.CLS_TAB_EST)Help_DAL).Insert(iTabEstInfo);
                    TabEstID = iTabEstInfo.Id;
                }
            }
            return TabEstID;
        }

        /// <summary>
        /// Creates or alters the character-filter function. Unlike the procedures, this one is
        /// resent on every call, so the text here replaces whatever body the database holds.
        /// </summary>
        public void VerifyDefaultFunctions()
        {
            try
            {
                // The header line depends on the existence check, and the rest of the body is
                // appended the same way in both cases.
                StringBuilder sb = new StringBuilder();
                //Valdiar si ya existe el procedimiento almacenado
                if (verifyIfStoredExists("RemoveNonAlphaCharacters"))
                {
                    // ALTER is chosen when any object with this name exists. If the name belongs
                    // to something other than a function, the ALTER statement fails.
                    sb.AppendLine("ALTER Function [dbo].[RemoveNonAlphaCharacters](@Temp VarChar(1000))");
                }
                else
                {
                    sb.AppendLine("CREATE Function [dbo].[RemoveNonAlphaCharacters](@Temp VarChar(1000))");
                }
                // The function takes and returns varchar(1000), so a longer input is cut to 1000
                // characters when it is passed in.
                sb.AppendLine("Returns VarChar(1000)");
                sb.AppendLine("AS");
                sb.AppendLine("Begin");
                sb.AppendLine("    Declare @KeepValues as varchar(50)");
                sb.AppendLine("    --Set @KeepValues = '%[^a-z]%'");
                // The pattern matches any character other than a-z, digits, dot and space. Whether
                // uppercase letters count as a-z follows the database collation.
                sb.AppendLine("    Set @KeepValues = '%[^a-z0-9. ]%'");
                // Each pass of the loop deletes the first disallowed character PatIndex finds, so
                // the loop runs once per character removed.
                sb.AppendLine("    While PatIndex(@KeepValues, @Temp) > 0");
                sb.AppendLine("        Set @Temp = Stuff(@Temp, PatIndex(@KeepValues, @Temp), 1, '')");
                sb.AppendLine("    --Tratar de eliminar espacios en blanco extra entre palabras");
                // Example under a case-insensitive collation: 'Ab-c  d' becomes 'Abc  d' after
                // stripping. Each space then becomes CHAR(8) plus a space, each space followed by
                // CHAR(8) is removed, and the remaining CHAR(8)+space pair becomes a single space,
                // giving 'Abc d'. CHAR(8) is outside the kept set, so no input CHAR(8) survives
                // the strip to upset this step.
                sb.AppendLine("    set @Temp= LTRIM(RTRIM(REPLACE(REPLACE(REPLACE(@Temp, ' ', CHAR(8)+' '), ' '+CHAR(8), ''), CHAR(8)+' ', ' ')))");
                sb.AppendLine("    Return @Temp");
                sb.AppendLine("End");                
                // The whole definition goes as one batch. CREATE or ALTER FUNCTION must be the
                // only statement in its batch, which holds here.
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(sb.ToString(), ConnectionString);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
        /// <summary>
        /// Creates or alters four scalar functions that read tax amounts from an XML document
        /// parameter. Each function goes in its own batch from a fresh StringBuilder, one after
        /// another. A failure stops the remaining ones while the earlier ones stay applied, and the
        /// error is rethrown with its message only.
        /// </summary>
        public void VerifyDefaultFunctionsImpuestos()
        {
            try
            {
                // As with the other function, the existence check only chooses between the ALTER
                // and CREATE header.
                StringBuilder sb = new StringBuilder();
                //Valdiar si ya existe el procedimiento almacenado
                if (verifyIfStoredExists("fnt_ObtenImpuestoRetenido_PorClaveImpuesto"))
                {
                    sb.AppendLine("ALTER Function [dbo].[fnt_ObtenImpuestoRetenido_PorClaveImpuesto]");
                }
                else
                {
                    sb.AppendLine("CREATE Function [dbo].[fnt_ObtenImpuestoRetenido_PorClaveImpuesto]");
                }                
                sb.AppendLine("(");
                // The parameters are the XML document and a tax key of up to five characters,
                // which is compared against the Impuesto attribute.
                sb.AppendLine("    @CFDXML xml, @ClaveImpuesto nvarchar(5)");
                sb.AppendLine(")");
                sb.AppendLine("RETURNS float");
                sb.AppendLine("AS");
                sb.AppendLine("BEGIN");
                sb.AppendLine("    declare @Result float;");
                // The namespace declaration binds only to the next statement. The semicolon after
                // the DECLARE keeps this WITH valid, and the comment line that follows does not
                // separate it from the SELECT.
                sb.AppendLine("    WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                sb.AppendLine("    --@CFDXML.value('(cfdi:Comprobante/cfdi:Conceptos/cfdi:Concepto[@NoIdentificacion=sql:variable(\"@ClaveProducto\")]/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Impuesto=sql:variable(\"@ClaveImpuesto\")]/@Importe)[1]', 'float');");
                // Takes the first Retencion whose Impuesto equals @ClaveImpuesto and returns its
                // Importe as float. When no such element or attribute exists, value() yields NULL
                // and isnull turns it into 0.
                sb.AppendLine("    select @Result = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/cfdi:Retenciones/cfdi:Retencion[@Impuesto=sql:variable(\"@ClaveImpuesto\")]/@Importe)[1]', 'float');");
                sb.AppendLine("    return isnull(@Result,0);");
                sb.AppendLine("END");
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(sb.ToString(), ConnectionString);

                // A new builder starts each function, because each definition has to be sent as a
                // batch on its own.
                sb = new StringBuilder();
                if (verifyIfStoredExists("fnt_ObtenImpuestosRetenidos"))
                {
                    sb.AppendLine("ALTER Function [dbo].[fnt_ObtenImpuestosRetenidos] ");
                }
                else
                {
                    sb.AppendLine("CREATE Function [dbo].[fnt_ObtenImpuestosRetenidos] ");
                }
                sb.AppendLine("(");
                sb.AppendLine("    @CFDXML xml");
                sb.AppendLine(")");
                sb.AppendLine("RETURNS float");
                sb.AppendLine("AS");
                sb.AppendLine("BEGIN");
                sb.AppendLine("    DECLARE @ImpuestosRetenidos float;");
                sb.AppendLine("    declare @Version float;");
                // Each WITH XMLNAMESPACES applies to one statement, so the prefix is declared
                // again before the second SELECT. The semicolon that ends the first SELECT keeps
                // the second WITH valid.
                sb.AppendLine("    WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                sb.AppendLine("    select @Version = @CFDXML.value('(cfdi:Comprobante/@version)[1]', 'float');");
                sb.AppendLine("    --if (@Version = '3.2') --or @Version = '3.3')");
                sb.AppendLine("    --begin");                
                sb.AppendLine("        WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                sb.AppendLine("        --select @IvaTrasladado = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Tasa=\"16\"]/@importe)[1]', 'float');");
                // Reads the comprobante-level TotalImpuestosRetenidos attribute. XML attribute
                // names are case-sensitive, so a document that spells it with a lowercase t yields
                // NULL here and the function returns 0.
                sb.AppendLine("        select @ImpuestosRetenidos = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/@TotalImpuestosRetenidos)[1]', 'float');");
                sb.AppendLine("        ----if (@ImpuestosRetenidos = 0)");
                sb.AppendLine("        ----\tbegin");
                sb.AppendLine("        ----\t\tWITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                sb.AppendLine("        ----\t\tselect @ImpuestosRetenidos = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/@totalImpuestosRetenidos)[1]', 'float');");
                sb.AppendLine("        ----\tend");                
                sb.AppendLine("    --else");
                sb.AppendLine("    --\tset @ImpuestosRetenidos = 0;");
                sb.AppendLine("    -- Return the result of the function");
                sb.AppendLine("    RETURN isnull(@ImpuestosRetenidos, 0)");
                sb.AppendLine("END");
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(sb.ToString(), ConnectionString);


                // The third function mirrors the retention lookup by tax key.
                sb = new StringBuilder();
                if (verifyIfStoredExists("fnt_ObtenImpuestoTrasladado_PorClaveImpuesto"))
                {
                    sb.AppendLine("ALTER Function [dbo].[fnt_ObtenImpuestoTrasladado_PorClaveImpuesto]");
                }
                else
                {
                    sb.AppendLine("CREATE Function [dbo].[fnt_ObtenImpuestoTrasladado_PorClaveImpuesto]");
                }
                sb.AppendLine("(");
                sb.AppendLine("    @CFDXML xml, @ClaveImpuesto nvarchar(5)");
                sb.AppendLine(")");
                sb.AppendLine("RETURNS float");
                sb.AppendLine("AS");
                sb.AppendLine("BEGIN");
                sb.AppendLine("    declare @Result float;");
                sb.AppendLine("    WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");
                sb.AppendLine("    --@CFDXML.value('(cfdi:Comprobante/cfdi:Conceptos/cfdi:Concepto[@NoIdentificacion=sql:variable(\"@ClaveProducto\")]/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Impuesto=sql:variable(\"@ClaveImpuesto\")]/@Importe)[1]', 'float');");
                // The lookup matches the retention function's, but runs over Traslados/Traslado
                // elements, taking the first whose Impuesto equals the key.
                sb.AppendLine("    select @Result = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Impuesto=sql:variable(\"@ClaveImpuesto\")]/@Importe)[1]', 'float');");
                sb.AppendLine("    return isnull(@Result,0);");
                sb.AppendLine("END");
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(sb.ToString(), ConnectionString);

                // This function does not filter by tax key. It reads the comprobante-level
                // TotalImpuestosTrasladados attribute and returns 0 when that attribute is absent.
                sb = new StringBuilder();
                if (verifyIfStoredExists("fnt_ObtenIvaTrasladado"))
                {
                    sb.AppendLine("ALTER Function [dbo].[fnt_ObtenIvaTrasladado] ");
                }
                else
                {
                    sb.AppendLine("CREATE Function [dbo].[fnt_ObtenIvaTrasladado] ");
                }
                sb.AppendLine("(");
                sb.AppendLine("    @CFDXML xml");
                sb.AppendLine(")");
                sb.AppendLine("RETURNS float");
                sb.AppendLine("AS");
                sb.AppendLine("BEGIN");
                sb.AppendLine("    DECLARE @IvaTrasladado float;");
                sb.AppendLine("    declare @Version float;");
                sb.AppendLine("    WITH XMLNAMESPACES ('http://www.sat.gob.mx/cfd/3' as cfdi)");                
                // The blank line between the WITH and the SELECT does not break them apart, so the
                // namespace still applies to the SELECT.
                sb.AppendLine("");
                sb.AppendLine("    --select @IvaTrasladado = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Tasa=\"16\"]/@importe)[1]', 'float');");
                sb.AppendLine("    select @IvaTrasladado = @CFDXML.value('(cfdi:Comprobante/cfdi:Impuestos/@TotalImpuestosTrasladados)[1]', 'float');");
                sb.AppendLine("RETURN isnull(@IvaTrasladado, 0)");
                sb.AppendLine("END");
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(sb.ToString(), ConnectionString);
            }
            catch (Exception ex)
            {
                // Any failure in the four batches surfaces here as a plain Exception with the
                // original message only.
                throw new Exception(ex.Message);
            }
        }
        #endregion
    }
}

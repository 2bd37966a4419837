/*
 * Registers this accounting module with the host platform and keeps its database and navigation
 * setup in step. ExecuteAssemblyBookStructure opens connections and transactions and publishes
 * them through SqlHelper. It then runs the base book check followed by a fixed chain of steps:
 * stored procedures, reports, subsets, CFDI catalogs, schema fixes, certificates, pólizas, mail
 * templates, three account systems, background image, navigation menu and Ribbon. It commits once
 * at the end, or rolls back when any step throws. GetDefaultBookStruct lists the module's book
 * structures and appends INVERT books whose names are not already listed. SetStatusMessage reports
 * each step through the first row of ProgressTable and the OnStatusMessageChange event.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.IO;
using System.Data.Sql;
using System.Drawing;
using System.Drawing.Imaging;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.EstadosDeCuenta;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.Properties;
using LORVAVEX.PROCNASA.BusinessLayer;
using LORVAVEX.PROCNASA.DataAccess;
using LORVAVEX.PROCNASA.Clases;
using LORVAVEX.MINETRA.Satelites.InvertXML.Core.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects;
using LORVAVEX.MINETRA.Satelites.Dalvatix;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer
{
	public class CLS_ContaNET : CLS_AssemblyStructure
	{
		#region [Variables]
        /// <summary>
        /// File name given to MenuOptionFixes and used as the target of every "DLL" menu option. It
        /// is the simple name of the assembly that called this constructor plus ".dll", so a caller
        /// assembly named Shell gives "Shell.dll". Path.Combine with a single argument returns that
        /// string as is, so no directory is prepended.
        /// </summary>
        private String DefaultWinFormsDLL = Path.Combine(Assembly.GetCallingAssembly().GetName().Name + ".dll");
		/// <summary>
		/// Program code that owns every book structure, menu item, menu option, Ribbon page and
		/// Ribbon group created here. It is also the caption of the root menu item and of the
		/// Ribbon page, and it is passed to MenuOptionFixes.
		/// </summary>
		private const String m_AssemblyName = "ContaNET";
		private const String m_AssemblyDescription = "Módulo Contabilidad Electrónica.";
		/// <summary>
		/// Target of the single "EXE" menu option, placed under Procesos for table verification.
		/// </summary>
		private const String m_DefaultContaNetExe = "ContaNET.exe";
		#endregion

		#region [Propiedades]
        public String ApplicationPath = "";
        #endregion

        #region [Eventos]
        /// <summary>
        /// Se ejecuta cuando cambia el mensaje de estado de la actualizacion.
        /// </summary>
        public event EventHandler<String> OnStatusMessageChange;
        #endregion

		#region [Metodos]
		#region [Publicos]
		/// <summary>
		/// Returns the base class result when at least one connection was opened, and 0 otherwise.
		/// Steps run strictly in sequence, and each is preceded by a status message. The first
		/// exception abandons the remaining steps, rolls back, and is rethrown with the method name
		/// prefixed. The commit happens only after the Ribbon step, so every step up to it shares
		/// one unit of work.
		/// </summary>
		public override int ExecuteAssemblyBookStructure()
		{
            // Created before the try so that the catch block can still reach it to roll back.
            CLS_CHKConnections PROCNASA_CHKConnections = new CLS_CHKConnections();

            // AllNull reads every public property of the connection set by reflection and is true
            // only if each one is null. In that case the method skips every verification step,
            // skips the commit, and returns 0.
            try
            {
                //abrir la coneccion para esta clase
                PROCNASA_CHKConnections.StartConnectionsAndTransactions();

                //verificar si hay conecciones
                Boolean AllNull = PROCNASA_CHKConnections.GetType().GetProperties().All(p => p.GetValue(PROCNASA_CHKConnections) == null);
                // Stays 0 when no connection exists; otherwise it takes the base result. Just
                // before the base call, the connection set is stored in the static
                // SqlHelper.CHKConnections, so any code that reads that static during the
                // following steps sees these connections.
                int ExecuteAssembly = 0;

                //ejecutar el codigo si hay alguna conexion creada
                if (!AllNull)
                {
                    //Pasar a toda la aplicacion a partir de ahora esas conecciones
                    SqlHelper.CHKConnections = PROCNASA_CHKConnections;

                    //Verificar informacion default de booktables.
                    ExecuteAssembly = base.ExecuteAssemblyBookStructure();

                    // Verificar procedimientos almacenados.
                    SetStatusMessage("Verificando procedimientos almacenados...");
                    // Stored procedures are verified before reports, subsets and account systems
                    // are built, so those later steps run after procedure verification has
                    // finished.
                    verifyDefaultStoredProcedures();

                    // Verificar reportes.
                    SetStatusMessage("Verificando reportes default...");
                    // Report definitions are created or found here. VerifyContaNetMenu, which runs
                    // later in this method, looks reports up by name and uses the ids as menu
                    // targets.
                    verifyDefaultReport();

                    //Verificar subconjuntos
                    SetStatusMessage("Verificando subconjuntos...");
                    // Subset setup comes after the report step and before the CFDI catalogs.
                    VerifyDefaultSubset();

                    //Verificar estructura de tablas de CFDI
                    SetStatusMessage("Descargando catálogos de CFDI...");
                    // A fresh CLS_CFDIMaster is used for this one call; if the download throws,
                    // the rest of the chain is skipped and the catch rolls back.
                    CLS_CFDIMaster CFDIMaster = new CLS_CFDIMaster();
                    CFDIMaster.DescargaCatalogosCfdi33();

                    //Actualizar esquema de bd ContaNET
                    SetStatusMessage("Aplicando correcciones...");
                    // MenuOptionFixes receives the same DLL name and program code that
                    // VerifyContaNetMenu later uses for its "DLL" options. FixColumnsLength then
                    // runs on the same instance.
                    CLS_Fixes_BAL Fixes_BAL = new CLS_Fixes_BAL();
                    Fixes_BAL.MenuOptionFixes(DefaultWinFormsDLL, m_AssemblyName);
                    Fixes_BAL.FixColumnsLength();

                    //Verificar procesos requeridos para Certificados digitales            
                    SetStatusMessage("Verificando tabla de certificados...");
                    // The certificate book is created or has its fields checked before the alter
                    // step on the next call, so the alter step always follows a create-or-check
                    // pass.
                    VerifyCertificateTable();

                    // Actualizar tabla de certificados
                    SetStatusMessage("Actualizando tabla de certificados...");
                    // The class is named in full here, selecting the one in the Dalvatix
                    // namespace; the instance is used for this single call.
                    new LORVAVEX.MINETRA.Satelites.Dalvatix.CLS_CertificadoBAL().AlterTableCertificateTable();

                    // Actualizar tabla de polizas.
                    SetStatusMessage("Actualizando tabla de pólizas...");
                    // AlterPolizas runs after the certificate steps and before the mail-template
                    // check.
                    CLS_PolizasSAT_BAL PolizaSATBAL = new CLS_PolizasSAT_BAL();
                    PolizaSATBAL.AlterPolizas();

                    // Actualizar plantillas de correo
                    SetStatusMessage("Verificando plantillas de correo...");
                    // Mail templates are verified on a new instance used only for this call.
                    CLS_ContabilidadElectronicaBAL ContaElectronicaBAL = new CLS_ContabilidadElectronicaBAL();
                    ContaElectronicaBAL.VerifyMailTemplate();

                    // Insertar registros default para INVERT.
                    SetStatusMessage("Verificando registros default (INVERT)...");
                    // One CLS_CHK_InfoSAT_BAL instance serves the default inserts, all three
                    // account-system setups and the Cuentas Flujo procedure that follow.
                    CLS_CHK_InfoSAT_BAL SAT_CHK = new CLS_CHK_InfoSAT_BAL();
                    SAT_CHK.InsertaRegistrosDefault();

                    // Verificar Sistema Contable - InfoSAT.
                    SetStatusMessage("Verificando sistema contable ERP Balanza...");
                    // Each of the three account systems goes through the same three calls in the
                    // same order: default records for the code, the system itself (code, name,
                    // description), then basic reports under that code. The codes "InfoSAT_ERP",
                    // "InfoSAT_XML" and "InfoSAT_ERPpolizas" must match those given to
                    // CLS_CuentaContableBAL and CLS_DepartamentoBAL in VerifyContaNetMenu. They
                    // are also the prefixes of the report names it resolves there.
                    SAT_CHK.AccountSystemRegistrosDefault("InfoSAT_ERP");
                    SAT_CHK.CreateAccountSystem("InfoSAT_ERP", "InfoSAT_ERP", "Sistema contable InfoSAT ERP");
                    CLS_BasicReports_BAL.CreateAccountSystemBasicReports("InfoSAT_ERP"); // Reportes para el Libro mayor y balanza de Comprobación

                    // Verificar Sistema Contable - InfoSAT_XML.
                    SetStatusMessage("Verificando sistema contable Pólizas XML...");
                    SAT_CHK.AccountSystemRegistrosDefault("InfoSAT_XML");
                    SAT_CHK.CreateAccountSystem("InfoSAT_XML", "InfoSAT_XML", "Sistema contable InfoSAT XML");
                    CLS_BasicReports_BAL.CreateAccountSystemBasicReports("InfoSAT_XML"); // Reportes para el Libro mayor y balanza de Comprobación

                    // Verificar Sistema Contable - InfoSAT_ERPpolizas.
                    SetStatusMessage("Verificando sistema contable ERP Pólizas...");
                    SAT_CHK.AccountSystemRegistrosDefault("InfoSAT_ERPpolizas");
                    SAT_CHK.CreateAccountSystem("InfoSAT_ERPpolizas", "InfoSAT_ERPpolizas", "Sistema contable InfoSAT ERP pólizas");
                    CLS_BasicReports_BAL.CreateAccountSystemBasicReports("InfoSAT_ERPpolizas"); // Reportes para el Libro mayor y balanza de Comprobación
                    
                    // Crear el procedimiento almacenado que depende de otras tablas.
                    SetStatusMessage("Verificando procedimiento almacenado de Cuentas Flujo...");
                    // Placed after all three account systems have been set up, so the tables this
                    // procedure relies on are handled before it is created.
                    SAT_CHK.CreateCuentaFlujoProcedure();

                    //verificar comparador de sistemas
                    SetStatusMessage("Verificando comparador de sistemas contables...");
                    // Static call made after the account systems exist; the menu later links to
                    // the report name "InfoSAT_COMPARADOR_XML_ERPPOLIZAS".
                    CLS_SistemaContable_BAL.Comparador_XML_ERPPolizas_report();

                    // Instala imagen the fondo de la aplicación.
                    InstallBackgroundImage();
                   
                    //Verificar opciones de Navegacion default para MinetraCore.
                    VerifyContaNetMenu();

                    //configurar Ribbon.
                    VerifyContaNETRibbon();

                    //realizar commit en SQl Server
                    PROCNASA_CHKConnections.CloseWithCommit();

                    // Estatus final
                    SetStatusMessage("Finalizando verificación...");
                }

                // Reached with the base result after a commit, or with 0 when no connection was
                // opened.
                return ExecuteAssembly;
            }
            catch (Exception Error)
            {
                //si hay alguna transaccion pendiente hacer Rollback
                if (SqlHelper.CHKConnections != null)
                {
                    // The rollback acts on the local connection set but is guarded by the shared
                    // static. If StartConnectionsAndTransactions itself threw, the static still
                    // holds whatever value it had before this call.
                    PROCNASA_CHKConnections.CloseWithRollBack();
                }

                // The new exception carries only this prefixed message text, for example
                // "CLS_CheckContaNET.ExecuteAssemblyBookStructure: <inner message>". The original
                // type, inner exception and stack trace are not attached, and the message is also
                // written to the console.
                String message = String.Format("CLS_CheckContaNET.ExecuteAssemblyBookStructure: {0}", Error.Message);
                Console.WriteLine(message);
                throw new Exception(message);
            }
		}

		/// <summary>
		/// Returns the fixed module description constant.
		/// </summary>
		public override String GetAssemblyDescription()
		{
			return m_AssemblyDescription;
		}

		/// <summary>
		/// The module icon is an embedded resource image.
		/// </summary>
		public override System.Drawing.Image GetAssemblyIcon()
		{
			return Resources.CN_02;
		}

		/// <summary>
		/// Returns the program code constant that also owns all records created by this class.
		/// </summary>
		public override String GetAssemblyName()
		{
			return m_AssemblyName;
		}

		/// <summary>
		/// No URL is provided for this module.
		/// </summary>
		public override String GetAssemblyUrl()
		{
			return "";
		}

		/// <summary>
		/// Builds the list in a fixed order: SAT catalogue, balance, pólizas, general config, SAT
		/// grouper, póliza types, currency, payment method, certificate, XML generation log, folio
		/// and account auxiliaries, company info, the LORVAVEX_PELRETIA general config, account
		/// statements, ERP statement movements, ERP working paper, income accounts, unassigned
		/// UUIDs and the GARMETRA catalogue. INVERT books come last. Any failure discards the whole
		/// list and throws.
		/// </summary>
		public override List<CLS_BookStructure> GetDefaultBookStruct()
		{
			// Declared outside the try so that the return after it hands back the filled list.
			List<CLS_BookStructure> BookStructList = new List<CLS_BookStructure>();

            try
			{
				//Regresar catalogo del SAT.
                CLS_CatalogoSAT_BAL CatalogoSAT_BAL = new CLS_CatalogoSAT_BAL();
                // Each BAL is created, asked once for its structure under m_AssemblyName, and then
                // left unused.
                BookStructList.Add(CatalogoSAT_BAL.GetBookStructure(m_AssemblyName));

				//Regresar balanza del SAT.
                CLS_BalanzaSAT_BAL BalanzaSAT_BAL = new CLS_BalanzaSAT_BAL();
                BookStructList.Add(BalanzaSAT_BAL.GetBookStructure(m_AssemblyName));

                //Regresar poliza del SAT.
                CLS_PolizasSAT_BAL PolizaSATBAL = new CLS_PolizasSAT_BAL();
                BookStructList.Add(PolizaSATBAL.GetBookStructure(m_AssemblyName));

				//Regresar configuracion general.
				CLS_GeneralConfigBAL GeneralConfigBAL = new CLS_GeneralConfigBAL();
				BookStructList.Add(GeneralConfigBAL.GetBookStructure(m_AssemblyName));

				//Regresar Agrupador SAT.
				CLS_CodAgrupadorCuentasSAT_BAL CodAgrupadorCuentasSATBAL = new CLS_CodAgrupadorCuentasSAT_BAL();
				BookStructList.Add(CodAgrupadorCuentasSATBAL.GetBookStructure(m_AssemblyName));

                // Regresar catalogo de tipo de poliza.
                CLS_TipoPolizaSAT_BAL TipoPolizaSABBAL = new CLS_TipoPolizaSAT_BAL();
                BookStructList.Add(TipoPolizaSABBAL.GetBookStructure(m_AssemblyName));

                //Regresar catalogo de Moneda.
                CLS_Moneda_BAL MOneda_BAL = new CLS_Moneda_BAL();
                BookStructList.Add(MOneda_BAL.GetBookStructure(m_AssemblyName));

                //Regresar catalogo de Metodo Pago.
                CLS_MetodoPago_BAL MetodoPago_BAL = new CLS_MetodoPago_BAL();
                BookStructList.Add(MetodoPago_BAL.GetBookStructure(m_AssemblyName));
                
                //Regresar certificado
                CLS_CertificadoBAL CertificadoBAL = new CLS_CertificadoBAL();
                // Certificates and company info use their own method names,
                // GetCertificateBookStructure and GetCompanyInfoBookStructure, rather than
                // GetBookStructure.
                BookStructList.Add(CertificadoBAL.GetCertificateBookStructure(m_AssemblyName));

                // Regresar Bitacora de Generacion de Archivos XML.
                CLS_BitacoraGeneracionBAL BitacoraGeneracionBAL = new CLS_BitacoraGeneracionBAL();
                BookStructList.Add(BitacoraGeneracionBAL.GetBookStructure(m_AssemblyName));

                // Regresar Auxiliar de Folios.
                CLS_AuxiliarDeFoliosBAL AuxiliarDeFoliosBAL = new CLS_AuxiliarDeFoliosBAL();
                BookStructList.Add(AuxiliarDeFoliosBAL.GetBookStructure(m_AssemblyName));

                // Regresar Auxiliar de Cuentas.
                CLS_AuxiliarDeCuentasBAL CLS_AuxiliarDeCuentasBAL = new CLS_AuxiliarDeCuentasBAL();
                BookStructList.Add(CLS_AuxiliarDeCuentasBAL.GetBookStructure(m_AssemblyName));

                // Regresar Auxiliar de Compañia
                CLS_CompaniaBAL CLS_CompaniaBAL = new CLS_CompaniaBAL();
                BookStructList.Add(CLS_CompaniaBAL.GetCompanyInfoBookStructure(m_AssemblyName));



                // Configuración General de ContaNET GARMETRA.
                Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL LORVAVEXGeneralConfigBAL = new Interfaces.LORVAVEX_PELRETIA.CLS_GeneralConfigLORVAVEX_PELRETIA_BAL();
                // The same program code is passed here, so this configuration is owned by this
                // module like the others.
                BookStructList.Add(LORVAVEXGeneralConfigBAL.GetBookStructure(m_AssemblyName));

                // The account-statement BALs come from the EstadosDeCuenta namespace imported
                // above.
                CLS_EstadoCuenta_BAL EstadosCuentaBAL = new CLS_EstadoCuenta_BAL();
                BookStructList.Add(EstadosCuentaBAL.GetBookStructure(m_AssemblyName));

                CLS_MovimientosEstadosCuentaERP_BAL MovEstadosCuentaERPBAL = new CLS_MovimientosEstadosCuentaERP_BAL();
                BookStructList.Add(MovEstadosCuentaERPBAL.GetBookStructure(m_AssemblyName));

                CLS_PapelTrabajoERP_BAL PapelDeTrabajoERPBAL = new CLS_PapelTrabajoERP_BAL();
                BookStructList.Add(PapelDeTrabajoERPBAL.GetBookStructure(m_AssemblyName));

                CLS_CuentasIngreso_BAL CuentasIngresoBAL = new CLS_CuentasIngreso_BAL();
                BookStructList.Add(CuentasIngresoBAL.GetBookStructure(m_AssemblyName));
                #region [099 - Integración UUID]
                
                // UUIDs sin asignar.
                Interfaces.LORVAVEX_PELRETIA.CLS_UUIDsSinAsignar_BAL RelacionUUIDERPBAL = new Interfaces.LORVAVEX_PELRETIA.CLS_UUIDsSinAsignar_BAL();
                // Unassigned-UUID structure for the UUID-to-póliza assignment feature, which the
                // menu exposes as "Asignación de UUID a pólizas".
                BookStructList.Add(RelacionUUIDERPBAL.GetBookStructure(m_AssemblyName));

                //Catalogo de cuentas GARMETRA.
                Interfaces.LORVAVEX_PELRETIA.CLS_ContanetGARMETRA_Catalago_BAL SQLCatalogovs_BAL = new Interfaces.LORVAVEX_PELRETIA.CLS_ContanetGARMETRA_Catalago_BAL();
                // After this line, GetInvertXmlBookStructure receives the list built so far and
                // returns only the INVERT books whose names are not in it.
                BookStructList.Add(SQLCatalogovs_BAL.GetBookStructure(m_AssemblyName));
                #endregion
                // Regresar las tablas de INVERT.
                BookStructList.AddRange(GetInvertXmlBookStructure(BookStructList));
			}
            catch (Exception Error)
			{
                String message = String.Format("CLS_CheckContaNET.GetDefaultBookStruct: {0}", Error.Message);
                Console.WriteLine(message);
                throw new Exception(message);
			}
			// Reached only when every structure was collected without an exception.
			return BookStructList;
		}

		#endregion
		#region [Privados]

		/// <summary>
		/// A new CLS_Reports_BAL is created for this single call to VerifyDefaultProcedures.
		/// </summary>
		private void verifyDefaultStoredProcedures()
		{
			CLS_Reports_BAL ReportsBAL = new CLS_Reports_BAL();
			ReportsBAL.VerifyDefaultProcedures();
		}

		/// <summary>
		/// Runs a fixed series of report get-or-create calls on three BAL instances. The
		/// ContaNET-to-AuditaNET comparison reports come first, then the electronic-accounting
		/// catalogue, balance and pólizas reports, then the ERP working paper, bank reconciliation
		/// and pólizas-vs-SAT reports.
		/// </summary>
		private void verifyDefaultReport()
		{
			CLS_Reports_BAL ReportsBAL = new CLS_Reports_BAL();
			
            // Llamdo para realizar el Comparativo de AuditaNETvsContaNET.
			ReportsBAL.getCreateReportContaNETAuditoriaVsAuditaNET();
            // Llamdo para realizar el Comparativo de AuditaNETvsContaNET.
            ReportsBAL.getCreateReportContaNETAuditoriaContaNETVsAuditaNET_N_ContaNET();

            //Llamado para crear el reporte Catalogo de Contabilidad electronica a partir del ContaNET; solo aplica para exportar la informacion a los campos fijos.
            ReportsBAL.getCreateReportContabilidadElectronicaCatalogo_ContaNET();

            //Llamado para crear el reporte Contabilidad electronica Balanza a partir del ContaNET; solo aplica para exportar la información a los campos fijos.
            ReportsBAL.getCreateReportContabilidadElectronicaBalanza_ContaNET();

            //Llamado para crear el reporte Contabilidad electronica Polizas a partir del ContaNET; solo aplica para exportar la informacion a los campos fijos.
            ReportsBAL.getCreateReportContabilidadElectronicaPolizas_ContaNET();

            //Llamado para validar la existencia o bien en caso de no existir crear el reporte llamado PapelDeTrabajoERP.
            CLS_PapelTrabajoERP_BAL OReporteERP = new CLS_PapelTrabajoERP_BAL();
            // A single CLS_PapelTrabajoERP_BAL instance handles both the working-paper report and
            // the bank reconciliation report.
            OReporteERP.GetOrCreateReportPapelDeTrabajoERP();

            //Llamado para validar la existencia o bien en caso de no existir crear el reporte llamado ConciliacionMoviientosBanco.
            OReporteERP.GetOrCreateReportConciliacionMovimientosBanco();

            //Llamado para validar la existencia o bien, en caso de no existir, crear el reporte llamado Polizas vs SAT
            CLS_PolizasSAT_BAL PolizasSATBAL = new CLS_PolizasSAT_BAL();
            // The pólizas-vs-SAT report is handled last, on its own CLS_PolizasSAT_BAL instance.
            PolizasSATBAL.GetOrCreateReportPolizasvsSAT();
		}

        /// <summary>
        /// Delegates to the income-accounts BAL, which finds the income-accounts subset or creates
        /// it.
        /// </summary>
        private void VerifyDefaultSubset()
        {
            // Verifica la existencia del subconjunto de Cuentas de Ingreso, de no existir lo crea.
            CLS_CuentasIngreso_BAL CuentasIngreso = new CLS_CuentasIngreso_BAL();
            // Called from ExecuteAssemblyBookStructure after the report step and before the CFDI
            // catalog download.
            CuentasIngreso.GetOrCreateSubsetCuentasIngreso();
        }
		
        ///<summary>
		///Verifica la informacion (default) de la tabla de Navegacion, de los productos inscritos.
		///</summary>
		private void VerifyContaNetMenu()
		{
			// Any failure, including a missing tree configuration, is rethrown with the method
			// name prefixed, and the caller then rolls back the whole verification.
			try
			{
				// The node holds ParentId 0 and this program code; it is the filter passed to
				// MenuBAL.FindBy before any items are created.
				CLS_MenuInfo GeneralConfigNode = new CLS_MenuInfo();
				// Shared by most "REPORTE" options below. A few options create a new CLS_ReportBAL
				// inline for their GetId call.
				CLS_ReportBAL ReportBAL = new CLS_ReportBAL();

				//Consulta del menú de ContaNET.
				GeneralConfigNode.ParentId = 0;
                GeneralConfigNode.ProgramCode = m_AssemblyName;

                //Referencia a los árboles de catálogo de cuentas.
                CLS_CuentaContableBAL BalanzaCuentaContableBAL = new CLS_CuentaContableBAL("InfoSAT_ERP");
                CLS_CuentaContableBAL XMLCuentaContableBAL = new CLS_CuentaContableBAL("InfoSAT_XML");
                CLS_CuentaContableBAL PolizasCuentaContableBAL = new CLS_CuentaContableBAL("InfoSAT_ERPpolizas");

                // A null configuration or an Id of 0 or below stops the menu build. The Id becomes
                // the target of an "ARBOL" option below, so a non-positive Id would leave that
                // option without a usable tree.
                CLS_BookTreeStructCfgInfo erpTreeInfo = BalanzaCuentaContableBAL.GetOrCreateCuentaContableTreeConfig();
                if (erpTreeInfo == null || erpTreeInfo.Id <= 0)
                    throw new Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas para infoSAT_ERP.");

                CLS_BookTreeStructCfgInfo xmlTreeInfo = XMLCuentaContableBAL.GetOrCreateCuentaContableTreeConfig();
                if (xmlTreeInfo == null || xmlTreeInfo.Id <= 0)
                    throw new Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas para infoSAT_XML.");

                //Agregar para pólizas 2.0
                CLS_BookTreeStructCfgInfo polizasTreeInfo = PolizasCuentaContableBAL.GetOrCreateCuentaContableTreeConfig();
                if (polizasTreeInfo == null || polizasTreeInfo.Id <= 0)
                    throw new Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas para infoSAT_ERPpolizas.");
                
                //Referencia a los árboles de Departamento.
                CLS_DepartamentoBAL BalanzaDepartamentoBAL = new CLS_DepartamentoBAL("InfoSAT_ERP");
                CLS_DepartamentoBAL XMLDepartamentoBAL = new CLS_DepartamentoBAL("InfoSAT_XML");
                CLS_DepartamentoBAL PolizasDepartamentoBAL = new CLS_DepartamentoBAL("InfoSAT_ERPpolizas");

                // Department trees follow the same rule: the configuration must exist with a
                // positive Id before any menu entries are written.
                CLS_BookTreeStructCfgInfo deptoErpTreeInfo = BalanzaDepartamentoBAL.GetOrCreateDeptoContableTreeConfig();
                if (deptoErpTreeInfo == null || deptoErpTreeInfo.Id <= 0)
                    throw new Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas para infoSAT_ERP.");

                CLS_BookTreeStructCfgInfo deptoXmlTreeInfo = XMLDepartamentoBAL.GetOrCreateDeptoContableTreeConfig();
                if (deptoXmlTreeInfo == null || deptoXmlTreeInfo.Id <= 0)
                    throw new Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas para infoSAT_XML.");

                CLS_BookTreeStructCfgInfo deptoPolizasTreeInfo = PolizasDepartamentoBAL.GetOrCreateDeptoContableTreeConfig();
                if (deptoPolizasTreeInfo == null || deptoPolizasTreeInfo.Id <= 0)
                    throw new Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas para infoSAT_ERPpolizas.");

                // All items and options below are created through this one CLS_MENU instance.
                CLS_MENU MenuBAL = new CLS_MENU();
                // FindBy runs with the root filter for this program code before the menu items are
                // created.
                MenuBAL.FindBy(GeneralConfigNode);

                // CreateMenuItem returns an int id, and later calls pass it as the parent. The
                // root item has parent 0 and its caption equals the program code. Under it are
                // four branches: Configuración, Operación, Reportes and Procesos.
                int LgParent = MenuBAL.CreateMenuItem("0501000000", 0, m_AssemblyName, "", m_AssemblyName);

                // Resolves book ids by name for the "TABLA" and "BOOK" options under Mensual.
                LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book Book = new LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book();

                // ReportsParent is the id of the "Configuración" branch, which holds "Inicializa
                // Sistema" and "Configuración Básica".
                int ReportsParent = MenuBAL.CreateMenuItem("0501010001", LgParent, "Configuración", "", m_AssemblyName);

                //Opciones de configuración

                // Aqui se hacen las configuraciones iniciales.
                int ConfigParent = MenuBAL.CreateMenuItem("0501010002", ReportsParent, "Inicializa Sistema", "", m_AssemblyName);
                // Argument order: code, parent id, caption, empty string, type, target, parameter
                // string, PNG icon bytes, empty string, program code. For "DLL" the target is
                // DefaultWinFormsDLL; String.Format("{0}", x) returns x unchanged. Each icon is an
                // embedded resource converted to PNG bytes.
                MenuBAL.CreateMenuOption("0502010003", ConfigParent, "Configuración General", "", "DLL", String.Format("{0}", DefaultWinFormsDLL), "&USR &PASS CN06",
                    CLS_Image.ConvertImageToByteArray(Resources.Properties_32x32, ImageFormat.Png), "", m_AssemblyName);
                // Configuraciones INVERT.
                MenuBAL.CreateMenuOption("0502010004", ConfigParent, "Configuración General (INVERT)", "", "DLL", String.Format("{0}", DefaultWinFormsDLL), "&USR &PASS CN22",
                    CLS_Image.ConvertImageToByteArray(Resources.Properties_32x32, ImageFormat.Png), "", m_AssemblyName);

                // Aqui se ponen las configuraciones básicas.
                int ConfigBasicParent = MenuBAL.CreateMenuItem("0501010005", ReportsParent, "Configuración Básica", "", m_AssemblyName);
                // Certificate configuration opens through the same DLL with its own parameter
                // string.
                MenuBAL.CreateMenuOption("0502010006", ConfigBasicParent, "Configuración de Certificado", "", "DLL", String.Format("{0}", DefaultWinFormsDLL), "&USR &PASS CNCC",
                    CLS_Image.ConvertImageToByteArray(Resources.Customization_32x32, ImageFormat.Png), "", m_AssemblyName);
                // For "REPORTE" the target is the id that GetId returns for the report name
                // "ContaNET_Catalogo".
                MenuBAL.CreateMenuOption("0502030007", ConfigBasicParent, "Catálogo de Cuentas", "", "REPORTE", new CLS_ReportBAL().GetId("ContaNET_Catalogo"),
                    CLS_Image.ConvertImageToByteArray(Resources.Financial_32x32, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_ERP TREE
                MenuBAL.CreateMenuOption("0502010008", ConfigBasicParent, "ERP Balanza. Catálogo de Cuentas", "", "ARBOL", erpTreeInfo.Id,
                    CLS_Image.ConvertImageToByteArray(Resources.File_Documents_Search, ImageFormat.Png), "", m_AssemblyName);
                //DEPARTAMENTO INFOSAT_ERP TREE
                MenuBAL.CreateMenuOption("0502010009", ConfigBasicParent, "ERP Balanza. Catálogo de Departamentos", "", "ARBOL", deptoErpTreeInfo.Id,
                    CLS_Image.ConvertImageToByteArray(Resources.File_Documents_New, ImageFormat.Png), "", m_AssemblyName);


                //INFOSAT_ERPpolizas TREE
                MenuBAL.CreateMenuOption("0502010010", ConfigBasicParent, "ERP Pólizas. Catálogo de Cuentas", "", "ARBOL", polizasTreeInfo.Id,
                    CLS_Image.ConvertImageToByteArray(Resources.File_Documents_Search, ImageFormat.Png), "", m_AssemblyName);
                //DEPARTAMENTO INFOSAT_ERPpolizas TREE
                MenuBAL.CreateMenuOption("0502010011", ConfigBasicParent, "ERP Pólizas. Catálogo de Departamentos", "", "ARBOL", deptoPolizasTreeInfo.Id,
                    CLS_Image.ConvertImageToByteArray(Resources.File_Documents_New, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_XML TREE
                MenuBAL.CreateMenuOption("0502010012", ConfigBasicParent, "Pólizas XML. Catálogo de Cuentas", "", "ARBOL", xmlTreeInfo.Id,
                    CLS_Image.ConvertImageToByteArray(Resources.File_Documents_Search, ImageFormat.Png), "", m_AssemblyName);
                //DEPARTAMENTO INFOSAT_XML TREE
                MenuBAL.CreateMenuOption("0502010013", ConfigBasicParent, "Pólizas XML. Catálogo de Departamentos", "", "ARBOL", deptoXmlTreeInfo.Id,
                    CLS_Image.ConvertImageToByteArray(Resources.File_Documents_New, ImageFormat.Png), "", m_AssemblyName);

                // The "Operación" branch holds a single child, "Mensual", which carries all the
                // operation options.
                int OperationParent = MenuBAL.CreateMenuItem("0501020014", LgParent, "Operación", "", m_AssemblyName);

                // Mensual's options mix types: "DLL" forms, a "TABLA" and a "BOOK" target, and the
                // UUID assignment form.
                int MonthlyParent = MenuBAL.CreateMenuItem("0501020016", OperationParent, "Mensual", "", m_AssemblyName);
                // Its caption matches an item in the Ribbon "Conciliación" group, which
                // VerifyContaNETRibbon sets up after this method.
                MenuBAL.CreateMenuOption("0502030017", MonthlyParent, "Auditoria ContaNET vs AuditaNET", "", "DLL", String.Format("{0}", DefaultWinFormsDLL), "&USR &PASS CN08",
                   CLS_Image.ConvertImageToByteArray(Resources.pic_balance, ImageFormat.Png), "", m_AssemblyName);

                // Se pasó la entrada del validador a este menú en lugar del de reportes.
                MenuBAL.CreateMenuOption("0502030018", MonthlyParent, "Válidador Pólizas vs Balanza", "", "DLL", DefaultWinFormsDLL, "&USR &PASS CNVA",
                    CLS_Image.ConvertImageToByteArray(Resources.CheckBox2_32x32, ImageFormat.Png), "", m_AssemblyName);

                //Se agrega la opción en el menú nuevo ContaNET, a la que se le quitaron de ContaNET_X (valida origen del archivo XLS)
                MenuBAL.CreateMenuOption("0502020019", MonthlyParent, "Importar Layouts XLS (CT y BL)", "", "DLL", String.Format("{0}", DefaultWinFormsDLL), "&USR &PASS CN18", 
                   CLS_Image.ConvertImageToByteArray(Resources.SpreadSheet_Add, ImageFormat.Png), "", m_AssemblyName);

                //Se agrega la opción en el menú nuevo ContaNET
                MenuBAL.CreateMenuOption("0502020020", MonthlyParent, "Importar Layouts XLS (PL)", "", "DLL", String.Format("{0}", DefaultWinFormsDLL), "&USR &PASS CN19",
                   CLS_Image.ConvertImageToByteArray(Resources.SpreadSheet_Add, ImageFormat.Png), "", m_AssemblyName);

                // XML file generation for the SAT, opened through the DLL with its own parameter
                // string.
                MenuBAL.CreateMenuOption("0502020021", MonthlyParent, "Generar Archivos XML SAT", "", "DLL", String.Format("{0}", DefaultWinFormsDLL), "&USR &PASS CN03",
                    CLS_Image.ConvertImageToByteArray(Resources.ExportToXML_32x32, ImageFormat.Png), "", m_AssemblyName);
                MenuBAL.CreateMenuOption("0502020022", MonthlyParent, "Auxiliar de Folios Zalbeno", "", "DLL", String.Format("{0}", DefaultWinFormsDLL), "&USR &PASS CN05",
                    CLS_Image.ConvertImageToByteArray(Resources.Drive_USB_Connected, ImageFormat.Png), "", m_AssemblyName);
                // "TABLA" and "BOOK" options both take a book id that Book.GetId resolves from a
                // book name.
                MenuBAL.CreateMenuOption("0502020023", MonthlyParent, "Ver Catálogo de Cuentas", "", "TABLA", Book.GetId("ContaNET_CatalogoSAT"),
                    CLS_Image.ConvertImageToByteArray(Resources.File_Documents_Search, ImageFormat.Png), "", m_AssemblyName);
				// The "anios" book is resolved by name through the same Book instance.
				MenuBAL.CreateMenuOption("0502020024", MonthlyParent, "Captura de Años", "", "BOOK", Book.GetId("anios"),
                    CLS_Image.ConvertImageToByteArray(Resources.SwitchTimeScalesTo_32x32, ImageFormat.Png), "", m_AssemblyName);

                // Opción para el manejo de las importaciones de XML del SAT.
                MenuBAL.CreateMenuOption("0502020025", MonthlyParent, "Administrador de Importaciones (INVERT)", "", "DLL", String.Format("{0}", DefaultWinFormsDLL), "&USR &PASS CN26",
                    CLS_Image.ConvertImageToByteArray(Resources.Cabinet_2_Check, ImageFormat.Png), "", m_AssemblyName);
                
                #region [099 - Integración UUID]
                 //Se modifico el nombre de "Integración UUID" a "Asignación de UUID a pólizas" para no confundir con algún otro proyecto.
                MenuBAL.CreateMenuOption("0502020026", MonthlyParent, "Asignación de UUID a pólizas", "", "DLL", String.Format("{0}", DefaultWinFormsDLL), "&USR &PASS CNAU2",
                    CLS_Image.ConvertImageToByteArray(Resources.ViewMergedData_32x32, ImageFormat.Png), "", m_AssemblyName);
                #endregion

                // "Reportes" hangs from the root and holds the direct report options plus two
                // sub-branches, "Balanza y auxiliares" and "Pólizas".
                int MonthlyReportsParent = MenuBAL.CreateMenuItem("0501030027", LgParent, "Reportes", "", m_AssemblyName);

                // Both "ContaNET_Balanza" and "ContaNET_Polizas" below are looked up on fresh
                // CLS_ReportBAL instances.
                MenuBAL.CreateMenuOption("0502030028", MonthlyReportsParent, "Balanza de Comprobación", "", "REPORTE", new CLS_ReportBAL().GetId("ContaNET_Balanza"),
                    CLS_Image.ConvertImageToByteArray(Resources.Column2_32x32, ImageFormat.Png), "", m_AssemblyName);
                MenuBAL.CreateMenuOption("0502030029", MonthlyReportsParent, "Libro de Pólizas", "", "REPORTE", new CLS_ReportBAL().GetId("ContaNET_Polizas"),
                    CLS_Image.ConvertImageToByteArray(Resources.SubtotalsPivotTable_32x32, ImageFormat.Png), "", m_AssemblyName);
                MenuBAL.CreateMenuOption("0502030030", MonthlyReportsParent, "Facturas no Contabilizadas.", "", "DLL", String.Format("{0}", DefaultWinFormsDLL), "&USR &PASS CN21",
                    CLS_Image.ConvertImageToByteArray(Resources.Database_32x32, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_ERP BALANCE GENERAL
                MenuBAL.CreateMenuOption("0502030031", MonthlyReportsParent, "ERP Balanza. Balance general", "", "REPORTE", ReportBAL.GetId("InfoSAT_ERP_cxcBalanceGeneral"),
                    CLS_Image.ConvertImageToByteArray(Resources.Data_3_Information_1, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_ERP ESTADO RESULTADO
                MenuBAL.CreateMenuOption("0502030032", MonthlyReportsParent, "ERP Balanza. Estado de resultados", "", "REPORTE", ReportBAL.GetId("InfoSAT_ERP_cxcEstadoDeResultados"),
                    CLS_Image.ConvertImageToByteArray(Resources.Data_3_List_4, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_ERPpolizas BALANCE GENERAL
                MenuBAL.CreateMenuOption("0502030033", MonthlyReportsParent, "ERP Pólizas. Balance general", "", "REPORTE", ReportBAL.GetId("InfoSAT_ERPpolizas_cxcBalanceGeneral"),
                    CLS_Image.ConvertImageToByteArray(Resources.Data_3_Information_1, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_ERPpolizas ESTADO RESULTADO
                MenuBAL.CreateMenuOption("0502030034", MonthlyReportsParent, "ERP Pólizas. Estado de resultados", "", "REPORTE", ReportBAL.GetId("InfoSAT_ERPpolizas_cxcEstadoDeResultados"),
                    CLS_Image.ConvertImageToByteArray(Resources.Data_3_List_4, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_XML BALANCE GENERAL
                MenuBAL.CreateMenuOption("0502030035", MonthlyReportsParent, "Pólizas XML. Balance general", "", "REPORTE", ReportBAL.GetId("InfoSAT_XML_cxcBalanceGeneral"),
                    CLS_Image.ConvertImageToByteArray(Resources.Data_3_Information_1, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_XML ESTADO RESULTADO
                MenuBAL.CreateMenuOption("0502030036", MonthlyReportsParent, "Pólizas XML. Estado de resultados", "", "REPORTE", ReportBAL.GetId("InfoSAT_XML_cxcEstadoDeResultados"),
                    CLS_Image.ConvertImageToByteArray(Resources.Data_3_List_4, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_XML COMPARADOR DE UUIDs
                MenuBAL.CreateMenuOption("0502030037", MonthlyReportsParent, "Pólizas XML. Comparador UUIDs", "", "REPORTE", ReportBAL.GetId("InfoSAT_COMPARADOR_XML_ERPPOLIZAS"),
                    CLS_Image.ConvertImageToByteArray(Resources.Data_3_List_4, ImageFormat.Png), "", m_AssemblyName);

                // Sub-branch of Reportes with the trial balance plus monthly and annual
                // auxiliaries, one set for each of the three account systems. Report names are the
                // account-system code followed by a suffix.
                int BalanceAuxiliaresParent = MenuBAL.CreateMenuItem("0501030038", MonthlyReportsParent, "Balanza y auxiliares", "", m_AssemblyName);

                //INFOSAT_ERP BALANZA DE COMPROBACION
                MenuBAL.CreateMenuOption("0502030039", BalanceAuxiliaresParent, "ERP Balanza. Balanza de comprobación", "", "REPORTE", ReportBAL.GetId("InfoSAT_ERP_cxcBalanzaDeComprobacion"),
                    CLS_Image.ConvertImageToByteArray(Resources.File_Sharing, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_ERP AUXILIAR DE CUENTAS MENSUAL
                MenuBAL.CreateMenuOption("0502030040", BalanceAuxiliaresParent, "ERP Balanza. Auxiliar mensual", "", "REPORTE", ReportBAL.GetId("InfoSAT_ERP_cxcAuxiliarDeCuentas"),
                    CLS_Image.ConvertImageToByteArray(Resources.Report_Search, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_ERP AUXILIAR DE CUENTAS ANUAL
                MenuBAL.CreateMenuOption("0502030041", BalanceAuxiliaresParent, "ERP Balanza. Auxiliar anual", "", "REPORTE", ReportBAL.GetId("InfoSAT_ERP_cxcAuxiliarDeCuentasAnual"),
                   CLS_Image.ConvertImageToByteArray(Resources.Report_Search, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_ERPpolizas BALANZA DE COMPROBACION
                MenuBAL.CreateMenuOption("0502030042", BalanceAuxiliaresParent, "ERP Pólizas. Balanza de comprobación", "", "REPORTE", ReportBAL.GetId("InfoSAT_ERPpolizas_cxcBalanzaDeComprobacion"),
                    CLS_Image.ConvertImageToByteArray(Resources.File_Sharing, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_ERPpolizas AUXILIAR DE CUENTAS MENSUAL
                MenuBAL.CreateMenuOption("0502030043", BalanceAuxiliaresParent, "ERP Pólizas. Auxiliar mensual", "", "REPORTE", ReportBAL.GetId("InfoSAT_ERPpolizas_cxcAuxiliarDeCuentas"),
                    CLS_Image.ConvertImageToByteArray(Resources.Report_Search, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_ERPpolizas AUXILIAR DE CUENTAS ANUAL
                MenuBAL.CreateMenuOption("0502030044", BalanceAuxiliaresParent, "ERP Pólizas. Auxiliar anual", "", "REPORTE", ReportBAL.GetId("InfoSAT_ERPpolizas_cxcAuxiliarDeCuentasAnual"),
                    CLS_Image.ConvertImageToByteArray(Resources.Report_Search, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_XML BALANZA DE COMPROBACION
                MenuBAL.CreateMenuOption("0502030045", BalanceAuxiliaresParent, "Pólizas XML. Balanza de comprobación", "", "REPORTE", ReportBAL.GetId("InfoSAT_XML_cxcBalanzaDeComprobacion"),
                    CLS_Image.ConvertImageToByteArray(Resources.File_Sharing, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_XML AUXILIAR DE CUENTAS MENSUAL
                MenuBAL.CreateMenuOption("0502030046", BalanceAuxiliaresParent, "Pólizas XML. Auxiliar mensual", "", "REPORTE", ReportBAL.GetId("InfoSAT_XML_cxcAuxiliarDeCuentas"),
                    CLS_Image.ConvertImageToByteArray(Resources.Report_Search, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_XML AUXILIAR DE CUENTAS ANUAL
                MenuBAL.CreateMenuOption("0502030047", BalanceAuxiliaresParent, "Pólizas XML. Auxiliar anual", "", "REPORTE", ReportBAL.GetId("InfoSAT_XML_cxcAuxiliarDeCuentasAnual"),
                   CLS_Image.ConvertImageToByteArray(Resources.Report_Search, ImageFormat.Png), "", m_AssemblyName);

                // Sub-branch of Reportes with full and summary pólizas-by-date reports for each of
                // the three account systems.
                int PolizasParent = MenuBAL.CreateMenuItem("0501030048", MonthlyReportsParent, "Pólizas", "", m_AssemblyName);

                //INFOSAT_ERP POLIZAPORFECHA (TODA LA INFORMACION)
                MenuBAL.CreateMenuOption("0502030049", PolizasParent, "ERP Balanza. Pólizas por fecha", "", "REPORTE", ReportBAL.GetId("InfoSAT_ERP_cxcPolizasxFecha"),
                    CLS_Image.ConvertImageToByteArray(Resources.Data_3_Table_2, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_ERP POLIZAPORFECHARESUMEN (NO MUESTRA MOVIMIENTOS, SOLO: FECHA,POLIZA,CONCEPTO)
                MenuBAL.CreateMenuOption("0502030050", PolizasParent, "ERP Balanza. Pólizas por fecha resumido", "", "REPORTE", ReportBAL.GetId("InfoSAT_ERP_cxcPolizasXFechaResumen"),
                    CLS_Image.ConvertImageToByteArray(Resources.Data_3_Table_2, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_ERPpolizas POLIZAPORFECHA (TODA LA INFORMACION)
                MenuBAL.CreateMenuOption("0502030051", PolizasParent, "ERP Pólizas. Pólizas por fecha", "", "REPORTE", ReportBAL.GetId("InfoSAT_ERPpolizas_cxcPolizasxFecha"),
                    CLS_Image.ConvertImageToByteArray(Resources.Data_3_Table_2, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_ERPpolizas POLIZAPORFECHARESUMEN (NO MUESTRA MOVIMIENTOS, SOLO: FECHA,POLIZA,CONCEPTO)
                MenuBAL.CreateMenuOption("0502030052", PolizasParent, "ERP Pólizas. Pólizas por fecha resumido", "", "REPORTE", ReportBAL.GetId("InfoSAT_ERPpolizas_cxcPolizasXFechaResumen"),
                    CLS_Image.ConvertImageToByteArray(Resources.Data_3_Table_2, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_XML POLIZAPORFECHA (TODA LA INFORMACION)
                MenuBAL.CreateMenuOption("0502030053", PolizasParent, "Pólizas XML. Pólizas por fecha", "", "REPORTE", ReportBAL.GetId("InfoSAT_XML_cxcPolizasxFecha"),
                    CLS_Image.ConvertImageToByteArray(Resources.Data_3_Table_2, ImageFormat.Png), "", m_AssemblyName);

                //INFOSAT_XML POLIZAPORFECHARESUMEN (NO MUESTRA MOVIMIENTOS, SOLO: FECHA,POLIZA,CONCEPTO)
                MenuBAL.CreateMenuOption("0502030054", PolizasParent, "Pólizas XML. Pólizas por fecha resumido", "", "REPORTE", ReportBAL.GetId("InfoSAT_XML_cxcPolizasXFechaResumen"),
                    CLS_Image.ConvertImageToByteArray(Resources.Data_3_Table_2, ImageFormat.Png), "", m_AssemblyName);

                // The "Procesos" branch holds one "EXE" option whose target is
                // m_DefaultContaNetExe.
                int ProcessParent = MenuBAL.CreateMenuItem("0501040055", LgParent, "Procesos", "", m_AssemblyName);
                // Table verification is launched as an executable, with its own parameter string.
                MenuBAL.CreateMenuOption("0502040056", ProcessParent, "Verificación de tablas.", "", "EXE", String.Format("{0}", m_DefaultContaNetExe), "&USR &PASS CN00",
                    CLS_Image.ConvertImageToByteArray(Resources.Database_32x32, ImageFormat.Png), "", m_AssemblyName);
			}
            catch (Exception Error)
            {
                // Rethrown with only the prefixed message; ExecuteAssemblyBookStructure catches it
                // and rolls back.
                String message = String.Format("CLS_CheckContaNET.VerifyContaNetMenu: {0}", Error.Message);
                Console.WriteLine(message);
                throw new Exception(message);
			}

		}

        /// <summary>
        /// Inserts default rows for four catalogs in order: SAT grouper, póliza types, currency,
        /// then payment method. The first failure stops the sequence and is rethrown with the
        /// method name; this method does not undo inserts that already ran.
        /// </summary>
        public void InsertaRegistrosDefault()
        {
           
			try
			{
				//Verificar Tabla de Agrupador SAT.
				CLS_CodAgrupadorCuentasSAT_BAL CodAgrupadorCuentasSATBAL = new CLS_CodAgrupadorCuentasSAT_BAL();
				// The grouper catalog is filled first.
				CodAgrupadorCuentasSATBAL.InsertaRegistrosDefault();
                
                // Crear Registros Default TipoPolizaSAT.
                CLS_TipoPolizaSAT_BAL TipoPolizaSATBAL = new CLS_TipoPolizaSAT_BAL();
                TipoPolizaSATBAL.InsertaRegistrosDefault();
		
                // Crear Registros Default Moneda.
                CLS_Moneda_BAL MonedaBAL = new CLS_Moneda_BAL();
                MonedaBAL.InsertarRegistrosDefault();
                              
                //Crear Registros Default MetodoPago
                CLS_MetodoPago_BAL MetodoPagoBAL = new CLS_MetodoPago_BAL();
                MetodoPagoBAL.InsertarRegistrosDefault();
            }
            catch (Exception Error)
            {
                String message = String.Format("CLS_CheckContaNET.InsertaRegistrosDefault: {0}", Error.Message);
                Console.WriteLine(message);
                throw new Exception(message);
            }
        }
        /// <summary>
        /// Instala la imagen de fondo para la aplicación.
        /// </summary>
        /// <returns></returns>
        private Boolean InstallBackgroundImage()
        {
            // Fixed file name used both for the file written to disk and for the ImageName stored
            // in the client configuration.
            const String imgName = "LORVAVEX_Background.png";
			
            // Resolved against the process working directory at call time, not against the
            // assembly location.
            String BackgroundPath = Path.Combine(Environment.CurrentDirectory, imgName);
            
            // The client configuration is read once, and the same object is saved again after each
            // change below.
            CLS_ClientConfiguration ClientConfig = new CLS_ClientConfiguration();
            // When EstuderData is null, neither the theme nor the image is touched and the method
            // returns true.
            CLS_EstuderConfigurationInfo EstuderData = ClientConfig.GetConfig();

            // A false value is the case that installs the embedded background. It stays true when
            // the configured name already equals imgName, or is a name that none of the listed
            // earlier file names contains.
            Boolean ChangeBackground = true;
            if (EstuderData != null)
            {
                //Verifica si quitar la imagen
				if (String.IsNullOrWhiteSpace(EstuderData.ImageName))
				{
					// An empty or whitespace image name leads to installing the embedded
					// background.
					ChangeBackground = false;
				}
				else
				{
					// A name equal to imgName skips the check below, so the current configuration
					// is kept.
					if (!EstuderData.ImageName.Equals(imgName))
                {
						//Si la imagen es un fondo anterior de ContaNET
						if ((new[] {"minetra.jpg", "FondoContanet1.png", "ContaNet-background.png"}).Any(x => x.Trim().ToUpper().Contains(EstuderData.ImageName.Trim().ToUpper()))) 
					{
						// The test asks whether a listed earlier name contains the configured
						// name, after trimming and upper-casing both. For example,
						// "fondocontanet1" matches "FondoContanet1.png" and triggers the install,
						// while "custom.png" matches none and is left alone.
						ChangeBackground = false;
					}
				}
			}
			
				//Si viene vacio el tema, asignar el predeterminado.
				if (String.IsNullOrWhiteSpace(EstuderData.Theme) || EstuderData.Theme.Equals("Basic"))
				{
					// The theme is reset and saved whatever the image outcome. A later image save
					// writes the configuration again, keeping this theme.
					EstuderData.Theme = "Office 2019 White";
					ClientConfig.Save(EstuderData);
				}
            }
            
            // The embedded image is installed only when the checks above set ChangeBackground to
            // false.
            if (!ChangeBackground)
            {
                //Verifica que la imagen exista
                if (!File.Exists(BackgroundPath))
                {
                    //Sino existe, la crea
                    Byte[] ImageFile = CLS_Image.ConvertImageToByteArray(Resources.LORVAVEX_Background, ImageFormat.Png);
                    // The file is written only if it is missing; an existing file at that path is
                    // kept as it is.
                    CLS_FileAccess.WriteFile(BackgroundPath, ImageFile);
                }
                //Si existe la asigna
                if (File.Exists(BackgroundPath))
                {
                    // The bytes stored in the configuration come from the embedded resource, not
                    // from the file on disk. They are saved only if the file exists after the
                    // write attempt.
                    EstuderData.Image = CLS_Image.ConvertImageToByteArray(Resources.LORVAVEX_Background, ImageFormat.Png);
                    EstuderData.ImageName = imgName;
                    ClientConfig.Save(EstuderData);
                }
            }

            // The result is always true; ExecuteAssemblyBookStructure calls this method without
            // reading it.
            return true;
        }

		   /// <summary>
		   /// Verifica la estructura de los elementos del Ribbon.
		   /// </summary>
        private void VerifyContaNETRibbon()
        {
			
            // Errors are rethrown with the bare message and no method prefix, unlike the other
            // methods in this class.
            try
            {
                // RibbonAddPage returns the page id that parents every group. Before any group is
                // added, the groups' program code is repaired and the obsolete "Operación" group
                // is cleaned. The groups are then added at positions 0, 1 and 2 as Importación,
                // Conciliación and Operación, and empty groups are removed last.
                CLS_RibbonConfiguration RibbonMenuBAL = new CLS_RibbonConfiguration();

                //Agregar o traer Ribbon Page.
                Int32 RibbonPageInfo = RibbonMenuBAL.RibbonAddPage(m_AssemblyName, m_AssemblyName);

                //Reparar Group.
                RibbonMenuBAL.RibbonFixGroupProgramCode(RibbonPageInfo, m_AssemblyName);

                //Borrar los que no existen.
						RibbonMenuBAL.RibbonCleanObsoleteGroup(RibbonPageInfo, "Operación", m_AssemblyName);

                //Agregar el Grupo.
                Int32 RibbonGroupInfo = RibbonMenuBAL.RibbonAddGroup(RibbonPageInfo, 0, "Importación", m_AssemblyName);

                //Agregar Items.
                List<String> Items = new List<String>();
						// These captions are identical to menu option captions created in
						// VerifyContaNetMenu, which runs before this method. The same list goes to
						// both RibbonAddItems and RibbonRemoveMissingItems.
						Items.Add("Importar Layouts XLS (CT y BL)");
						Items.Add("Importar Layouts XLS (PL)");

                // Crea nuevos Ittems que que agrega en el RibbonMenuBAL.
                RibbonMenuBAL.RibbonAddItems(RibbonGroupInfo, Items, m_AssemblyName);

                //Quitar Items que falten.
                RibbonMenuBAL.RibbonRemoveMissingItems(RibbonGroupInfo, Items);

                //Agregar grupo Conciliación.
				RibbonGroupInfo = RibbonMenuBAL.RibbonAddGroup(RibbonPageInfo, 1, "Conciliación", m_AssemblyName);

                // A new list for each group keeps captions from the previous group out of this
                // one.
                Items = new List<String>();
				Items.Add("Auditoria ContaNET vs AuditaNET");
                
                //Agregar Items.
                RibbonMenuBAL.RibbonAddItems(RibbonGroupInfo, Items, m_AssemblyName);

                //Quitar Items que falten.
                RibbonMenuBAL.RibbonRemoveMissingItems(RibbonGroupInfo, Items);

                //Agregar grupo Operación.
				RibbonGroupInfo = RibbonMenuBAL.RibbonAddGroup(RibbonPageInfo, 2, "Operación", m_AssemblyName);

                // All four captions match menu options: two under Configuración Básica and
                // Reportes, the validator under Mensual. After this group the page's empty groups
                // are removed.
                Items = new List<String>();
				Items.Add("Catálogo de Cuentas");
				Items.Add("Balanza de Comprobación");
				Items.Add("Libro de Pólizas");
				Items.Add("Válidador Pólizas vs Balanza");

                //Agregar Items.
                RibbonMenuBAL.RibbonAddItems(RibbonGroupInfo, Items, m_AssemblyName);

                //Quitar Items que falten.
                RibbonMenuBAL.RibbonRemoveMissingItems(RibbonGroupInfo, Items);

				//Remover los grupos vacíos.
                RibbonMenuBAL.RibbonRemoveEmptyGroups(RibbonPageInfo);
				
            }
            catch (Exception Error)
            {
                // Only the message text reaches the caller, which rolls back the whole
                // verification.
                throw new Exception(Error.Message);
			}
        }

        /// <summary>
        /// Creates the certificate book if it does not exist, or checks its fields if it does.
        /// Exactly one of the two runs.
        /// </summary>
        private void VerifyCertificateTable()
        {
            CLS_CertificadoBAL CertificadoBAL = new CLS_CertificadoBAL();
            Boolean bookCreated = CertificadoBAL.CheckIfBookExists();

            // CheckIfBookExists decides between creating the book and checking its fields.
            if (!bookCreated)
            {
                CertificadoBAL.CreateBook();
            }
            else
            {
                CertificadoBAL.CheckFields();
            }
        }

        /// <summary>
        /// Returns only the INVERT default books missing from BookStructList, without changing that
        /// list. For example, if the list holds "ContaNET_CatalogoSAT" and INVERT returns
        /// "contanet_catalogosat" and "Facturas", only "Facturas" is returned.
        /// </summary>
        private List<CLS_BookStructure> GetInvertXmlBookStructure(List<CLS_BookStructure> BookStructList)
        {
            CLS_CHK_InfoSAT_BAL infoSAT_BAL = new CLS_CHK_InfoSAT_BAL();
            List<CLS_BookStructure> defaultBooks = infoSAT_BAL.GetDefaultBookStruct();

            List<CLS_BookStructure> lstToAdd = new List<CLS_BookStructure>();
            // The INVERT entries are checked one at a time against the given list only, not
            // against each other.
            foreach (CLS_BookStructure ibook in defaultBooks)
            {
                // A null list counts as empty, so every INVERT book is added. Names are compared
                // case-insensitively. Each existing entry needs a non-null Book and Book.Name, or
                // Equals throws.
                if (BookStructList == null || (!BookStructList.Exists(x => x.Book.Name.Equals(ibook.Book.Name, StringComparison.OrdinalIgnoreCase))))
	            {
                    lstToAdd.Add(ibook);
                }
            }

            // GetDefaultBookStruct appends this result with AddRange.
            return lstToAdd;
        }

        /// <summary>
        /// Actualiza el mensaje de estado de la actualizacón.
        /// </summary>
        /// <param name="message"></param>
        public void SetStatusMessage(String message)
        {
            // Every exception is swallowed, including one thrown by an event handler, so a status
            // update never interrupts the verification chain.
            try
            {
                // Writes to the Message column of the first row of ProgressTable. If the row or
                // column is missing, the exception is swallowed and the event is not raised.
                // Handlers receive null event data and must read the text from that row.
                ProgressTable.Rows[0]["Message"] = message;

                //Notificar el cambio
                if (OnStatusMessageChange != null)
                    OnStatusMessageChange(this, null);
            }
            catch { }
        }
		#endregion
		#endregion

	}
}

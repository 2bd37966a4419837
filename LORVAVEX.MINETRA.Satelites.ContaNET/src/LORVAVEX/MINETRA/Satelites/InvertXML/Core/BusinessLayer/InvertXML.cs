// The classes of the InvertXML satellite that CLS_ContaNET (016) calls; that satellite is not in the
// repository. Plainest working form, after SinfCore's CLS_SistemaContableBAL: each InfoSAT account system S
// has its own books (S = accounts, S_eDepartamentoContable, S_eSaldo, S_ePoliza), an accounting-system record
// and the reports the ContaNET menu opens by name (S_cxc…).
using System;
using System.Collections.Generic;
using System.Linq;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks;

namespace LORVAVEX.MINETRA.Satelites.InvertXML.Core.BusinessLayer
{
    public class CLS_CHK_InfoSAT_BAL
    {
        /// <summary>
        /// The three account systems. Every per-system book name is one of these plus a fixed
        /// suffix; for example, Poliza("InfoSAT_XML") gives "InfoSAT_XML_ePoliza".
        /// </summary>
        internal static readonly string[] Systems = { "InfoSAT_ERP", "InfoSAT_XML", "InfoSAT_ERPpolizas" };
        internal static string Depto(string s) => s + "_eDepartamentoContable";
        internal static string Saldo(string s) => s + "_eSaldo";
        internal static string Poliza(string s) => s + "_ePoliza";

        /// <summary>
        /// Returns 12 structures, four per system in the order accounts, department, balance,
        /// entries, all under the assembly name InfoSAT.
        /// </summary>
        public List<CLS_BookStructure> GetDefaultBookStruct()
        {
            var books = new List<CLS_BookStructure>();
            foreach (var s in Systems)
            {
                books.Add(new CLS_CuentaContableBAL(s).GetBookStructure("InfoSAT"));
                books.Add(new CLS_DepartamentoBAL(Depto(s)).GetBookStructure("InfoSAT"));
                // The balance BAL takes its book name through a property set after construction,
                // unlike the other three.
                books.Add(new CLS_SaldoBAL { BookName = Saldo(s) }.GetBookStructure("InfoSAT"));
                books.Add(new CLS_PolizaBAL(Poliza(s)).GetBookStructure("InfoSAT"));
            }
            return books;
        }

        /// <summary>Default rows shared by the InfoSAT systems: the SAT catalogues (grouping code, entry types, currencies, payment methods).</summary>
        public void InsertaRegistrosDefault() => new ContaNET.Core.BusinessLayer.CLS_ContaNET().InsertaRegistrosDefault();

        /// <summary>
        /// Only the accounts and department books of s receive default rows here; the balance and
        /// entries books get none.
        /// </summary>
        public void AccountSystemRegistrosDefault(string s)
        {
            new CLS_CuentaContableBAL(s).InsertaRegistrosDefault();
            new CLS_DepartamentoBAL(Depto(s)).InsertaRegistrosDefault();
        }

        /// <summary>The accounting-system record of s (made when missing; its trial balance report refreshed).</summary>
        public int CreateAccountSystem(string s, string nombre, string descripcion)
        {
            var book = new CLS_Book();
            var bal = new CLS_AccountingSystemBAL();
            // An existing record for s is taken and overwritten field by field; a new one is
            // started only when none is found.
            var info = bal.GetEntityObjects(s) ?? new CLS_AccountingSystemInfo();
            var cta = new CLS_CuentaContableBAL(s);
            var pol = new CLS_PolizaBAL(Poliza(s));
            info.Clave = s; info.Nombre = nombre; info.Descripcion = descripcion;
            // Each report is named s plus a fixed ending; for example, s = "InfoSAT_ERP" gives
            // "InfoSAT_ERP_cxcBalanzaDeComprobacion". Only the report's Id is kept in the record.
            info.IdBalanzaComprobacion = new CLS_SaldoBAL().GetOrCreateBalanzaComprobacionReport(s + "_cxcBalanzaDeComprobacion", s, Depto(s), Saldo(s), Poliza(s)).Id;
            info.IdAuxMensual = cta.GetOrCreateAuxiliarMensualReport(s + "_cxcAuxiliarDeCuentas", s, Depto(s), Saldo(s), Poliza(s)).Id;
            info.IdAuxAnual = cta.GetOrCreateAuxiliarAnualReport(s + "_cxcAuxiliarDeCuentasAnual", s, Depto(s), Saldo(s), Poliza(s)).Id;
            info.IdPolizasPorFecha = pol.GetOrCreatePolizasPorFechaReport(s + "_cxcPolizasxFecha", Poliza(s), s, Depto(s), Poliza(s), "eClaveBusqueda").Id;
            // Uses the Id set on the line above, so the by-date report must be resolved before the
            // summary report.
            info.IdPolizasXFechaResumen = pol.GetOrCreatePolizasPorFechaResumidoReport(s + "_cxcPolizasXFechaResumen", info.IdPolizasPorFecha).Id;
            // Book ids are looked up by the same names that GetDefaultBookStruct gives the entries
            // and balance books.
            info.IdBookPolizas = book.GetId(Poliza(s));
            info.IdBookSaldos = book.GetId(Saldo(s));
            info.IdCapturaContable = pol.GetOrCreateCapturaPoliza(s).Id;
            info.Id = bal.Save(info);
            return info.Id;
        }

        /// <summary>Stores the statement that totals the movements of the three systems by flow account.</summary>
        public void CreateCuentaFlujoProcedure()
        {
            var maestra = new CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA();
            // Builds one SELECT per system, tagged with its name as Sistema, over the header table
            // of its entries book. UNION ALL joins the three and keeps duplicate rows, so
            // identical movements in different systems are all summed.
            string union = string.Join(" UNION ALL ", Systems.Select(s => string.Format(
                "SELECT '{0}' AS Sistema, AnioProceso, MesProceso, CveCtaFlujo, Cargo, Credito FROM [{1}] WHERE NUM_DOC > 0", s, maestra.GetHeaderTableName(Poliza(s)))));
            // Table names are resolved now and written into the stored text. The outer query
            // totals Cargo as Cargos and Credito as Abonos per system, year, month and flow
            // account.
            new CLS_ProceduresDbBAL().Save(new CLS_ProceduresDbInfo { Code = "InfoSAT_CuentaFlujo", Name = "eCuentaFlujo",
                StoredProcedure = "SELECT Sistema, AnioProceso, MesProceso, CveCtaFlujo, SUM(Cargo) AS Cargos, SUM(Credito) AS Abonos FROM (" + union +
                    ") M GROUP BY Sistema, AnioProceso, MesProceso, CveCtaFlujo" });
        }
    }

    public static class CLS_BasicReports_BAL
    {
        public static void CreateAccountSystemBasicReports(string s)
        {
            // Asks for two reports of s, each named s plus a fixed ending and given the four book
            // names. The returned reports are not used.
            var saldo = new CLS_SaldoBAL();
            string d = CLS_CHK_InfoSAT_BAL.Depto(s), sa = CLS_CHK_InfoSAT_BAL.Saldo(s), p = CLS_CHK_InfoSAT_BAL.Poliza(s);
            saldo.GetOrCreateBalanceGeneralReport(s + "_cxcBalanceGeneral", s, d, sa, p);
            saldo.GetOrCreateEstadoResultadosReport(s + "_cxcEstadoDeResultados", s, d, sa, p);
        }
    }

    public static class CLS_SistemaContable_BAL
    {
        /// <summary>Report InfoSAT_COMPARADOR_XML_ERPPOLIZAS: the UUIDs of a month in the XML entries, the ERP entries or both.</summary>
        public static int Comparador_XML_ERPPolizas_report()
        {
            const string name = "InfoSAT_COMPARADOR_XML_ERPPOLIZAS";
            var bal = new CLS_ReportBAL();
            // An existing report with this name is returned as it is, so its SQL is never rebuilt.
            // A new report is saved only when GetId gives 0 or less.
            int id = bal.GetId(name);
            if (id > 0) return id;
            var maestra = new CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA();
            string xmlTable = maestra.GetHeaderTableName(CLS_CHK_InfoSAT_BAL.Poliza("InfoSAT_XML")), erpTable = maestra.GetHeaderTableName(CLS_CHK_InfoSAT_BAL.Poliza("InfoSAT_ERPpolizas"));
            // U holds the distinct non-empty UUIDs of the month from both entries tables, since
            // UNION drops duplicates. For each UUID, EnXML and EnERP count its rows in each table;
            // a UUID on two XML rows and no ERP row gives EnXML 2, EnERP 0.
            string sql = string.Format("SELECT U.UUIDxml, (SELECT COUNT(*) FROM [{0}] A WHERE A.UUIDxml = U.UUIDxml AND A.AnioProceso = @ANIO AND A.MesProceso = @MES) AS EnXML, " +
                "(SELECT COUNT(*) FROM [{1}] B WHERE B.UUIDxml = U.UUIDxml AND B.AnioProceso = @ANIO AND B.MesProceso = @MES) AS EnERP FROM " +
                "(SELECT UUIDxml FROM [{0}] WHERE AnioProceso = @ANIO AND MesProceso = @MES AND UUIDxml <> '' UNION SELECT UUIDxml FROM [{1}] WHERE AnioProceso = @ANIO AND MesProceso = @MES AND UUIDxml <> '') U ORDER BY U.UUIDxml", xmlTable, erpTable);
            // @ANIO and @MES are both required numeric questions, named like the parameters the
            // statement uses.
            return bal.Save(new CLS_ReportInfo { Name = name, Description = "Comparador de UUIDs: Pólizas XML vs ERP pólizas", ReportType = CLS_ReportInfo.eReportType.SQL, SQLStatement = sql },
                new List<CLS_ReportQuestionInfo> {
                    new CLS_ReportQuestionInfo { FilterName = "@ANIO", FilterPrompt = "Año", FieldType = "NUMERO", CompareOperator = "=", Obligatorio = true },
                    new CLS_ReportQuestionInfo { FilterName = "@MES", FilterPrompt = "Mes", FieldType = "NUMERO", CompareOperator = "=", Obligatorio = true } });
        }
    }
}

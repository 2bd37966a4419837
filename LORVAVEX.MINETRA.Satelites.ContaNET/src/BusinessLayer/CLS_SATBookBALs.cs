// Book definitions (and the few operations callers use) of ContaNET's SAT books: chart of
// accounts, trial balance, journal entries, entry types, account auxiliary, income accounts, and
// the PELRETIA chart of accounts. Used by CLS_ContaNET (CHK_CONTANET) and SinfCore's CLS_ChkSINFbal.
using System;
using System.Collections.Generic;
using System.Data;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties;
using LORVAVEX.PROCNASA.DataAccess;
using static LORVAVEX.PROCNASA.GLOBAL;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer
{
    /// <summary>
    /// Holds the month and year period fields that four of the books here (SAT chart, trial
    /// balance, journal entries and account auxiliary) append to their own field lists, so the
    /// period columns are declared the same way in each.
    /// </summary>
    static class SatFields
    {
        /// <summary>
        /// Each tuple is name, type, length and description, the same shape the Build calls take;
        /// Mes is a NUMERO of length 2 and Anio one of length 4.
        /// </summary>
        public static readonly (string, string, int, string) Mes = ("MesPeriodo", "NUMERO", 2, "Mes"), Anio = ("AnioPeriodo", "NUMERO", 4, "Año");
    }

    /// <summary>
    /// Declares the SAT chart-of-accounts book; its name comes from the DAL class, so the structure
    /// and data access refer to the same book.
    /// </summary>
    public class CLS_CatalogoSAT_BAL
    {
        /// <summary>
        /// Each account row carries its parent account in SubCtaDe, its depth in Nivel and its
        /// nature in a one-character field, plus the shared month and year fields.
        /// </summary>
        public CLS_BookStructure GetBookStructure(string AssemblyName) =>
            BookTemplate.Build(AssemblyName, CLS_CatalogoSAT_DAL.BookName, "Catálogo de cuentas SAT", "1.0.0.0",
                ("NumCuenta", "TEXTO", 100, "Número de cuenta"), ("DescripcionCuenta", "TEXTO", 400, "Descripción"),
                ("CodigoAgrupSAT", "TEXTO", 20, "Código agrupador SAT"), ("SubCtaDe", "TEXTO", 100, "Subcuenta de"),
                ("Nivel", "NUMERO", 3, "Nivel"), ("Naturaleza", "TEXTO", 1, "Naturaleza"), SatFields.Mes, SatFields.Anio);
    }

    /// <summary>
    /// Declares the SAT trial balance book, which keeps its name in its own constant rather than in
    /// a DAL class.
    /// </summary>
    public class CLS_BalanzaSAT_BAL
    {
        public const string BookName = "ContaNET_BalanzaSAT";
        /// <summary>
        /// Rows carry an account number with opening balance, debits, credits and closing balance,
        /// each a NUMERO of length 18, plus month and year.
        /// </summary>
        public CLS_BookStructure GetBookStructure(string AssemblyName) =>
            BookTemplate.Build(AssemblyName, BookName, "Balanza de comprobación SAT", "1.0.0.0",
                ("NumCuenta", "TEXTO", 100, "Número de cuenta"), ("SaldoInicial", "NUMERO", 18, "Saldo inicial"),
                ("Debe", "NUMERO", 18, "Debe"), ("Haber", "NUMERO", 18, "Haber"), ("SaldoFinal", "NUMERO", 18, "Saldo final"),
                SatFields.Mes, SatFields.Anio);
    }

    /// <summary>
    /// Fields feeds both GetBookStructure and AlterPolizas, so adding an entry to that array both
    /// defines the field in the book and makes AlterPolizas add the matching column to an existing
    /// table.
    /// </summary>
    public class CLS_PolizasSAT_BAL
    {
        // The names the imports (015 CLS_ConvexBAL/CLS_DorlaTixBAL, 013 CLS_ContabilidadPolizasSATDAL.ImportBulkERP) write
        // and the CLS_PLZ_* entities' DataBaseFieldName constants name.
        static readonly (string Name, string Type, int Length, string Description)[] Fields =
        {
            ("NumUnIdenPol", "TEXTO", 50, "Número de póliza"), ("Fecha", "FECHA", 0, "Fecha"), ("Concepto", "TEXTO", 300, "Concepto"),
            ("NumUnIdenParti", "TEXTO", 50, "Partida"), ("VersionDocumentoSAT", "TEXTO", 10, "Versión"), ("RFCcontribuyente", "TEXTO", 13, "RFC del contribuyente"),
            SatFields.Mes, SatFields.Anio, ("TipoSolicitud", "TEXTO", 2, "Tipo de solicitud"), ("NumOrden", "TEXTO", 13, "Número de orden"),
            ("NumTramite", "TEXTO", 14, "Número de trámite"), ("Sello", "TEXTO", 4000, "Sello"), ("noCertificado", "TEXTO", 20, "Número de certificado"),
            ("Certificado", "TEXTO", 4000, "Certificado"),
            ("NumCuenta", "TEXTO", 100, "Cuenta"), ("DescCta", "TEXTO", 400, "Descripción de la cuenta"), ("ConceptoPartida", "TEXTO", 300, "Concepto de la partida"),
            ("Cargos", "NUMERO", 18, "Cargos"), ("Creditos", "NUMERO", 18, "Créditos"),
            ("UUID_CFDI", "TEXTO", 36, "UUID"), ("CompNalRFC", "TEXTO", 13, "RFC del CFDI"), ("CompNalMontoTotal", "NUMERO", 18, "Monto del CFDI"),
            ("CompNalMoneda", "TEXTO", 3, "Moneda del CFDI"), ("CompNalTipCambio", "NUMERO", 18, "Tipo de cambio del CFDI"),
            ("Serie_CFDI", "TEXTO", 25, "Serie del CFDI"), ("Folio_CFDI", "TEXTO", 40, "Folio del CFDI"),
            ("CFD_CBB_Serie", "TEXTO", 10, "Serie CFD/CBB"), ("CFD_CBB_NumFol", "NUMERO", 18, "Folio CFD/CBB"), ("CompNalOtrRFC", "TEXTO", 13, "RFC CFD/CBB"),
            ("CompNalOtrMontoTotal", "NUMERO", 18, "Monto CFD/CBB"), ("CompNalOtrMoneda", "TEXTO", 3, "Moneda CFD/CBB"), ("CompNalOtrTipCamb", "NUMERO", 18, "Tipo de cambio CFD/CBB"),
            ("CompExtMontoTotal", "NUMERO", 18, "Monto del comprobante extranjero"),
            ("ChequeFecha", "FECHA", 0, "Fecha del cheque"), ("ChequeMonto", "NUMERO", 18, "Monto del cheque"),
            ("TransfFecha", "FECHA", 0, "Fecha de la transferencia"), ("TransfMonto", "NUMERO", 18, "Monto de la transferencia"),
            ("MetFecha", "FECHA", 0, "Fecha del otro método de pago"), ("MetMonto", "NUMERO", 18, "Monto del otro método de pago"),
            ("Moneda", "TEXTO", 3, "Moneda"), ("TipCamb", "NUMERO", 18, "Tipo de cambio"),
            ("ReferenciaERP", "TEXTO", 100, "Referencia ERP"), ("OrigenDocERP", "TEXTO", 50, "Origen"), ("TipoDocERP", "TEXTO", 50, "Tipo de documento"),
            ("KeyOriginalERP", "TEXTO", 100, "Clave original ERP"), ("ResultadoERP", "TEXTO", 300, "Resultado ERP"), ("FiltroBusqERP", "TEXTO", 300, "Filtro de búsqueda ERP")
        };

        public CLS_BookStructure GetBookStructure(string AssemblyName) =>
            BookTemplate.Build(AssemblyName, CLS_ContabilidadPolizasSATDAL.BookName, "Pólizas SAT", "1.0.0.0", Fields);

        /// <summary>Adds to the journal-entry table the columns that older installations lack.</summary>
        public void AlterPolizas()
        {
            // The physical header table is looked up by book name; when that lookup gives null or
            // an empty name, nothing is altered.
            string table = Functions.GetHeaderTableName(CLS_ContabilidadPolizasSATDAL.BookName);
            if (string.IsNullOrEmpty(table)) return;
            // A column is added only when INFORMATION_SCHEMA does not already list it, so repeated
            // calls add nothing new and existing columns keep their type. NUMERO maps to
            // DECIMAL(18,4) whatever its length, FECHA to DATETIME and anything else to VARCHAR of
            // the field length, e.g. Sello becomes VARCHAR(4000) and Mes DECIMAL(18,4). Every
            // added column allows NULL, so rows already in the table need no value.
            foreach (var f in Fields)
                SqlHelper.ExecuteNonQuery(string.Format("IF NOT EXISTS (SELECT 1 FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '{0}' AND COLUMN_NAME = '{1}') ALTER TABLE {0} ADD {1} {2} NULL", table, f.Name,
                    f.Type == "NUMERO" ? "DECIMAL(18,4)" : f.Type == "FECHA" ? "DATETIME" : "VARCHAR(" + f.Length + ")"), CONFIG.SystemConnectionString);
        }

        /// <summary>The report of journal entries against the SAT's CFDIs (script scr_ConciliacionContabilidadvsSAT).</summary>
        public int GetOrCreateReportPolizasvsSAT()
        {
            const string name = "Reporte_PolizasVsSAT";
            var report = new CLS_ReportBAL();
            CLS_ReportInfo info = report.GetReport(name);
            // When no report with this name is stored, a new info is started with ActualizarPorChk
            // set, so the lines below fill it in and Save creates it.
            if (info == null || info.Id <= 0) info = new CLS_ReportInfo { ActualizarPorChk = true };
            // A stored report whose ActualizarPorChk is false is returned by Id without being
            // rewritten, so its SQL and questions stay as they are.
            if (!info.ActualizarPorChk) return info.Id;
            info.Name = name;
            info.Description = "Pólizas contra CFDI del SAT";
            info.ReportType = CLS_ReportInfo.eReportType.Existente;
            // The resource script receives the journal-entry header table name as its {0}
            // argument, so the report reads whatever table that book currently uses.
            info.SQLStatement = string.Format(Resources.scr_ConciliacionContabilidadvsSAT, Functions.GetHeaderTableName(CLS_ContabilidadPolizasSATDAL.BookName));
            // Year and month are both numeric filters compared with equality and both are marked
            // as required.
            var questions = new List<CLS_ReportQuestionInfo>
            {
                new CLS_ReportQuestionInfo { FilterName = "@ANIO", FilterPrompt = "Año", FieldType = "NUMERO", CompareOperator = "=", Obligatorio = true },
                new CLS_ReportQuestionInfo { FilterName = "@MES", FilterPrompt = "Mes", FieldType = "NUMERO", CompareOperator = "=", Obligatorio = true }
            };
            // The report and its questions are saved together, and the value Save gives back is
            // returned in place of the Id returned above for an unchanged report.
            return report.Save(info, questions);
        }
    }

    /// <summary>
    /// Declares the journal entry types book and seeds it with three default types.
    /// </summary>
    public class CLS_TipoPolizaSAT_BAL
    {
        public const string BookName = "ContaNET_TipoPolizaSAT";
        /// <summary>
        /// Clave has type CLAVE and length 2, enough for the one-digit codes seeded below.
        /// </summary>
        public CLS_BookStructure GetBookStructure(string AssemblyName) =>
            BookTemplate.Build(AssemblyName, BookName, "Tipos de póliza SAT", "1.0.0.0",
                ("Clave", "CLAVE", 2, "Clave"), ("Descripcion", "TEXTO", 50, "Descripción"));

        /// <summary>The SAT's journal entry types (Anexo 24: 1 Ingreso, 2 Egreso, 3 Diario) when the book is empty.</summary>
        public void InsertaRegistrosDefault()
        {
            // Loads the book's rows with num_doc above zero; if any exist, the book counts as
            // already seeded and is left alone, so calling this again adds no duplicates.
            var book = new CLS_BookDataset(BookName, "num_doc > 0");
            if (book.HeaderTable.Rows.Count > 0) return;
            // Each pair becomes one header row, its first item going to Clave and its second to
            // Descripcion.
            foreach (var t in new[] { ("1", "Ingresos"), ("2", "Egresos"), ("3", "Diario") })
            {
                DataRow r = book.HeaderTable.NewRow();
                r["Clave"] = t.Item1; r["Descripcion"] = t.Item2;
                book.HeaderTable.Rows.Add(r);
            }
            // All three new rows are written in a single Update; none reaches the book before this
            // call.
            book.Update();
        }
    }

    /// <summary>
    /// Declares the account auxiliary book, whose rows pair an account with its opening and closing
    /// balance and a journal entry's date, number, concept, debit and credit, plus month and year.
    /// </summary>
    public class CLS_AuxiliarDeCuentasBAL
    {
        public CLS_BookStructure GetBookStructure(string AssemblyName) =>
            BookTemplate.Build(AssemblyName, CLS_AuxiliarDeCuentasDAL.BookName, "Auxiliar de cuentas", "1.0.0.0",
                ("NumCta", "TEXTO", 100, "Cuenta"), ("DesCta", "TEXTO", 400, "Descripción"), ("SaldoIni", "NUMERO", 18, "Saldo inicial"),
                ("SaldoFin", "NUMERO", 18, "Saldo final"), ("Fecha", "FECHA", 0, "Fecha"), ("NumUnIdenPol", "TEXTO", 50, "Póliza"),
                ("Concepto", "TEXTO", 300, "Concepto"), ("Debe", "NUMERO", 18, "Debe"), ("Haber", "NUMERO", 18, "Haber"), SatFields.Mes, SatFields.Anio);
    }

    /// <summary>
    /// Declares the income accounts book and the subset through which it is listed and edited.
    /// </summary>
    public class CLS_CuentasIngreso_BAL
    {
        /// <summary>
        /// Used both to look the subset up and as the Code of a new one, so after the first
        /// creation later calls find it and return its Id.
        /// </summary>
        const string SubsetName = "ContaNET_CuentasIngreso";

        /// <summary>
        /// Field names come from the info class's FieldNames constants, so code that reads the book
        /// through that class uses the same names.
        /// </summary>
        public CLS_BookStructure GetBookStructure(string AssemblyName) =>
            BookTemplate.Build(AssemblyName, CLS_CuentasIngreso_DAL.BookName, "Cuentas de ingreso", "1.0.0.0",
                (CLS_CuentasIngreso_Info.FieldNames.NumeroCuenta, "TEXTO", 100, "Cuenta"), (CLS_CuentasIngreso_Info.FieldNames.Descripcion, "TEXTO", 400, "Descripción"));

        /// <summary>The subset that lists the income-accounts book (created when missing).</summary>
        public int GetOrCreateSubsetCuentasIngreso()
        {
            var subset = new CLS_SubSet();
            CLS_SubsetInfo info = subset.GetSubSetConfiguration(SubsetName);
            // An existing subset is returned as it is; its title and permissions are not updated.
            if (info != null && info.Id > 0) return info.Id;
            // The subset is tied to the book by the Id looked up from the book name at the moment
            // of creation, so the book should be registered before the first call; the subset
            // allows adding, editing and deleting rows.
            return subset.Save(new CLS_SubsetInfo { Code = SubsetName, Title = "Cuentas de ingreso", SourceType = (int)CLS_SubsetInfo.eSubSetSourceType.Book,
                SourceId = new CLS_Book().GetId(CLS_CuentasIngreso_DAL.BookName), AllowNew = true, AllowEdit = true, AllowDelete = true });
        }
    }
}

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.Interfaces.LORVAVEX_PELRETIA
{
    /// <summary>
    /// Declares the PELRETIA chart of accounts book; it sits in another namespace, so it reaches
    /// the shared template through a qualified name.
    /// </summary>
    public class CLS_ContanetGARMETRA_Catalago_BAL
    {
        public const string BookName = "ContaNET_CatalogoGARMETRA";
        /// <summary>
        /// Unlike the SAT chart it has no parent-account field and no month or year fields, so its
        /// rows carry no period.
        /// </summary>
        public CLS_BookStructure GetBookStructure(string AssemblyName) =>
            ConteNET.ContaNetCore.BusinessLayer.BookTemplate.Build(AssemblyName, BookName, "Catálogo de cuentas GARMETRA (PELRETIA)", "1.0.0.0",
                ("NumCuenta", "TEXTO", 100, "Cuenta"), ("Descripcion", "TEXTO", 400, "Descripción"), ("CodigoAgrupSAT", "TEXTO", 20, "Código agrupador SAT"),
                ("Nivel", "NUMERO", 3, "Nivel"), ("Naturaleza", "TEXTO", 1, "Naturaleza"));
    }
}

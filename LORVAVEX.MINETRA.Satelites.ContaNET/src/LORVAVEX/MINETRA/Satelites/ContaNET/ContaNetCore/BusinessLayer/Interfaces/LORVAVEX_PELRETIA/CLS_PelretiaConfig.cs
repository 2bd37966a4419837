// ContaNET's PELRETIA interface settings (server, database and company of the ERP and of
// its payroll), read from the ContaNET_ConfigGralPELRETIA book; and the BALs of 016's DALs.
using System;
using System.Data;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer.Interfaces.LORVAVEX_PELRETIA;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer.Interfaces.LORVAVEX_PELRETIA
{
    /// <summary>
    /// Settings of one book record. Every string starts as "", so a missing record or column leaves
    /// empty text rather than null, and Id and Nomina stay 0.
    /// </summary>
    public class CLS_GeneralConfigLORVAVEX_PELRETIA_Info
    {
        public int Id { get; set; }
        public string CompanyKey { get; set; } = "";
        public string CompanyRFC { get; set; } = "";
        public string PelretiaServer { get; set; } = "";
        public string PelretiaDataBase { get; set; } = "";
        public int Nomina { get; set; }
        public string NominaPelretiaServer { get; set; } = "";
        public string NominaPelretiaDataBase { get; set; } = "";
        public string NominaPelretiaCompanyKey { get; set; } = "";
    }
}

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.Interfaces.LORVAVEX_PELRETIA
{
    public class CLS_GeneralConfigLORVAVEX_PELRETIA_BAL
    {
        /// <summary>
        /// The same name both builds the book's structure and selects its rows in GetEntityObject,
        /// so the two always refer to one book.
        /// </summary>
        public const string BookName = "ContaNET_ConfigGralPELRETIA";
        public const string TemplateVersion = "1.0.0.0";

        /// <summary>
        /// Each tuple is field name, type, length and caption. The eight names must match the
        /// columns GetEntityObject reads, since a renamed field is read as "" without any error.
        /// </summary>
        public CLS_BookStructure GetBookStructure(string AssemblyName) =>
            BookTemplate.Build(AssemblyName, BookName, "Configuración General de ContaNET (PELRETIA)", TemplateVersion,
                ("CompanyKey", "TEXTO", 20, "Clave de la compañía"), ("CompanyRFC", "TEXTO", 13, "RFC de la compañía"),
                ("PelretiaServer", "TEXTO", 100, "Servidor"), ("PelretiaDataBase", "TEXTO", 100, "Base de datos"),
                ("Nomina", "NUMERO", 1, "Incluye nómina"), ("NominaPelretiaServer", "TEXTO", 100, "Servidor de nómina"),
                ("NominaPelretiaDataBase", "TEXTO", 100, "Base de datos de nómina"), ("NominaPelretiaCompanyKey", "TEXTO", 20, "Compañía de nómina"));

        /// <summary>The first record of the book (empty settings when there is none).</summary>
        public CLS_GeneralConfigLORVAVEX_PELRETIA_Info GetEntityObject()
        {
            var info = new CLS_GeneralConfigLORVAVEX_PELRETIA_Info();
            // Only records with num_doc above 0 are read. Only the first of them is used, and any
            // further records are ignored.
            DataTable dt = new CLS_BookDataset(BookName, "num_doc > 0").HeaderTable;
            if (dt.Rows.Count == 0) return info;
            DataRow r = dt.Rows[0];
            // A missing column gives "", and a DBNull value also becomes "" through
            // Convert.ToString.
            string S(string c) => dt.Columns.Contains(c) ? Convert.ToString(r[c]) : "";
            // NUM_DOC is read without the column check that the other fields get.
            info.Id = Convert.ToInt32(r["NUM_DOC"]);
            info.CompanyKey = S("CompanyKey"); info.CompanyRFC = S("CompanyRFC");
            info.PelretiaServer = S("PelretiaServer"); info.PelretiaDataBase = S("PelretiaDataBase");
            // The text "1" gives 1. Empty or non-numeric text such as "sí" gives 0 instead of
            // throwing.
            info.Nomina = int.TryParse(S("Nomina"), out int n) ? n : 0;
            info.NominaPelretiaServer = S("NominaPelretiaServer"); info.NominaPelretiaDataBase = S("NominaPelretiaDataBase");
            info.NominaPelretiaCompanyKey = S("NominaPelretiaCompanyKey");
            return info;
        }
    }
}

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer
{
    public class CLS_AccesoPolizasFacturas_BAL
    {
        /// <summary>
        /// Both methods forward to the single DAL instance that each BAL creates along with itself.
        /// </summary>
        readonly CLS_AccesoPolizasFacturas_DAL dal = new CLS_AccesoPolizasFacturas_DAL();
        public void CreateSP_ContaNet_GetPolizas() => dal.CreateSP_ContaNet_GetPolizas();
        public void CreateSP_ContaNET_Get_Polizas_Facturas() => dal.CreateSP_ContaNET_Get_Polizas_Facturas();
    }
}

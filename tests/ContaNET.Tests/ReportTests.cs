/*
 * Checks the journal-entry report registration and the folio report builder. The first test stores
 * a balanced July entry, registers the report twice, and runs the report's SQL with @ANIO and @MES
 * over the system connection. The second test fills a table shaped by the folio template and
 * converts it to the report entity.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.Interfaces;
using Xunit;

namespace ContaNET.Tests
{
    public class ReportTests
    {
        // The journal-entry report is registered once, with its month and year questions, and its procedure lists the period's entries.
        [Fact]
        public void PolizasReportIsRegisteredOnceAndListsThePeriod()
        {
            Database.Install();
            Database.Books();
            // Imports a balanced 300/300 pair for July 2024, which the report must list as two
            // rows.
            new CLS_ConvexBAL().ImportPolizasXlsFile(BulkImportTests.Workbook(BulkImportTests.Row(7, "6010", 300, 0), BulkImportTests.Row(7, "1020", 0, 300)), 2024, 7, out _);
            var reports = new CLS_Reports_BAL();
            int id = reports.getCreateReportContabilidadElectronicaPolizas_ContaNET();
            Assert.True(id > 0);
            // A second call returns the same id, so registration does not repeat.
            Assert.Equal(id, reports.getCreateReportContabilidadElectronicaPolizas_ContaNET());
            var report = new CLS_ReportBAL();
            // The two questions the report registers.
            Assert.Equal(2, report.GetQuestions(id).Count);
            var rows = new DataTable();
            using (var cn = new SqlConnection(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
            using (var cmd = new SqlCommand(report.GetReport(id).SQLStatement, cn))
            {
                // The parameter names used by the stored SQL statement.
                cmd.Parameters.AddWithValue("@ANIO", 2024);
                cmd.Parameters.AddWithValue("@MES", 7);
                cn.Open();
                rows.Load(cmd.ExecuteReader());
            }
            Assert.Equal(2, rows.Rows.Count);
            // Only the debit line has Cargos, so the sum is 300.
            Assert.Equal(300m, System.Convert.ToDecimal(rows.Compute("SUM(Cargos)", "")));
        }

        // The folio report built from rows of the folio book keeps a foreign voucher's exchange rate and is stamped version 1.2.
        [Fact]
        public void FolioReportFromTheBookKeepsTheForeignExchangeRate()
        {
            Database.SignIn();
            var bal = new LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.CLS_AuxiliarDeFoliosBAL();
            var dt = new DataTable();
            // Contains skips template fields that share a name, since adding a second DataTable
            // column with the same name throws.
            foreach (var f in bal.GetTemplateFieldCollection()) if (!dt.Columns.Contains(f.FieldName)) dt.Columns.Add(f.FieldName, typeof(object));
            var row = dt.NewRow();
            row["RFCcontribuyente"] = Database.Rfc; row["MesPeriodo"] = "03"; row["AnioPeriodo"] = 2024; row["NumUnIdenPol"] = "7"; row["Fecha"] = new DateTime(2024, 3, 5);
            // The exchange rate is given as the text "17.25" and must reach the entity as the
            // decimal 17.25.
            row["NumFactExt"] = "INV-9"; row["TaxID"] = "US123"; row["CompExtMontoTotal"] = 500m; row["CompExtMoneda"] = "USD"; row["CompExtTipoCambio"] = "17.25";
            dt.Rows.Add(row);
            var rep = bal.AuxFoliosEntity(dt);
            Assert.Equal("1.2", rep.Version);
            Assert.Equal(17.25m, Assert.Single(Assert.Single(rep.DetAuxFol).CompExt).TipCamb);
        }
    }
}

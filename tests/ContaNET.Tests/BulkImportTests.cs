/*
 * Checks the journal-entry workbook imports and the bulk book writer against the ContaNET books
 * that Database.Books prepares. Workbook and Row build a temporary .xlsx with one header row and
 * one row per entry line. Stored counts a period's rows in ContaNET_NewPolizasSAT, so each test
 * imports and then reads the book directly. Each test works in its own month (3, 4 or 5) of 2024,
 * and Stored filters by month and year, so one test's rows never enter another's count.
 */
using System;
using System.IO;
using ClosedXML.Excel;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.Bulk;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.Interfaces;
using Xunit;

namespace ContaNET.Tests
{
    public class BulkImportTests
    {
        /// <summary>
        /// Fourteen named headers. Workbook heads columns 15 to 31 with "Extra" plus the zero-based
        /// index, so column 15 is headed Extra14.
        /// </summary>
        static readonly string[] Named = { "VersionDocumentoSAT", "RFCcontribuyente", "MesPeriodo", "AnioPeriodo", "NumPoliza", "FechaPoliza",
            "ConceptoPoliza", "NumCuenta", "ConceptoPartida", "Cargos", "Creditos", "Moneda", "UUID - NumAtCard", "UUID Nomina" };

        // A workbook of the 31 columns the import asks for; each row gives the named columns in order.
        internal static string Workbook(params object[][] rows)
        {
            // The new GUID in the name gives each call its own temporary file, so several
            // workbooks built in one test never overwrite each other.
            string path = Path.Combine(Path.GetTempPath(), "polizas" + Guid.NewGuid().ToString("N") + ".xlsx");
            using (var wb = new XLWorkbook())
            {
                var ws = wb.Worksheets.Add("Polizas");
                for (int c = 0; c < 31; c++) ws.Cell(1, c + 1).Value = c < Named.Length ? Named[c] : "Extra" + c;
                for (int r = 0; r < rows.Length; r++)
                    for (int c = 0; c < rows[r].Length; c++) ws.Cell(r + 2, c + 1).SetValue(rows[r][c]); // SetValue keeps text as text (a date stays the text the layout holds)
                wb.SaveAs(path);
            }
            return path;
        }

        /// <summary>
        /// The values follow the order of Named. The date is text built with a fixed "0" prefix, so
        /// mes 5 gives "2024-05-15", and the text has the two-digit month form only for months 1 to
        /// 9.
        /// </summary>
        internal static object[] Row(int mes, string cuenta, double cargo, double abono, string uuid = "") =>
            new object[] { "1.1", Database.Rfc, mes, 2024, "P1", "2024-0" + mes + "-15", "Pago renta", cuenta, "Renta " + cuenta, cargo, abono, "MXN", uuid, "" };

        /// <summary>
        /// Only rows with NUM_DOC above 0 are counted, and the period is written into the filter
        /// text as plain numbers.
        /// </summary>
        static int Stored(int anio, int mes) =>
            new CLS_BookDataset("ContaNET_NewPolizasSAT", "MesPeriodo = " + mes + " AND AnioPeriodo = " + anio + " AND [NUM_DOC]>0").HeaderTable.Rows.Count;

        // Any faulty row stops the whole file: unbalanced totals, another RFC, another month, a malformed UUID.
        [Fact]
        public void FaultyWorkbookIsRejectedAndNothingIsStored()
        {
            Database.Books();
            var bal = new CLS_ConvexBAL();
            // A valid row whose index 1, the RFCcontribuyente column, is overwritten with another
            // RFC.
            var otherRfc = Row(5, "1020", 0, 100); otherRfc[1] = "XAXX010101000";
            // Each case has a valid first line and a faulty second line. The header takes sheet
            // row 1, so the fault always sits on sheet row 3, which is why every message is
            // checked for "Renglón: 3". In the first case the totals differ: 100 against 99.5.
            var cases = new[]
            {
                (Workbook(Row(5, "6010", 100, 0), Row(5, "1020", 0, 99.5)), "La suma de las Columnas de Cargos y Creditos no coinciden"),
                (Workbook(Row(5, "6010", 100, 0), otherRfc), "Columna RFCcontribuyente no coincide"),
                (Workbook(Row(5, "6010", 100, 0), Row(6, "1020", 0, 100)), "Columna MesPeriodo no coincide"),
                (Workbook(Row(5, "6010", 100, 0), Row(5, "1020", 0, 100, "no-es-uuid")), "CompNal UUID especificado no es valido"),
            };
            foreach (var (file, expected) in cases)
            {
                // The import returns true even when it rejects the file, so the rejection is read
                // only from msg.
                Assert.True(bal.ImportPolizasXlsFile(file, 2024, 5, out string msg));
                Assert.Contains("Renglón: 3 Msje: " + expected, msg);
            }
            // All four files were rejected, so May 2024 has no stored rows and no entry.
            Assert.Equal(0, Stored(2024, 5));
            Assert.False(bal.ExistsPoliza(2024, 5));
        }

        [Fact]
        public void ConvexImportPutsBalancedEntriesInTheBook()
        {
            Database.Books();
            // A balanced pair, 1000 debit against 1000 credit, with a well-formed UUID on the
            // debit line.
            string file = Workbook(Row(3, "6010", 1000, 0, "6F9619FF-8B86-D011-B42D-00C04FC964FF"), Row(3, "1020", 0, 1000));
            Assert.True(new CLS_ConvexBAL().ImportPolizasXlsFile(file, 2024, 3, out string msg));
            Assert.Equal("Archivo de PÓLIZAS procesado correctamente.", msg);
            // Each workbook line becomes its own stored row.
            Assert.Equal(2, Stored(2024, 3));
            Assert.True(new CLS_ConvexBAL().ExistsPoliza(2024, 3));
        }

        [Fact]
        public void DorlaTixReimportReplacesThePeriod()
        {
            Database.Books();
            var bal = new CLS_DorlaTixBAL();
            // Three lines balance because 50 equals 20 plus 30.
            bal.ImportPolizasXlsFile(Workbook(Row(4, "6010", 50, 0), Row(4, "1020", 0, 20), Row(4, "1030", 0, 30)), 2024, 4, out string first);
            Assert.Equal(3, Stored(2024, 4));
            bal.ImportPolizasXlsFile(Workbook(Row(4, "6010", 80, 0), Row(4, "1020", 0, 80)), 2024, 4, out string second);
            Assert.Equal("Archivo de PÓLIZAS procesado correctamente.", second);
            // The second import leaves 2 rows, not 3 + 2 = 5, so the old April lines were removed
            // before the new ones were stored.
            Assert.Equal(2, Stored(2024, 4));
        }

        // Rows added after a Commit are stored by the next Commit, each row once and with its own NUM_DOC.
        [Fact]
        public void SecondCommitStoresOnlyTheNewRows()
        {
            Database.Books();
            var bulk = new BulkBAL();
            // The book is registered with Insert before GetStructure returns a table shaped like
            // its rows.
            bulk.Insert(CLS_PapelTrabajoERP_BAL.BookName, 1);
            var dt = bulk.GetStructure(CLS_PapelTrabajoERP_BAL.BookName, 1);
            // Commit runs once per added row, so the second Commit finds the day-3 row already
            // stored beside the new day-4 row.
            foreach (var dia in new[] { 3, 4 })
            {
                var r = dt.NewRow();
                r["Tipo"] = "B"; r["ReferenciaERP"] = "BK" + dia; r["RFC"] = Database.Rfc; r["Importe"] = 10m; r["FechaPago"] = new DateTime(2022, 8, dia);
                bulk._AddRow(r, CLS_PapelTrabajoERP_BAL.BookName);
                bulk.Commit();
            }
            var rows = new CLS_BookDataset(CLS_PapelTrabajoERP_BAL.BookName, "Tipo = 'B'").HeaderTable.Rows;
            Assert.Equal(2, rows.Count);
            Assert.NotEqual(rows[0]["NUM_DOC"].ToString(), rows[1]["NUM_DOC"].ToString());
        }
    }
}

/*
 * Tests the ERP workpaper store in two ways. Some tests seed rows directly through BulkBAL and
 * read them back by Tipo and date range. Others build Excel files with ClosedXML and feed them to
 * the statement-movement importer. Importer attaches a callback that collects every background
 * response, so a test can look for an ERROR step and then check the file table's Imported flag.
 * WorkPaperFile writes the sheet that the importer reads, and each data row's sheet row number
 * becomes part of its ReferenciaERP.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using ClosedXML.Excel;
using LORVAVEX.PROCNASA.BackgroundTask;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.Bulk;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta;
using Xunit;

namespace ContaNET.Tests
{
    public class WorkPaperTests
    {
        // Uploaded workpapers are listed by the workpaper report for their dates and origin, and a re-upload's delete removes only its type and range.
        [Fact]
        public void WorkPaperReportListsTheUploadAndTheReuploadDeleteClearsIt()
        {
            Database.Books();
            var bulk = new BulkBAL();
            bulk.Insert(CLS_PapelTrabajoERP_BAL.BookName, 1);
            var dt = bulk.GetStructure(CLS_PapelTrabajoERP_BAL.BookName, 1);
            // Seeds three rows: two of Tipo P on the 5th and 6th and one of Tipo C on the 5th. The
            // P query below then sums 100 + 250 = 350, and the C row stays out of that total.
            foreach (var (tipo, dia, importe) in new[] { ("P", 5, 100m), ("P", 6, 250m), ("C", 5, 70m) })
            {
                var r = dt.NewRow();
                r["Tipo"] = tipo; r["ReferenciaERP"] = "WP" + dia + tipo; r["RFC"] = Database.Rfc; r["Importe"] = importe; r["FechaPago"] = new DateTime(2023, 3, dia);
                bulk._AddRow(r, CLS_PapelTrabajoERP_BAL.BookName);
            }
            bulk.Commit();
            var bal = new CLS_PapelTrabajoERP_BAL();
            int id = bal.GetOrCreateReportPapelDeTrabajoERP();
            Assert.True(id > 0);
            var rows = bal.GetDataWorkPaper(new DateTime(2023, 3, 1), new DateTime(2023, 3, 31), "P");
            Assert.Equal(2, rows.Rows.Count);
            Assert.Equal(350m, Convert.ToDecimal(rows.Compute("SUM(Importe)", "")));
            // Deletes Tipo P for the single day 2023-03-05. WP5P goes, while WP6P (dated the 6th)
            // and WP5C (a different Tipo) remain, as the next two asserts check.
            bal.DeleteByDateBeforeUpload(null, "P", "2023-03-05", "2023-03-05");
            rows = bal.GetDataWorkPaper(new DateTime(2023, 3, 1), new DateTime(2023, 3, 31), "P");
            Assert.Equal("WP6P", ((DataRow)Assert.Single(rows.Rows))["ReferenciaERP"]);
            Assert.Single(bal.GetDataWorkPaper(new DateTime(2023, 3, 1), new DateTime(2023, 3, 31), "C").Rows);
        }

        // A re-uploaded workpaper file that the server refuses (one Tipo's payment date mistyped as year 223) keeps the stored rows
        // of its range; one it takes replaces them.
        [Fact]
        public void RefusedWorkPaperReuploadKeepsTheStoredRows()
        {
            Database.Books();
            var bulk = new BulkBAL();
            bulk.Insert(CLS_PapelTrabajoERP_BAL.BookName, 1);
            var r = bulk.GetStructure(CLS_PapelTrabajoERP_BAL.BookName, 1).NewRow();
            r["Tipo"] = "R"; r["ReferenciaERP"] = "WPOLD"; r["RFC"] = Database.Rfc; r["Importe"] = 10m; r["FechaPago"] = new DateTime(2023, 5, 10);
            bulk._AddRow(r, CLS_PapelTrabajoERP_BAL.BookName);
            bulk.Commit();
            // The year 0223 on the S row is what makes the whole file fail. The test expects an
            // ERROR event and Imported false, and the seeded WPOLD row for May must survive.
            var mov = Importer(WorkPaperFile(("R", "2023-05-10"), ("S", "0223-05-11")), out var events);
            mov.Import();
            Assert.Contains(events, e => e.StepCustom == "ERROR");
            Assert.False((bool)mov.dtFiles.Rows[0]["Imported"]);
            var bal = new CLS_PapelTrabajoERP_BAL();
            bal.GetOrCreateReportPapelDeTrabajoERP();
            Assert.Equal("WPOLD", ((DataRow)Assert.Single(bal.GetDataWorkPaper(new DateTime(2023, 5, 1), new DateTime(2023, 5, 31), "R").Rows))["ReferenciaERP"]);
            // This file holds only the valid R row. Its reference WPB2, taken from sheet row 2 as
            // the first data row, replaces WPOLD.
            Importer(WorkPaperFile(("R", "2023-05-10")), out events).Import();
            Assert.Equal("WPB2", ((DataRow)Assert.Single(bal.GetDataWorkPaper(new DateTime(2023, 5, 1), new DateTime(2023, 5, 31), "R").Rows))["ReferenciaERP"]);
        }

        // A workpaper file (19 columns) with a row whose Tipo cell is blank is imported whole.
        [Fact]
        public void WorkPaperFileWithABlankTipoIsImported()
        {
            Database.Books();
            // The second row has no Tipo cell at all. The file must still import without an ERROR
            // event, and the April P query finds exactly the one P row.
            var mov = Importer(WorkPaperFile(("P", "2023-04-02"), ("", "2023-04-03")), out var events);
            mov.Import();
            Assert.DoesNotContain(events, e => e.StepCustom == "ERROR");
            Assert.True((bool)mov.dtFiles.Rows[0]["Imported"]);
            Assert.Single(new CLS_PapelTrabajoERP_BAL().GetDataWorkPaper(new DateTime(2023, 4, 1), new DateTime(2023, 4, 30), "P").Rows);
        }

        // A workpaper file (19 columns), one row per (Tipo, FechaPago); a blank Tipo leaves its cell empty.
        static string WorkPaperFile(params (string tipo, string fecha)[] rows)
        {
            string file = Path.Combine(Path.GetTempPath(), "papel" + Guid.NewGuid().ToString("N") + ".xlsx");
            using (var wb = new XLWorkbook())
            {
                var ws = wb.Worksheets.Add("Papel");
                // The header row holds 19 placeholder titles, Col0 to Col18, which fixes the
                // column count; data starts on sheet row 2.
                for (int c = 0; c < 19; c++) ws.Cell(1, c + 1).Value = "Col" + c;
                for (int r = 2; r < rows.Length + 2; r++)
                {
                    // Columns are 1-based: column 2 holds Tipo (left unset when blank), column 4
                    // the reference WPB plus the sheet row, column 8 the date as text, column 10
                    // the RFC and column 13 the amount 10. For example, the first tuple lands on
                    // row 2 as WPB2.
                    ws.Cell(r, 1).SetValue("1"); if (rows[r - 2].tipo != "") ws.Cell(r, 2).SetValue(rows[r - 2].tipo); ws.Cell(r, 4).SetValue("WPB" + r);
                    ws.Cell(r, 8).SetValue(rows[r - 2].fecha); ws.Cell(r, 10).SetValue(Database.Rfc); ws.Cell(r, 13).SetValue("10");
                }
                wb.SaveAs(file);
            }
            return file;
        }

        static CLS_MovimientosEstadosCuentaERP_BAL Importer(string file, out List<LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo> events)
        {
            // A lambda cannot capture an out parameter, so the handler adds to this local, which
            // is the same list the caller receives through events.
            var list = events = new List<LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo>();
            var cb = new CLS_BackgroundCallBack();
            cb.GralCallBack += (s, e) => list.Add(e.Response);
            var mov = new CLS_MovimientosEstadosCuentaERP_BAL { CallBack = cb };
            // The file table is created before AddFile is called, and the tests read its first
            // row's Imported flag after Import.
            mov.CreateFileTable();
            mov.AddFile(file);
            return mov;
        }
    }
}

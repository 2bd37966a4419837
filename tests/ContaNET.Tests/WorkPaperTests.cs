using System;
using System.Collections.Generic;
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
            bal.DeleteByDateBeforeUpload(null, "P", "2023-03-05", "2023-03-05");
            rows = bal.GetDataWorkPaper(new DateTime(2023, 3, 1), new DateTime(2023, 3, 31), "P");
            Assert.Equal("WP6P", ((System.Data.DataRow)Assert.Single(rows.Rows))["ReferenciaERP"]);
            Assert.Single(bal.GetDataWorkPaper(new DateTime(2023, 3, 1), new DateTime(2023, 3, 31), "C").Rows);
        }

        // A workpaper file (19 columns) with a row whose Tipo cell is blank is imported whole.
        [Fact]
        public void WorkPaperFileWithABlankTipoIsImported()
        {
            Database.Books();
            string file = Path.Combine(Path.GetTempPath(), "papel" + Guid.NewGuid().ToString("N") + ".xlsx");
            using (var wb = new XLWorkbook())
            {
                var ws = wb.Worksheets.Add("Papel");
                for (int c = 0; c < 19; c++) ws.Cell(1, c + 1).Value = "Col" + c;
                foreach (var (r, tipo) in new[] { (2, "P"), (3, "") })
                {
                    ws.Cell(r, 1).SetValue("1"); if (tipo != "") ws.Cell(r, 2).SetValue(tipo); ws.Cell(r, 4).SetValue("WPB" + r);
                    ws.Cell(r, 8).SetValue("2023-04-0" + r); ws.Cell(r, 10).SetValue(Database.Rfc); ws.Cell(r, 13).SetValue("10");
                }
                wb.SaveAs(file);
            }
            var events = new List<LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo>();
            var cb = new CLS_BackgroundCallBack();
            cb.GralCallBack += (s, e) => events.Add(e.Response);
            var mov = new CLS_MovimientosEstadosCuentaERP_BAL { CallBack = cb };
            mov.CreateFileTable();
            mov.AddFile(file);
            mov.Import();
            Assert.DoesNotContain(events, e => e.StepCustom == "ERROR");
            Assert.True((bool)mov.dtFiles.Rows[0]["Imported"]);
            Assert.Single(new CLS_PapelTrabajoERP_BAL().GetDataWorkPaper(new DateTime(2023, 4, 1), new DateTime(2023, 4, 30), "P").Rows);
        }
    }
}

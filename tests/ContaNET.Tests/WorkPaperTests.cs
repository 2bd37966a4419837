using System;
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
    }
}

using System;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.Interfaces.LORVAVEX_PELRETIA;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer.Interfaces.LORVAVEX_PELRETIA;
using Xunit;

namespace ContaNET.Tests
{
    public class UuidAssignmentTests
    {
        const string Uuid = "1B4E28BA-2FA1-11D2-883F-0016D3CCA427";

        // An unassigned CFDI is listed for its period, is tied to an entry and its line, and is released again.
        [Fact]
        public void UuidIsAssignedToAnEntryAndReleased()
        {
            Database.Books();
            var bal = new CLS_UUIDsSinAsignar_BAL();
            int id = bal.Save(new CLS_UUIDsSinAsignar_Info { AnioPeriodo = 2024, MesPeriodo = "8", UUID_CFDI = Uuid, CompNalRFC = Database.Rfc,
                CompNalMontoTot = 116, Fecha = new DateTime(2024, 8, 10), NumUnIdenPol = "", NumUnIdenParti = "", MesPoliza = "", OrigenInfo = "" });
            Assert.True(id > 0);
            Assert.Contains(bal.GetSimpleHelpTableUUIDSA("8", 2024).Select("UUID_CFDI = '" + Uuid + "'"), r => Convert.ToInt32(r["NUM_DOC"]) == id);
            Assert.Equal(1, bal.AsignarFolioPoliza(id, 15, 2, 8, 2024));
            Assert.True(bal.GetUUIDAsignado2FolioPoliza("8", 2024, Uuid, "15", "2"));
            bal.DesAsignarFolioPoliza(id);
            Assert.False(bal.GetUUIDAsignado2FolioPoliza("8", 2024, Uuid, "15", "2"));
            // After the release, the record no longer appears among the period's assigned UUIDs.
            Assert.Empty(bal.GetSimpleHelpTableUUIDAsig("8", 2024).Select("NUM_DOC = " + id));
        }
    }
}

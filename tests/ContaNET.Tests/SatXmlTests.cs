/*
 * Checks the electronic accounting XML built by the handler classes: account catalog, folio report
 * and accounts report, plus the month reads over ePoliza. Catalogo and Cta build entities. Each
 * generator returns bytes that are loaded into an XDocument and inspected by element and
 * attribute. The folio and accounts reports go through both CLS_ContabilidadHandler13BAL and
 * CLS_ContabilidadHandlerBAL, and both must give the same structure.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;
using Xunit;

namespace ContaNET.Tests
{
    public class SatXmlTests
    {
        /// <summary>
        /// Fixed header of version 1.3, March 2024, with the RFC the assertions expect.
        /// </summary>
        static CLS_CatalogoEntity Catalogo(params CLS_CtasEntity[] ctas) =>
            new CLS_CatalogoEntity { Version = "1.3", RFC = "AAA010101AAA", Mes = "03", Ano = 2024, Ctas = ctas.ToList() };

        /// <summary>
        /// Nivel comes from SubCtaDe. An empty parent gives level 1, so Cta("1000-01", …, "1000")
        /// is level 2.
        /// </summary>
        static CLS_CtasEntity Cta(string num, string desc, string codAgrup = "101.01", string subDe = "") =>
            new CLS_CtasEntity { NumCta = num, Desc = desc, CodAgrup = codAgrup, SubCtaDe = subDe, Nivel = subDe == "" ? 1 : 2, Natur = "D" };

        [Fact]
        public void CatalogXmlFollowsSat13Schema()
        {
            var bal = new CLS_ContabilidadHandler13BAL();
            var cat = Catalogo(Cta("1000", "Caja"), Cta("1000-01", "Caja chica", "101.01", "1000"));
            // Every mandatory field is filled here, so the check passes before generation.
            bal.VerificarCamposMandatoriosCatalogo(cat);
            var xml = XDocument.Load(new MemoryStream(bal.GeneraXMLCatalogo(cat)));
            // The root and the Ctas elements must carry this 1.3 catalog namespace.
            XNamespace ns = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/CatalogoCuentas";
            Assert.Equal(ns + "Catalogo", xml.Root.Name);
            Assert.Equal(new[] { "1.3", "AAA010101AAA", "03", "2024" },
                new[] { "Version", "RFC", "Mes", "Anio" }.Select(a => (string)xml.Root.Attribute(a)).ToArray());
            var ctas = xml.Root.Elements(ns + "Ctas").ToList();
            Assert.Equal(2, ctas.Count);
            Assert.Equal("1000", (string)ctas[1].Attribute("SubCtaDe"));
            Assert.Equal("2", (string)ctas[1].Attribute("Nivel"));
            // The top-level account gets no SubCtaDe attribute at all, not an empty one.
            Assert.Null(ctas[0].Attribute("SubCtaDe"));
        }

        // Missing mandatory fields are listed together, each account by its number.
        [Fact]
        public void CatalogWithoutMandatoryFieldsIsRefused()
        {
            // Three faults at once: empty description, empty CodAgrup and, below, an empty RFC.
            // All three must show in one message.
            var cat = Catalogo(Cta("1000", "", codAgrup: ""));
            cat.RFC = "";
            // ThrowsAny accepts any exception type; only the message is checked.
            var ex = Assert.ThrowsAny<Exception>(() => new CLS_ContabilidadHandler13BAL().VerificarCamposMandatoriosCatalogo(cat));
            Assert.StartsWith("Faltan Campos mandatorios para el Catálogo de cuentas: ", ex.Message);
            Assert.Contains("CodAgrup de la cuenta 1000", ex.Message);
            Assert.Contains("La Descripción de la cuenta 1000", ex.Message);
            Assert.Contains("RFC", ex.Message);
        }

        // The folio report writes each receipt of a folio as its own element and each folio as its own DetAuxFol,
        // also when the first folio has no number.
        [Fact]
        public void FolioReportWritesOneElementPerReceiptAndPerFolio()
        {
            // Each folio holds two receipts, A and B.
            CLS_RepAux_CompNal Nal(string uuid) => new CLS_RepAux_CompNal { UUID_CFDI = uuid, MontoTotal = 116m, RFC = "XAXX010101000", MetPagoAux = "03", Moneda = "MXN", TipCambio = 1m, NumPoliza = "7" };
            CLS_RepAux_DetAuxFol Folio(string num) => new CLS_RepAux_DetAuxFol { NumUnIdenPol = num, Fecha = new DateTime(2024, 3, 5), CompNal = new List<CLS_RepAux_CompNal> { Nal("A"), Nal("B") } };
            CLS_RepAux_RepAuxFol Rep(params CLS_RepAux_DetAuxFol[] det) => new CLS_RepAux_RepAuxFol { Version = "1.3", RFC = "AAA010101AAA", Mes = "03", Anio = 2024,
                TipoSolicitud = "AF", NumOrden = "", NumTramite = "", Sello = "", noCertificado = "", Certificado = "", DetAuxFol = det.ToList() };
            XElement Root(byte[] xml) => XDocument.Load(new MemoryStream(xml)).Root;
            // Two folios share the number 7. Both generators must keep them apart and write four
            // receipts, A B A B, under two folio elements.
            foreach (var xml in new[] { new CLS_ContabilidadHandler13BAL().GeneraXMLRepAux(Rep(Folio("7"), Folio("7"))), new CLS_ContabilidadHandlerBAL().GeneraXMLRepAux(Rep(Folio("7"), Folio("7"))) })
                Assert.Equal(new[] { "A", "B", "A", "B" }, Root(xml).Elements().SelectMany(f => f.Elements()).Select(c => (string)c.Attribute("UUID_CFDI")));
            // The first folio has an empty number. The output is "" for it, with no receipt
            // elements, then "7AB" for the second folio.
            foreach (var xml in new[] { new CLS_ContabilidadHandler13BAL().GeneraXMLRepAuxEspirit(Rep(Folio(""), Folio("7")), Folio("")),
                new CLS_ContabilidadHandlerBAL().GeneraXMLRepAuxEspirit(Rep(Folio(""), Folio("7")), Folio("")) })
                Assert.Equal(new[] { "", "7AB" }, Root(xml).Elements().Select(f => (string)f.Attribute("NumUnIdenPol") + string.Concat(f.Elements().Select(c => (string)c.Attribute("UUID_CFDI")))));
        }

        // The accounts report writes each account as its own Cuenta and each of its lines as its own DetalleAux.
        [Fact]
        public void AccountsReportWritesOneElementPerAccountAndPerLine()
        {
            // Each account holds two lines, numbered 1 and 2.
            CLS_AuxCts_DetalleAux Line(string pol) => new CLS_AuxCts_DetalleAux { Fecha = new DateTime(2024, 3, 5), NumUnIdenPol = pol, Concepto = "Renta", Debe = 100, Haber = 0 };
            CLS_AuxCts_Cuenta Cuenta(string num) => new CLS_AuxCts_Cuenta { NumCta = num, DesCta = "Cuenta " + num, SaldoIni = 0, SaldoFin = 200, DetalleAux = new List<CLS_AuxCts_DetalleAux> { Line("1"), Line("2") } };
            var rep = new CLS_AuxCts_AuxiliarCtas { Version = "1.3", RFC = "AAA010101AAA", Mes = "03", Anio = 2024, TipoSolicitud = "AF", NumOrden = "", NumTramite = "",
                Sello = "", noCertificado = "", Certificado = "", Cuenta = new List<CLS_AuxCts_Cuenta> { Cuenta("1000"), Cuenta("2000") } };
            // Each expected value is the account number, a colon, then its lines' numbers joined,
            // so "1000:12".
            foreach (var xml in new[] { new CLS_ContabilidadHandler13BAL().GeneraXMLRepAuxCuentas(rep), new CLS_ContabilidadHandlerBAL().GeneraXMLRepAuxCuentas(rep) })
                Assert.Equal(new[] { "1000:12", "2000:12" }, XDocument.Load(new MemoryStream(xml)).Root.Elements()
                    .Select(c => (string)c.Attribute("NumCta") + ":" + string.Concat(c.Elements().Select(d => (string)d.Attribute("NumUnIdenPol")))));
        }

        // GENERAXML runs only when ContaNet is an active satellite of the project: CHK_CONTANET registers it.
        [Fact]
        public void ChkContaNetRegistersTheSatelliteGeneraXmlAsksFor()
        {
            // Install runs first. ?. gives null when no satellite is found, and Assert.True fails
            // on null.
            Database.Install();
            Assert.True(new LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer.CLS_SatelliteBAL().GetSatellite("ContaNet")?.IsActive);
        }

        // GENERAXML's journal file reads the month's folios and lines of ePoliza through these two calls.
        [Fact]
        public void JournalFileReadsTheMonthsEntries()
        {
            Database.SignIn();
            // The ePoliza book structure is built before rows are inserted into it.
            new LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book().VerifyBookStruct(
                new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL().GetBookStructure("SINF"), false);
            // A balanced 1160 pair under folio 9100 in July 2031, a period no other test here
            // uses, so the reads see only these two lines.
            foreach (var (cta, cargo, credito) in new[] { ("1101000000", 1160.0, 0.0), ("4101000000", 0.0, 1160.0) })
                LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook("ePoliza", new List<CLS_FieldValues> {
                    new CLS_FieldValues("FolioPoliza", 9100), new CLS_FieldValues("AnioProceso", 2031), new CLS_FieldValues("MesProceso", 7),
                    new CLS_FieldValues("CveCtaContable", cta), new CLS_FieldValues("Cargo", cargo), new CLS_FieldValues("Credito", credito) });
            var bal = new CLS_ContabilidadElectronicaBAL();
            // The two lines share one folio, so the folio list holds a single 9100.
            Assert.Equal(new[] { 9100m }, bal.ObtenerFoliosPolizas(7, 2031).Rows.Cast<System.Data.DataRow>().Select(r => Convert.ToDecimal(r["FolioPoliza"])));
            // OrderBy is used because the line order is not what is checked.
            Assert.Equal(new[] { "1101000000", "4101000000" },
                bal.ObtenerPolizas(7, 2031).Rows.Cast<System.Data.DataRow>().Select(r => (string)r["CveCtaContable"]).OrderBy(c => c));
        }
    }
}

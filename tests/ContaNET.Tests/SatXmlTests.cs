using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;
using Xunit;

namespace ContaNET.Tests
{
    public class SatXmlTests
    {
        static CLS_CatalogoEntity Catalogo(params CLS_CtasEntity[] ctas) =>
            new CLS_CatalogoEntity { Version = "1.3", RFC = "AAA010101AAA", Mes = "03", Ano = 2024, Ctas = ctas.ToList() };

        static CLS_CtasEntity Cta(string num, string desc, string codAgrup = "101.01", string subDe = "") =>
            new CLS_CtasEntity { NumCta = num, Desc = desc, CodAgrup = codAgrup, SubCtaDe = subDe, Nivel = subDe == "" ? 1 : 2, Natur = "D" };

        [Fact]
        public void CatalogXmlFollowsSat13Schema()
        {
            var bal = new CLS_ContabilidadHandler13BAL();
            var cat = Catalogo(Cta("1000", "Caja"), Cta("1000-01", "Caja chica", "101.01", "1000"));
            bal.VerificarCamposMandatoriosCatalogo(cat);
            var xml = XDocument.Load(new MemoryStream(bal.GeneraXMLCatalogo(cat)));
            XNamespace ns = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/CatalogoCuentas";
            Assert.Equal(ns + "Catalogo", xml.Root.Name);
            Assert.Equal(new[] { "1.3", "AAA010101AAA", "03", "2024" },
                new[] { "Version", "RFC", "Mes", "Anio" }.Select(a => (string)xml.Root.Attribute(a)).ToArray());
            var ctas = xml.Root.Elements(ns + "Ctas").ToList();
            Assert.Equal(2, ctas.Count);
            Assert.Equal("1000", (string)ctas[1].Attribute("SubCtaDe"));
            Assert.Equal("2", (string)ctas[1].Attribute("Nivel"));
            Assert.Null(ctas[0].Attribute("SubCtaDe"));
        }

        // Missing mandatory fields are listed together, each account by its number.
        [Fact]
        public void CatalogWithoutMandatoryFieldsIsRefused()
        {
            var cat = Catalogo(Cta("1000", "", codAgrup: ""));
            cat.RFC = "";
            var ex = Assert.ThrowsAny<Exception>(() => new CLS_ContabilidadHandler13BAL().VerificarCamposMandatoriosCatalogo(cat));
            Assert.StartsWith("Faltan Campos mandatorios para el Catálogo de cuentas: ", ex.Message);
            Assert.Contains("CodAgrup de la cuenta 1000", ex.Message);
            Assert.Contains("La Descripción de la cuenta 1000", ex.Message);
            Assert.Contains("RFC", ex.Message);
        }
    }
}

// Stand-in for the central Dalvatix service (CFDIs issued per RFC, cancellations, consumed folios).
// The PAC stand-in hands it every CFDI it stamps; it keeps them as files under the temp folder and
// answers from them.
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Pac
{
    public static class DalvatixCentral
    {
        public static string Folder = Path.Combine(Path.GetTempPath(), "dalvatix-central");
        static readonly XNamespace Cfdi = "http://www.sat.gob.mx/cfd/3";
        static readonly XNamespace Tfd = "http://www.sat.gob.mx/TimbreFiscalDigital";

        /// <summary>Keeps a stamped CFDI (file named by its UUID).</summary>
        public static void Register(string stampedXml)
        {
            var uuid = (string)XDocument.Parse(stampedXml).Descendants(Tfd + "TimbreFiscalDigital").First().Attribute("UUID");
            Directory.CreateDirectory(Folder);
            File.WriteAllText(Path.Combine(Folder, uuid + ".xml"), stampedXml);
        }

        /// <summary>The issuer's CFDIs stamped between the two dates (whole days), cancelled ones left out.</summary>
        public static DataTable CfdisByDate(string rfc, DateTime from, DateTime to)
        {
            var t = new DataTable("CFDIs");
            foreach (var c in new[] { "EmisorRfc", "EmisorRazonSocial", "ReceptorRfc", "ReceptorRazonSocial", "Serie", "Folio", "TipoComprobante", "FechaTimbrado", "UUID" })
                t.Columns.Add(c, c == "FechaTimbrado" ? typeof(DateTime) : typeof(string));
            foreach (var c in new[] { "Subtotal", "Iva", "Total" }) t.Columns.Add(c, typeof(decimal));
            t.Columns.Add("CFDXML", typeof(string));
            if (!Directory.Exists(Folder)) return t;
            foreach (var f in Directory.GetFiles(Folder, "*.xml"))
            {
                var xml = File.ReadAllText(f);
                var c = XDocument.Parse(xml).Root;
                var tfd = c.Descendants(Tfd + "TimbreFiscalDigital").First();
                var e = c.Element(Cfdi + "Emisor"); var r = c.Element(Cfdi + "Receptor");
                var fecha = DateTime.Parse((string)tfd.Attribute("FechaTimbrado"));
                if (!string.Equals((string)e?.Attribute("Rfc"), rfc, StringComparison.OrdinalIgnoreCase) || fecha.Date < from.Date || fecha.Date > to.Date) continue;
                var iva = c.Element(Cfdi + "Impuestos")?.Elements(Cfdi + "Traslados").Elements(Cfdi + "Traslado")
                    .Where(x => (string)x.Attribute("Impuesto") == "002").Sum(x => (decimal?)x.Attribute("Importe") ?? 0m) ?? 0m;
                t.Rows.Add((string)e.Attribute("Rfc"), (string)e.Attribute("Nombre") ?? "", (string)r?.Attribute("Rfc") ?? "", (string)r?.Attribute("Nombre") ?? "",
                    (string)c.Attribute("Serie") ?? "", (string)c.Attribute("Folio") ?? "", (string)c.Attribute("TipoDeComprobante") ?? "", fecha,
                    (string)tfd.Attribute("UUID"), (decimal?)c.Attribute("SubTotal") ?? 0m, iva, (decimal?)c.Attribute("Total") ?? 0m, xml);
            }
            return t;
        }

        /// <summary>Takes a cancelled CFDI of the issuer off the list; false when it holds no such CFDI.</summary>
        public static bool Cancel(string rfc, string uuid)
        {
            var f = Path.Combine(Folder, (uuid ?? "").Trim().ToUpper() + ".xml");
            if (!File.Exists(f)) return false;
            var e = XDocument.Load(f).Root.Element(Cfdi + "Emisor");
            if (!string.Equals((string)e?.Attribute("Rfc"), rfc, StringComparison.OrdinalIgnoreCase)) return false;
            File.Delete(f);
            return true;
        }

        /// <summary>Records how many folios of a series the issuer has used (one line per report).</summary>
        public static void ReportFolios(string rfc, string serie, int consumed)
        {
            Directory.CreateDirectory(Folder);
            File.AppendAllText(Path.Combine(Folder, "folios.txt"), $"{DateTime.Now:yyyy-MM-ddTHH:mm:ss}|{rfc}|{serie}|{consumed}{Environment.NewLine}");
        }
    }
}

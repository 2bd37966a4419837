// Stand-in for the remote PAC (stamping, cancelling, status) and the SAT CFDI status service that CFDLib calls.
// It does the work from its callers' arguments: stamps a sealed CFDI 3.3 with a TimbreFiscalDigital (new UUID,
// SelloSAT signed with this stand-in's own key), records stamped and cancelled UUIDs in a file under the temp
// folder, and answers cancel and status requests from that record.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;

namespace Pac
{
    public class CfdiStatus
    {
        public string UUID = "", Estado = "", EsCancelable = "", EstatusCancelacion = "", AcuseXml = "";
        public DateTime Fecha = DateTime.Now;
    }

    public static class PacService
    {
        public const string NoCertificadoSAT = "20001000000300022323";
        static readonly XNamespace Cfdi = "http://www.sat.gob.mx/cfd/3";
        static readonly XNamespace Tfd = "http://www.sat.gob.mx/TimbreFiscalDigital";
        static readonly RSA Key = RSA.Create();
        public static string StorePath = Path.Combine(Path.GetTempPath(), "pac-standin.txt");

        // line: UUID|RfcEmisor|RfcReceptor|Total|V (vigente) or C (cancelled)
        static List<string[]> Load() => File.Exists(StorePath) ? File.ReadAllLines(StorePath).Select(l => l.Split('|')).Where(p => p.Length == 5).ToList() : new List<string[]>();
        static void Save(List<string[]> rows) => File.WriteAllLines(StorePath, rows.Select(r => string.Join("|", r)));

        /// <summary>Stamps a sealed CFDI: checks the credentials, seal and certificate are there, adds the timbre.</summary>
        public static string Stamp(string cfdiXml, string user, string password)
        {
            if (string.IsNullOrEmpty(user)) throw new InvalidOperationException("PAC: usuario no proporcionado.");
            var doc = XDocument.Parse(cfdiXml);
            var c = doc.Root;
            if (c == null || c.Name != Cfdi + "Comprobante") throw new InvalidOperationException("PAC: el documento no es un CFDI.");
            string sello = (string)c.Attribute("Sello");
            if (string.IsNullOrEmpty(sello) || string.IsNullOrEmpty((string)c.Attribute("Certificado"))) throw new InvalidOperationException("PAC: el CFDI no está sellado.");
            string uuid = Guid.NewGuid().ToString().ToUpper();
            string fecha = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss");
            string cadena = $"||1.1|{uuid}|{fecha}|{sello}|{NoCertificadoSAT}||";
            string selloSat = Convert.ToBase64String(Key.SignData(Encoding.UTF8.GetBytes(cadena), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1));
            var comp = c.Element(Cfdi + "Complemento");
            if (comp == null) { comp = new XElement(Cfdi + "Complemento"); c.Add(comp); }
            comp.Add(new XElement(Tfd + "TimbreFiscalDigital", new XAttribute(XNamespace.Xmlns + "tfd", Tfd), new XAttribute("Version", "1.1"),
                new XAttribute("UUID", uuid), new XAttribute("FechaTimbrado", fecha), new XAttribute("SelloCFD", sello),
                new XAttribute("NoCertificadoSAT", NoCertificadoSAT), new XAttribute("SelloSAT", selloSat)));
            var rows = Load();
            rows.Add(new[] { uuid, (string)c.Element(Cfdi + "Emisor")?.Attribute("Rfc") ?? "", (string)c.Element(Cfdi + "Receptor")?.Attribute("Rfc") ?? "", (string)c.Attribute("Total") ?? "", "V" });
            Save(rows);
            var stamped = doc.Declaration + doc.ToString(SaveOptions.DisableFormatting);
            DalvatixCentral.Register(stamped);
            return stamped;
        }

        /// <summary>Cancels the issuer's UUIDs this PAC stamped; returns the acuse (status 201 cancelled, 205 unknown).</summary>
        public static string Cancel(string rfcEmisor, IEnumerable<string> uuids)
        {
            var rows = Load();
            var acuse = new XElement("Acuse", new XAttribute("Fecha", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss")), new XAttribute("RfcEmisor", rfcEmisor ?? ""));
            foreach (var u in uuids ?? new string[0])
            {
                var r = rows.FirstOrDefault(x => string.Equals(x[0], u, StringComparison.OrdinalIgnoreCase) && string.Equals(x[1], rfcEmisor, StringComparison.OrdinalIgnoreCase));
                // SAT: over 5,000 with a named receiver the receiver must accept (P = pending), else cancelled at once.
                if (r != null) r[4] = r[2] != "XAXX010101000" && decimal.TryParse(r[3], System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out var t) && t > 5000 ? "P" : "C";
                acuse.Add(new XElement("Folios", new XElement("UUID", u), new XElement("EstatusUUID", r != null ? "201" : "205")));
            }
            Save(rows);
            return acuse.ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>SAT status of a CFDI from the record: Vigente, Cancelado or No Encontrado.</summary>
        public static CfdiStatus Status(string rfcEmisor, string rfcReceptor, string uuid)
        {
            var r = Load().FirstOrDefault(x => string.Equals(x[0], uuid, StringComparison.OrdinalIgnoreCase));
            var s = new CfdiStatus { UUID = uuid ?? "" };
            if (r == null || (!string.IsNullOrEmpty(rfcEmisor) && !string.Equals(r[1], rfcEmisor, StringComparison.OrdinalIgnoreCase))) { s.Estado = "No Encontrado"; return s; }
            s.Estado = r[4] == "C" ? "Cancelado" : "Vigente";
            s.EsCancelable = r[4] == "C" ? "" : "Cancelable sin aceptación";
            s.EstatusCancelacion = r[4] == "C" ? "Cancelado sin aceptación" : r[4] == "P" ? "En proceso" : r[4] == "A" ? "Cancelado con aceptación" : r[4] == "R" ? "Solicitud rechazada" : "";
            if (r[4] == "A") { s.Estado = "Cancelado"; s.EsCancelable = ""; }
            return s;
        }
    
        /// <summary>UUIDs issued to the receiver whose cancellation awaits the receiver's answer.</summary>
        public static List<string> Pending(string rfcReceptor) =>
            Load().Where(x => x[4] == "P" && string.Equals(x[2], rfcReceptor, StringComparison.OrdinalIgnoreCase)).Select(x => x[0]).ToList();

        /// <summary>The receiver accepts (cancelled) or rejects (stays valid) pending cancellations; status of each UUID.</summary>
        public static List<CfdiStatus> Respond(string rfcReceptor, IEnumerable<string> uuids, bool accept)
        {
            var rows = Load();
            var result = new List<CfdiStatus>();
            foreach (var u in uuids ?? new string[0])
            {
                var r = rows.FirstOrDefault(x => x[4] == "P" && string.Equals(x[0], u, StringComparison.OrdinalIgnoreCase) && string.Equals(x[2], rfcReceptor, StringComparison.OrdinalIgnoreCase));
                if (r != null) r[4] = accept ? "A" : "R";
                result.Add(new CfdiStatus { UUID = u, Estado = r == null ? "No Encontrado" : accept ? "Cancelado" : "Vigente", EstatusCancelacion = r == null ? "" : accept ? "Aceptacion" : "Rechazo" });
            }
            Save(rows);
            return result;
        }
    }
}

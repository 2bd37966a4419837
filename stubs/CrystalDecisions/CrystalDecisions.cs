// Stand-in for Crystal Reports (commercial renderer, not available here): only the members the program
// calls. A report keeps the layout facts it is loaded with (a plain text layout, see ReportDocument.Read),
// the data and parameters it is given, and its export writes them as text into a plain PDF.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using CrystalDecisions.CrystalReports.Engine;
using CrystalDecisions.Shared;

namespace CrystalDecisions.Shared
{
    public interface IParameterField { string Name { get; } }

    public class ParameterField : IParameterField
    {
        public string Name { get; set; }
        public object CurrentValue { get; set; }
    }

    public class ParameterFields : List<ParameterField>
    {
        // Nothing when the report has no parameter of that name.
        public ParameterField this[string name] => Find(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    public class ConnectionInfo
    {
        public string ServerName { get; set; } = "";
        public string DatabaseName { get; set; } = "";
        public string UserID { get; set; } = "";
        public string Password { get; set; } = "";
        public bool IntegratedSecurity { get; set; }
    }

    public class TableLogOnInfo { public ConnectionInfo ConnectionInfo { get; set; } = new ConnectionInfo(); }

    public enum ExportDestinationType { DiskFile }
    public enum ExportFormatType { PortableDocFormat }
    public class PdfRtfWordFormatOptions { }
    public class DiskFileDestinationOptions { public string DiskFileName { get; set; } }

    public class ExportOptions
    {
        public ExportDestinationType ExportDestinationType { get; set; }
        public ExportFormatType ExportFormatType { get; set; }
        public object ExportFormatOptions { get; set; }
        public object DestinationOptions { get; set; }
    }

    public class RequestContext { }
}

namespace CrystalDecisions.ReportSource
{
    public interface ICachedReport
    {
        bool IsCacheable { get; set; }
        bool ShareDBLogonInfo { get; set; }
        TimeSpan CacheTimeOut { get; set; }
        ReportDocument CreateReport();
        string GetCustomizedCacheKey(RequestContext request);
    }

    public static class CachedReportConstants { public static readonly TimeSpan DEFAULT_TIMEOUT = TimeSpan.FromMinutes(10); }
}

namespace CrystalDecisions.CrystalReports.Engine
{
    public class Section { public string Name { get; set; } }
    public class ReportDefinition { public List<Section> Sections { get; } = new List<Section>(); }
    public class DataDefinition { public ParameterFields ParameterFields { get; } = new ParameterFields(); }
    public class Database { public List<Table> Tables { get; } = new List<Table>(); }

    public class Table
    {
        public string Name { get; set; }
        public string Location { get; set; }
        public TableLogOnInfo LogOnInfo { get; private set; } = new TableLogOnInfo();
        /// <summary>
        /// Only stores the object. Crystal Reports applies these credentials to the table's
        /// database connection, while here nothing reads them, not even Export.
        /// </summary>
        public void ApplyLogOnInfo(TableLogOnInfo logOnInfo) => LogOnInfo = logOnInfo;
    }

    public class ReportDocument : Component
    {
        string title;
        DataSet data;

        public ReportDefinition ReportDefinition { get; } = new ReportDefinition();
        public DataDefinition DataDefinition { get; } = new DataDefinition();
        public Database Database { get; } = new Database();
        public ParameterFields ParameterFields => DataDefinition.ParameterFields;
        public ExportOptions ExportOptions { get; } = new ExportOptions();

        /// <summary>
        /// Crystal Reports opens a binary .rpt file here. This stub instead reads the file as the
        /// plain text layout parsed by Read, and takes the file name as the title when the layout
        /// gives none.
        /// </summary>
        public void Load(string filename)
        {
            using (var r = new StreamReader(filename)) Read(r);
            if (title == null) title = Path.GetFileNameWithoutExtension(filename);
        }

        // The plain layout: lines "Title: text", "Section: name", "Parameter: name" and
        // "Table: name location" (location db.dbo.table names the table's database); others are ignored.
        protected void Read(TextReader r)
        {
            for (string line; (line = r.ReadLine()) != null;)
            {
                int i = line.IndexOf(':');
                if (i < 0) continue;
                string key = line.Substring(0, i).Trim(), val = line.Substring(i + 1).Trim();
                switch (key)
                {
                    case "Title": title = val; break;
                    case "Section": ReportDefinition.Sections.Add(new Section { Name = val }); break;
                    case "Parameter": ParameterFields.Add(new ParameterField { Name = val }); break;
                    case "Table":
                        var p = val.Split(new[] { ' ' }, 2, StringSplitOptions.RemoveEmptyEntries);
                        if (p.Length == 0) break;
                        var t = new Table { Name = p[0], Location = p.Length > 1 ? p[1].Trim() : p[0] };
                        if (t.Location.Count(c => c == '.') >= 2) t.LogOnInfo.ConnectionInfo.DatabaseName = t.Location.Split('.')[0];
                        Database.Tables.Add(t);
                        break;
                }
            }
        }

        public void SetDataSource(DataSet dataSet) => data = dataSet;

        // Releases the loaded data source.
        public void Close() => data = null;

        public void SetParameterValue(string name, object val)
        {
            var f = ParameterFields[name];
            if (f == null) ParameterFields.Add(f = new ParameterField { Name = name });
            f.CurrentValue = val;
        }

        // Writes title, parameters and every row of the data source to the disk file as a PDF.
        public void Export()
        {
            // Crystal Reports renders the designed layout and queries the tables through their
            // log-on info. Here no database is read, and only what SetDataSource received is
            // written, as plain lines.
            var dest = ExportOptions.DestinationOptions as DiskFileDestinationOptions;
            if (string.IsNullOrEmpty(dest?.DiskFileName)) throw new InvalidOperationException("Export: no disk file name.");
            var lines = new List<string> { title ?? GetType().Name, "" };
            foreach (var f in ParameterFields) lines.Add(f.Name + " = " + Text(f.CurrentValue));
            if (data != null) foreach (DataTable t in data.Tables)
            {
                lines.Add("");
                lines.Add(t.TableName);
                lines.Add(string.Join(" | ", t.Columns.Cast<DataColumn>().Select(c => c.ColumnName)));
                foreach (DataRow row in t.Rows) lines.Add(string.Join(" | ", row.ItemArray.Select(Text)));
            }
            PlainPdf.Write(dest.DiskFileName, lines);
        }

        static string Text(object v) => v is byte[] b ? $"({b.Length} bytes)" : Convert.ToString(v, CultureInfo.CurrentCulture);
    }

    public class ReportClass : ReportDocument
    {
        // The layout is the embedded resource FullResourceName of the report's assembly, when there is one.
        public ReportClass()
        {
            // Crystal's generated report classes load an embedded .rpt. Here the resource is read
            // as the text layout, and when there is none the report stays empty.
            var s = GetType().Assembly.GetManifestResourceStream(FullResourceName ?? "");
            if (s != null) using (var r = new StreamReader(s)) Read(r);
        }

        public virtual string ResourceName { get; set; }
        public virtual bool NewGenerator { get; set; }
        public virtual string FullResourceName { get; set; }
    }

    // A plain PDF: Courier 8 pt text lines (wrapped at 100 characters), 75 lines a page, Latin-1.
    static class PlainPdf
    {
        public static void Write(string path, IEnumerable<string> lines)
        {
            var all = lines.SelectMany(l => Wrap(l ?? "")).ToList();
            var pages = new List<List<string>>();
            for (int i = 0; i < all.Count; i += 75) pages.Add(all.Skip(i).Take(75).ToList());
            var enc = Encoding.GetEncoding(28591);
            var objs = new List<string> { "<< /Type /Catalog /Pages 2 0 R >>", null,
                "<< /Type /Font /Subtype /Type1 /BaseFont /Courier /Encoding /WinAnsiEncoding >>" };
            var kids = new List<string>();
            foreach (var p in pages)
            {
                var sb = new StringBuilder("BT /F1 8 Tf 10 TL 36 806 Td\n");
                foreach (var l in p) sb.Append('(').Append(Escape(l)).Append(") Tj T*\n");
                sb.Append("ET");
                objs.Add($"<< /Length {enc.GetByteCount(sb.ToString())} >>\nstream\n{sb}\nendstream");
                objs.Add($"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents {objs.Count} 0 R >>");
                kids.Add($"{objs.Count} 0 R");
            }
            objs[1] = $"<< /Type /Pages /Kids [{string.Join(" ", kids)}] /Count {kids.Count} >>";
            using (var ms = new MemoryStream())
            {
                void Put(string s) { var b = enc.GetBytes(s); ms.Write(b, 0, b.Length); }
                Put("%PDF-1.4\n");
                var offsets = new List<long>();
                for (int i = 0; i < objs.Count; i++) { offsets.Add(ms.Position); Put($"{i + 1} 0 obj\n{objs[i]}\nendobj\n"); }
                long xref = ms.Position;
                Put($"xref\n0 {objs.Count + 1}\n0000000000 65535 f \n");
                foreach (var o in offsets) Put($"{o:D10} 00000 n \n");
                Put($"trailer\n<< /Size {objs.Count + 1} /Root 1 0 R >>\nstartxref\n{xref}\n%%EOF\n");
                File.WriteAllBytes(path, ms.ToArray());
            }
        }

        static IEnumerable<string> Wrap(string l)
        {
            l = l.Replace("\r", "").Replace("\n", " ");
            do { yield return l.Length > 100 ? l.Substring(0, 100) : l; l = l.Length > 100 ? l.Substring(100) : ""; } while (l.Length > 0);
        }

        static string Escape(string s) => new string(s.Select(c => c > 255 || c < 32 ? '?' : c).ToArray())
            .Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)");
    }
}

// CLS_CFDIMaster, which CLS_ContaNET (016) runs to "download" the SAT's CFDI 3.3 catalogues. There is no
// remote source here: the catalogues ship as a small resource (Resources\CatalogosCfdi33.txt: catalogue, key,
// description) and are loaded into one table per catalogue (Clave, Descripcion), adding the keys that are missing.
using System.IO;
using System.Linq;
using LORVAVEX.MINETRA.CoreFoundation;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer
{
    public class CLS_CFDIMaster
    {
        public void DescargaCatalogosCfdi33()
        {
            var db = new CLS_BaseDataObject();
            string[][] rows;
            using (var s = typeof(CLS_CFDIMaster).Assembly.GetManifestResourceStream("CatalogosCfdi33.txt"))
            using (var r = new StreamReader(s))
                rows = r.ReadToEnd().Split('\n').Select(l => l.TrimEnd('\r').Split('\t')).Where(f => f.Length == 3).ToArray();
            foreach (var cat in rows.GroupBy(f => f[0]))
            {
                db.ExecuteNonQuery(string.Format("IF OBJECT_ID('{0}') IS NULL CREATE TABLE [{0}] (Clave NVARCHAR(10) NOT NULL PRIMARY KEY, Descripcion NVARCHAR(250))", cat.Key));
                foreach (var f in cat)
                    db.ExecuteNonQuery(string.Format("IF NOT EXISTS (SELECT 1 FROM [{0}] WHERE Clave = @Clave) INSERT INTO [{0}] (Clave, Descripcion) VALUES (@Clave, @Descripcion)", cat.Key),
                        new[] { "@Clave", "@Descripcion" }, new object[] { f[1], f[2] });
            }
        }
    }
}

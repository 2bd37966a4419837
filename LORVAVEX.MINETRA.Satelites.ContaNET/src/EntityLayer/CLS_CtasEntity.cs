/*
 * Describes one catalog account: grouping code, account number, description, the account it is a
 * subaccount of, its level and its nature, as one entry of CLS_CatalogoEntity.Ctas.
 */
using System.Xml.Serialization;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_CtasEntity
    {
        public string CodAgrup { get; set; }
        public string NumCta { get; set; }
        public string Desc { get; set; }
        public string SubCtaDe { get; set; }
        public int Nivel { get; set; }
        public string Natur { get; set; }

    }
}

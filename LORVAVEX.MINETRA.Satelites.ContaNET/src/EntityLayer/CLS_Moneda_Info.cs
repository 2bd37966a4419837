/*
 * Pairs a currency code with its name and gives the storage column names; the NUM_DOC key name has
 * no matching property on this class.
 */
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_Moneda_Info
    {
        public class FIeldNames
        {
            public const string Id = "NUM_DOC";
            public const string Codigo = "Codigo";
            public const string Moneda = "Moneda";
        }

        //Propertie
        public string Codigo { get; set; }
        public string Moneda { get; set; }
    }
}

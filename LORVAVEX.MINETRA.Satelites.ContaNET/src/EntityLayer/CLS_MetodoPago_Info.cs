/*
 * Pairs a payment-method key with its description and names their storage columns; Concepto maps
 * to the plural column Conceptos.
 */
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_MetodoPago_Info
    {
        public class FIeldNames
        {
            public const string Id = "NUM_DOC";
            public const string Clave = "Clave";
            public const string Concepto = "Conceptos";
        }

        //Propertie
        public string Clave { get; set; }
        public string Concepto { get; set; }
    }
}

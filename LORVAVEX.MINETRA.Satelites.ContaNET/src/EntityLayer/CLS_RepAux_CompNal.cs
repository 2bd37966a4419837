/*
 * Holds one invoice reference: UUID, total amount, RFC, payment method, currency, exchange rate
 * and the number of the entry it belongs to, with the column names each is stored under.
 */
using System.Xml.Serialization;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_RepAux_CompNal
    {
        public class DataBaseFieldName
        {
            public const string UUID_CFDI = "UUID_CFDI";
            public const string MontoTotal = "CompNalMontoTotal";
            public const string RFC = "CompNalRFC";
            public const string MetPagoAux = "CompNalMetPagoAux";
            public const string Moneda = "CompNalMoneda";
            /// <summary>
            /// This name is CompNalTipoCambio, while CLS_PLZ_CompNal uses CompNalTipCambio for its
            /// exchange rate column.
            /// </summary>
            public const string TipCambio = "CompNalTipoCambio";
            /// <summary>
            /// NumPoliza links the reference back to its entry through the column NumeroPoliza.
            /// </summary>
            public const string NumPoliza = "NumeroPoliza";
        }

        //Propertie
        public string UUID_CFDI { get; set; }
        public decimal MontoTotal { get; set; }
        public string RFC { get; set; }
        public string MetPagoAux { get; set; }
        public string Moneda { get; set; }
        public decimal TipCambio { get; set; }
        public string NumPoliza { get; set; }

    }

}

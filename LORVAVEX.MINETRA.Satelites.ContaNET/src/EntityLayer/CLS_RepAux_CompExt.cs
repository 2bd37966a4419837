/*
 * Holds one foreign invoice reference: its number, the foreign tax id, total amount, payment
 * method, currency and exchange rate, plus the column names it is stored under.
 */
using System.Xml.Serialization;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_RepAux_CompExt
    {
        public class DataBaseFieldName
        {
            public const string NumFactExt = "NumFactExt";
            public const string TaxID = "TaxID";
            /// <summary>
            /// Column names carry the CompExt prefix, keeping them apart from the CompNal and
            /// CompNalOtr names used by the sibling classes.
            /// </summary>
            public const string MontoTotal = "CompExtMontoTotal";
            public const string MetPagoAux = "CompExtMetPagoAux";
            public const string Moneda = "CompExtMoneda";
            public const string TipCamb = "CompExtTipoCambio";
        }

        //Propertie
        public string NumFactExt { get; set; }
        public string TaxID { get; set; }
        public decimal MontoTotal { get; set; }
        public string MetPagoAux { get; set; }
        public string Moneda { get; set; }
        public decimal TipCamb { get; set; }

    }

}

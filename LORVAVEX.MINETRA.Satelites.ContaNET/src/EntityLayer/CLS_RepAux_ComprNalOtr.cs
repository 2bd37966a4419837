/*
 * Holds one document reference identified by CFD_CBB series and folio number, with total amount,
 * RFC, payment method, currency and exchange rate, plus the column names each value is stored
 * under.
 */
using System.Xml.Serialization;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_RepAux_ComprNalOtr
    {
        public class DataBaseFieldName
        {
            public const string CFD_CBB_Serie = "CFD_CBB_Serie";
            public const string CFD_CBB_NumFol = "CFD_CBB_NumFol";
            public const string MontoTotal = "CompNalOtrMontoTotal";
            public const string RFC = "CompNalOtrRFC";
            public const string MetPagoAux = "CompNalOtrMetPagoAux";
            public const string Moneda = "CompNalOtrMoneda";
            /// <summary>
            /// The column here is CompNalOtrTipoCambio, whereas CLS_PLZ_CompNalOtr names its
            /// exchange rate column CompNalOtrTipCamb, so the two classes read that field from
            /// differently named columns.
            /// </summary>
            public const string TipCamb = "CompNalOtrTipoCambio";
        }

        //Propertie
        public string CFD_CBB_Serie { get; set; }
        public string CFD_CBB_NumFol { get; set; }
        public decimal MontoTotal { get; set; }
        public string RFC { get; set; }
        public string MetPagoAux { get; set; }
        public string Moneda { get; set; }
        public decimal TipCamb { get; set; }
    }

}

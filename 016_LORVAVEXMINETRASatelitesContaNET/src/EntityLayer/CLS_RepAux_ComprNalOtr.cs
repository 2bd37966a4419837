/*
 * Holds one record identified by series and folio number, with its total, RFC, payment method,
 * currency and exchange rate. Amount and rate are decimal.
 */
namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer
{
    public class CLS_RepAux_ComprNalOtr
    {
        public string CFD_CBB_Serie { get; set; }
        public string CFD_CBB_NumFol { get; set; }
        public decimal MontoTotal { get; set; }
        public string RFC { get; set; }
        public string MetPagoAux { get; set; }
        public string Moneda { get; set; }
        public decimal TipCamb { get; set; }

        #region DataBaseFieldName

        /// <summary>
        /// All columns except the two series and folio fields carry the CompNalOtr prefix, and
        /// TipCamb maps to CompNalOtrTipoCambio.
        /// </summary>
        public class DataBaseFieldName
        {
            public const string CFD_CBB_Serie = "CFD_CBB_Serie";
            public const string CFD_CBB_NumFol = "CFD_CBB_NumFol";
            public const string MontoTotal = "CompNalOtrMontoTotal";
            public const string RFC = "CompNalOtrRFC";
            public const string MetPagoAux = "CompNalOtrMetPagoAux";
            public const string Moneda = "CompNalOtrMoneda";
            public const string TipCamb = "CompNalOtrTipoCambio";
        }

        #endregion
    }
}

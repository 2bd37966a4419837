/*
 * Holds one record keyed by UUID_CFDI, with its total, RFC, auxiliary payment method, currency,
 * exchange rate and journal number. Amounts and the rate are decimal.
 */
namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer
{
    public class CLS_RepAux_CompNal
    {
        public string UUID_CFDI { get; set; }
        public decimal MontoTotal { get; set; }
        public string RFC { get; set; }
        public string MetPagoAux { get; set; }
        public string Moneda { get; set; }
        public decimal TipCambio { get; set; }
        public string NumPoliza { get; set; }


        #region DataBaseFieldName

        /// <summary>
        /// Every column carries the CompNal prefix except UUID_CFDI and NumeroPoliza, and TipCambio
        /// maps to CompNalTipoCambio.
        /// </summary>
        public class DataBaseFieldName
        {
            public const string UUID_CFDI = "UUID_CFDI";
            public const string MontoTotal = "CompNalMontoTotal";
            public const string RFC = "CompNalRFC";
            public const string MetPagoAux = "CompNalMetPagoAux";
            public const string Moneda = "CompNalMoneda";
            public const string TipCambio = "CompNalTipoCambio";
            public const string NumPoliza = "NumeroPoliza";
        }

        #endregion
    }
}

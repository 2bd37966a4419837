using System.Xml.Serialization;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    /// <summary>
    /// Other domestic receipt attached to a transaction, identified by series and folio number.
    /// </summary>
    public class CLS_PLZ_CompNalOtr
    {
        /// <summary>
        /// Column names use the CompNalOtr prefix, except the CFD_CBB pair, which keep their names.
        /// </summary>
        public class DataBaseFieldName
        {
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string CFD_CBB_Serie = "CFD_CBB_Serie";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string CFD_CBB_NumFol = "CFD_CBB_NumFol";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string RFC = "CompNalOtrRFC";
            /// <summary>
            /// DECIMAL
            /// </summary>
            public const string MontoTotal = "CompNalOtrMontoTotal";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string Moneda = "CompNalOtrMoneda";
            /// <summary>
            /// DOUBLE
            /// </summary>
            public const string TipCamb = "CompNalOtrTipCamb";

        }

        
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string CFD_CBB_Serie { get; set; }
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string CFD_CBB_NumFol { get; set; }
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string RFC { get; set; }
        /// <summary>
        /// DECIMAL
        /// </summary>
        public decimal MontoTotal { get; set; }
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string Moneda { get; set; }
        /// <summary>
        /// DOUBLE
        /// </summary>
        public decimal TipCamb { get; set; }

    }
}

using System;
using System.Xml.Serialization;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    /// <summary>
    /// Domestic CFDI receipt attached to a transaction.
    /// </summary>
    public class CLS_PLZ_CompNal
    {
        /// <summary>
        /// The constant Serie_CFDI has an underscore, but the property is SerieCFDI without one, so
        /// matching by property name does not find it.
        /// </summary>
        public class DataBaseFieldName
        {
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string UUID_CFDI = "UUID_CFDI";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string RFC = "CompNalRFC";
            /// <summary>
            /// DECIMAL
            /// </summary>
            public const string MontoTotal = "CompNalMontoTotal";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string Moneda = "CompNalMoneda";
            /// <summary>
            /// DOUBLE
            /// </summary>
            public const string TipCambio = "CompNalTipCambio";            
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string Serie_CFDI = "Serie_CFDI";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string Folio_CFDI = "Folio_CFDI";
        }


        /// <summary>
        /// VARCHAR
        /// </summary>
        public string UUID_CFDI { get; set; }
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string RFC { get; set; }
        /// <summary>
        /// DECIMAL
        /// </summary>
        public Decimal MontoTotal { get; set; }
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string Moneda { get; set; }
        /// <summary>
        /// DOUBLE
        /// </summary>
        public Decimal TipCambio { get; set; }
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string SerieCFDI { get; set; }
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string Folio_CFDI { get; set; }


    }
}

using System.Xml.Serialization;
using System.Collections.Generic;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{   
    /// <summary>
    /// One account in the account auxiliary report, with its opening and closing balances and the
    /// movements between them.
    /// </summary>
    public class CLS_AuxCts_Cuenta
    {
        /// <summary>
        /// Column names read from the report query; NumCta and DesCta map to NumCuenta and DescCta.
        /// </summary>
        public class DataBaseFieldName
        {
            /// <summary>
            /// varchar
            /// </summary>
            public const string NumCta = "NumCuenta";
            /// <summary>
            /// varchar
            /// </summary>
            public const string DesCta = "DescCta";
            /// <summary>
            /// double
            /// </summary>
            public const string SaldoIni = "SaldoIni";
            /// <summary>
            /// double
            /// </summary>
            public const string SaldoFin = "SaldoFin";
        }
        //Propertie
        /// <summary>
        /// varchar
        /// </summary>
        public string NumCta { get; set; }
        /// <summary>
        /// varchar
        /// </summary>
        public string DesCta { get; set; }
        /// <summary>
        /// double
        /// </summary>
        public double SaldoIni { get; set; }
        /// <summary>
        /// double
        /// </summary>
        public double SaldoFin { get; set; }
        /// <summary>
        /// Movements of this account; virtual, so a derived type may override it.
        /// </summary>
        public virtual List<CLS_AuxCts_DetalleAux> DetalleAux { get; set; }

    }
}

/*
 * Holds one account under CLS_AuxCts_AuxiliarCtas: number, description, opening and closing
 * balances as doubles, and its CLS_AuxCts_DetalleAux movement lines.
 */
using System.Collections.Generic;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer
{
    public class CLS_AuxCts_Cuenta
    {
        public string NumCta { get; set; }
        public string DesCta { get; set; }
        public double SaldoIni { get; set; }
        public double SaldoFin { get; set; }

        public virtual List<CLS_AuxCts_DetalleAux> DetalleAux { get; set; }


        #region DataBaseFieldName

        /// <summary>
        /// NumCta maps to the column NumCuenta and DesCta to DescCta; the balance names match.
        /// </summary>
        public class DataBaseFieldName
        {
            public const string NumCta = "NumCuenta";
            public const string DesCta = "DescCta";
            public const string SaldoIni = "SaldoIni";
            public const string SaldoFin = "SaldoFin";
        }

        #endregion
    }
}

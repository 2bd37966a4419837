/*
 * Holds one dated movement line of an account, with its journal identifier, concept, and debit and
 * credit amounts as doubles.
 */
using System;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer
{
    public class CLS_AuxCts_DetalleAux
    {
        public DateTime Fecha { get; set; }
        public string NumUnIdenPol { get; set; }
        public string Concepto { get; set; }
        public double Debe { get; set; }
        public double Haber { get; set; }

        #region DataBaseFieldName

        /// <summary>
        /// Debe maps to the column Cargos and Haber to Creditos, so queries must use these
        /// constants rather than the property names.
        /// </summary>
        public class DataBaseFieldName
        {
            public const string Fecha = "Fecha";
            public const string NumUnIdenPol = "NumUnIdenPol";
            public const string Concepto = "Concepto";
            public const string Debe = "Cargos";
            public const string Haber = "Creditos";
        }

        #endregion
    }
}

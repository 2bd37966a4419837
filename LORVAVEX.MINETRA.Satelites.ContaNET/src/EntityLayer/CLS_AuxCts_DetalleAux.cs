using System;
using System.Xml.Serialization;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{   
    /// <summary>
    /// One movement line of an account auxiliary.
    /// </summary>
    public class CLS_AuxCts_DetalleAux
    {
        /// <summary>
        /// Debe and Haber are read from the Cargos and Creditos columns, so the property names do
        /// not match the column names.
        /// </summary>
        public class DataBaseFieldName
        {
            /// <summary>
            /// date
            /// </summary>
            public const string Fecha = "Fecha";
            /// <summary>
            /// varchar
            /// </summary>
            public const string NumUnIdenPol = "NumUnIdenPol";
            /// <summary>
            /// varchar
            /// </summary>
            public const string Concepto = "Concepto";
            /// <summary>
            /// double
            /// </summary>
            public const string Debe  = "Cargos";
            /// <summary>
            /// double
            /// </summary>
            public const string Haber = "Creditos";
        }
        //Propertie
        /// <summary>
        /// date
        /// </summary>
        public DateTime Fecha { get; set; }
        /// <summary>
        /// varchar
        /// </summary>
        public string NumUnIdenPol { get; set; }
        /// <summary>
        /// varchar
        /// </summary>
        public string Concepto { get; set; }
        /// <summary>
        /// double
        /// </summary>
        public double Debe { get; set; }
        /// <summary>
        /// double
        /// </summary>
        public double Haber { get; set; }

    }
}

/*
 * Describes one line of an entry: account number and description, concept, debit and credit
 * amounts, and six lists of supporting documents and payment details attached to that line.
 */
using System.Xml.Serialization;
using System.Collections.Generic;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_PLZ_Transaccion
    {
        /// <summary>
        /// Debe maps to the column Cargos and Haber to Creditos; in memory both are decimal values.
        /// </summary>
        public class DataBaseFieldName
        {
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string NumCta = "NumCuenta";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string DesCta = "DescCta";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string Concepto = "ConceptoPartida";
            /// <summary>
            /// DOUBLE
            /// </summary>
            public const string Debe = "Cargos";
            /// <summary>
            /// DOUBLE
            /// </summary>
            public const string Haber = "Creditos";
        }
        //Propertie
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string NumCta { get; set; }
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string DesCta { get; set; }
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string Concepto { get; set; }
        /// <summary>
        /// DOUBLE
        /// </summary>
        public decimal Debe { get; set; }
        /// <summary>
        /// DOUBLE
        /// </summary>
        public decimal Haber { get; set; }
        /// <summary>
        /// Each list holds a separate kind of attachment; none is created by this class, so a list
        /// left unassigned is null rather than empty, and callers must check for null before
        /// iterating.
        /// </summary>
        public List<CLS_PLZ_CompNal> CompNal { get; set; }
        public List<CLS_PLZ_CompNalOtr> CompNalOtr { get; set; }
        public List<CLS_PLZ_CompExt> CompExt { get; set; }
        public List<CLS_PLZ_Cheque> Cheque { get; set; }
        public List<CLS_PLZ_Transferencia> Transferencia { get; set; }
        public List<CLS_PLZ_OtrMetodoPago> OtrMetodoPago { get; set; }

    }
}

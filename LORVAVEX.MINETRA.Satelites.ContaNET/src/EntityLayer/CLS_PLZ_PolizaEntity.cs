using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    /// <summary>
    /// One journal entry with its identifier, date, concept, ERP lookup fields and its
    /// transactions.
    /// </summary>
    public class CLS_PLZ_PolizaEntity
    {
        /// <summary>
        /// The constant NumUnidenPol maps to the column NumUnIdenPol, which differs in case; a
        /// lookup that is case-sensitive must use the column spelling.
        /// </summary>
        public class DataBaseFieldName
        {
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string NumUnidenPol = "NumUnIdenPol";           
            /// <summary>
            /// DATE
            /// </summary>
            public const string Fecha = "Fecha";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string Concepto = "Concepto";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string NumUnIdenParti = "NumUnIdenParti";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string ReferenciaERP = "ReferenciaERP";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string OrigenDocERP = "OrigenDocERP";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string TipoDocERP = "TipoDocERP";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string KeyOriginalERP = "KeyOriginalERP";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string ResultadoERP = "ResultadoERP";
            /// <summary>
            /// VARCHAR
            /// </summary>
            public const string FiltroBusqERP = "FiltroBusqERP";
        }
        //Propertie
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string NumUnidenPol { get; set; }

        /// <summary>
        /// VARCHAR
        /// </summary>
        public string NumUnIdenParti { get; set; }

        /// <summary>
        /// VARCHAR
        /// </summary>
        public string ReferenciaERP { get; set; }

        /// <summary>
        /// VARCHAR
        /// </summary>
        public string OrigenDocERP { get; set; }

        /// <summary>
        /// VARCHAR
        /// </summary>
        public string TipoDocERP { get; set; }

        /// <summary>
        /// DATE
        /// </summary>
        public DateTime Fecha { get; set; }
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string Concepto { get; set; }
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string KeyOriginalERP { get; set; }
        public string ResultadoERP { get; set; }
        /// <summary>
        /// VARCHAR
        /// </summary>
        public string FiltroBusqERP { get; set; }
        /// <summary>
        /// Transactions making up this journal entry.
        /// </summary>
        public List<CLS_PLZ_Transaccion> Transaccion { get; set; }

    }
}

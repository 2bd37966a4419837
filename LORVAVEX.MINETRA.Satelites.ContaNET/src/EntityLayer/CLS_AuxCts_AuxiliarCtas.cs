using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;


namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{   
    /// <summary>
    /// Header of the account auxiliary document: period, taxpayer RFC, request data and seal
    /// fields, with the list of accounts.
    /// </summary>
    public class CLS_AuxCts_AuxiliarCtas
    {
        /// <summary>
        /// Header values are read from columns whose names differ from the properties, for example
        /// Version from VersionDocumentoSAT and Anio from AnioPeriodo.
        /// </summary>
        public class DatabseFieldName
        {
            /// <summary>
            /// varchar
            /// </summary>
            public const string Version = "VersionDocumentoSAT";
            /// <summary>
            /// varchar
            /// </summary>
            public const string RFC = "RFCcontribuyente";
            /// <summary>
            /// varchar
            /// </summary>
            public const string Mes = "MesPeriodo";
            /// <summary>
            /// int
            /// </summary>
            public const string Anio = "AnioPeriodo";
            /// <summary>
            /// varchar
            /// </summary>
            public const string TipoSolicitud = "TipoSolicitud";
            /// <summary>
            /// varchar
            /// </summary>
            public const string NumOrden = "NumOrden";
            /// <summary>
            /// varchar
            /// </summary>
            public const string NumTramite = "NumTramite";
            /// <summary>
            /// varchar
            /// </summary>
            public const string Sello = "Sello";
            /// <summary>
            /// varchar
            /// </summary>
            public const string noCertificado = "noCertificado";
            /// <summary>
            /// varchar
            /// </summary>
            public const string Certificado = "Certificado";
        }
        //Propertie
        /// <summary>
        /// varchar
        /// </summary>
        public string Version { get; set; }
        /// <summary>
        /// varchar
        /// </summary>
        public string RFC { get; set; }
        /// <summary>
        /// varchar
        /// </summary>
        public string Mes { get; set; }
        /// <summary>
        /// int
        /// </summary>
        public int Anio { get; set; }
        /// <summary>
        /// varchar
        /// </summary>
        public string TipoSolicitud { get; set; }
        /// <summary>
        /// varchar
        /// </summary>
        public string NumOrden { get; set; }
        /// <summary>
        /// varchar
        /// </summary>
        public string NumTramite { get; set; }
        /// <summary>
        /// varchar
        /// </summary>
        public string Sello { get; set; }
        /// <summary>
        /// varchar
        /// </summary>
        public string noCertificado { get; set; }
        /// <summary>
        /// varchar
        /// </summary>
        public string Certificado { get; set; }
        /// <summary>
        /// Accounts making up the report; each carries its own movement list.
        /// </summary>
        public virtual List<CLS_AuxCts_Cuenta> Cuenta { get; set; }
    }
}

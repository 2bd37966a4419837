/*
 * Carries a report header for one RFC and period, with request type, order and procedure numbers,
 * seal, certificate number and certificate, and the list of CLS_RepAux_DetAuxFol entries under it.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_RepAux_RepAuxFol
    {
        public class DataBaseFieldName
        {
            /// <summary>
            /// These are the same ten column names as in CLS_PLZ_PolizasEntity; Version is stored
            /// as VersionDocumentoSAT, and Mes and Anio as MesPeriodo and AnioPeriodo.
            /// </summary>
            public const string Version = "VersionDocumentoSAT";
            public const string RFC = "RFCcontribuyente";
            public const string Mes = "MesPeriodo";
            public const string Anio = "AnioPeriodo";
            public const string TipoSolicitud = "TipoSolicitud";
            public const string NumOrden = "NumOrden";
            public const string NumTramite = "NumTramite";
            public const string Sello = "Sello";
            public const string noCertificado = "noCertificado";
            public const string Certificado = "Certificado";
        }

        //Propertie
        public string Version { get; set; }
        public string RFC { get; set; }
        public string Mes { get; set; }
        /// <summary>
        /// Mes is held as text while Anio is an int.
        /// </summary>
        public int Anio { get; set; }
        public string TipoSolicitud { get; set; }
        public string NumOrden { get; set; }
        public string NumTramite { get; set; }
        public string Sello { get; set; }
        public string noCertificado { get; set; }
        public string Certificado { get; set; }

        /// <summary>
        /// DetAuxFol is not initialised here; it stays null until assigned.
        /// </summary>
        public List<CLS_RepAux_DetAuxFol> DetAuxFol { get; set; }
    }

}

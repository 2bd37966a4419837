/*
 * Carries a report header for one RFC and period, with request type, order and procedure numbers,
 * seal, certificate number, certificate and original string, and the list of CLS_PLZ_PolizaEntity
 * items it holds.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_PLZ_PolizasEntity
    {
        public class DataBaseFieldName
        {
            /// <summary>
            /// These ten column names match those of CLS_RepAux_RepAuxFol and
            /// CLS_AuxCts_AuxiliarCtas, so all three headers use one column layout.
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
        public int Anio { get; set; }
        public string TipoSolicitud { get; set; }
        public string NumOrden { get; set; }
        public string NumTramite { get; set; }
        public string Sello { get; set; }
        public string noCertificado { get; set; }
        public string Certificado { get; set; }
        /// <summary>
        /// CadenaOriginal has no entry in DataBaseFieldName, so it is not among the named stored
        /// fields.
        /// </summary>
        public string CadenaOriginal { get; set; }
        public List<CLS_PLZ_PolizaEntity> Poliza { get; set; }

    }
}

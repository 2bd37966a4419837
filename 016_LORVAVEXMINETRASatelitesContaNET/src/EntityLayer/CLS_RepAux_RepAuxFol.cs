/*
 * Holds the header of a folio report and its CLS_RepAux_DetAuxFol entries. The header fields and
 * their column names are the same as in CLS_AuxCts_AuxiliarCtas, but here the constants class is
 * spelled DataBaseFieldName.
 */
using System.Collections.Generic;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer
{
    public class CLS_RepAux_RepAuxFol
    {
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
        /// DetAuxFol is not initialized here, so it is null until a caller assigns it.
        /// </summary>
        public List<CLS_RepAux_DetAuxFol> DetAuxFol { get; set; }

        #region DataBaseFieldName

        /// <summary>
        /// Version maps to VersionDocumentoSAT, RFC to RFCcontribuyente, and Mes and Anio to
        /// MesPeriodo and AnioPeriodo; the other constants match their property names.
        /// </summary>
        public class DataBaseFieldName
        {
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

        #endregion
    }
}

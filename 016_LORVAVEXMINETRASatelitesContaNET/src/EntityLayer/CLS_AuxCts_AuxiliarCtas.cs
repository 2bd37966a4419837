/*
 * Holds the header fields of an account report (version, taxpayer RFC, period month and year,
 * request type, order and procedure numbers, seal, certificate number and certificate) and the
 * list of CLS_AuxCts_Cuenta accounts under it. The nested constants give the database column each
 * header property is read from or written to.
 */
using System;
using System.Collections.Generic;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer
{
    public class CLS_AuxCts_AuxiliarCtas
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
        /// Cuenta is not initialized here, so it stays null until a caller assigns a list.
        /// </summary>
        public virtual List<CLS_AuxCts_Cuenta> Cuenta { get; set; }

        #region DataBaseFieldName

        /// <summary>
        /// Version maps to VersionDocumentoSAT, RFC to RFCcontribuyente, and Mes and Anio to
        /// MesPeriodo and AnioPeriodo; the other constants match their property names.
        /// </summary>
        public class DatabseFieldName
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

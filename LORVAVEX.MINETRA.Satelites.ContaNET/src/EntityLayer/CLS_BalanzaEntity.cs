/*
 * Carries the header of a balance report for one RFC and period, with send type, modification
 * date, seal, certificate number, certificate and original string, plus the list of per-account
 * balance rows in BCECtas.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_BalanzaEntity
    {
        /// <summary>
        /// Backing field for Version; the property adds no logic, so reads and writes pass straight
        /// through to it.
        /// </summary>
        string m_Version;

        public string Version
        {
            get { return m_Version; }
            set { m_Version = value; }
        }
        public string RFC { get; set; }
        public string Mes { get; set; }
        public int Ano { get; set; }
        public string TipoEnvio { get; set; }
        public DateTime FechaModBal { get; set; }
        public string Sello { get; set; }
        public string noCertificado { get; set; }
        public string Certificado { get; set; }
        public string CadenaOriginal { get; set; }
        public List<CLS_BCECuentasEntity> BCECtas { get; set; }
    }
}

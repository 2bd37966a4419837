/*
 * Carries the header of an account catalog for one RFC and period, with seal, certificate number,
 * certificate and original string, and the list of CLS_CtasEntity accounts it contains.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_CatalogoEntity
    {
        /// <summary>
        /// Backing field behind Version; the property reads and writes it directly.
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
        public string Sello { get; set; }
        public string noCertificado { get; set; }
        public string Certificado { get; set; }
        public string CadenaOriginal { get; set; }
        public List<CLS_CtasEntity> Ctas { get; set; }
    }
}

/*
 * Groups one entry, keyed by NumUnIdenPol and dated by Fecha, with its CompNal, ComprNalOtr and
 * CompExt reference lists.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_RepAux_DetAuxFol
    {
        public class DataBaseFieldName
        {
            public const string NumUnIdenPol = "NumUnIdenPol";
            public const string Fecha = "Fecha";
        }

        //Propertie
        public string NumUnIdenPol { get; set; }
        public DateTime Fecha { get; set; }
        /// <summary>
        /// The three lists are never created here, so an entry with no references of one kind has
        /// null for that list unless a caller assigns one.
        /// </summary>
        public List<CLS_RepAux_CompNal> CompNal { get; set; }
        public List<CLS_RepAux_ComprNalOtr> ComprNalOtr { get; set; }
        public List<CLS_RepAux_CompExt> CompExt { get; set; }

    }

}

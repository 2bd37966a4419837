/*
 * Groups, for one journal identifier and date, the CompNal, ComprNalOtr and CompExt record lists
 * attached to it.
 */
using System;
using System.Collections.Generic;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer
{
    public class CLS_RepAux_DetAuxFol
    {
        public string NumUnIdenPol { get; set; }
        public DateTime Fecha { get; set; }

        /// <summary>
        /// None of the three lists is initialized, so each is null until assigned.
        /// </summary>
        public List<CLS_RepAux_CompNal> CompNal { get; set; }
        public List<CLS_RepAux_ComprNalOtr> ComprNalOtr { get; set; }
        public List<CLS_RepAux_CompExt> CompExt { get; set; }


        #region DataBaseFieldName

        /// <summary>
        /// Only the two scalar fields have column constants.
        /// </summary>
        public class DataBaseFieldName
        {
            public const string NumUnIdenPol = "NumUnIdenPol";
            public const string Fecha = "Fecha";
        }

        #endregion
    }
}

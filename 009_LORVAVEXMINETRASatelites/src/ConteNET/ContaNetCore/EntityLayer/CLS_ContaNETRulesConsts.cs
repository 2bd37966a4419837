using System;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{

    /// <summary>Enum de procesos de importación de pólizas</summary>
    public enum ENUM_ImportProcess  : int
    {

        /// <summary>
        /// Underlying values are explicit ints, so they can be stored or compared as numbers;
        /// renumbering changes stored meanings.
        /// </summary>
        Default = 0, //Opcion por default
        Convex = 1,
        DorlaTix = 2,
        BradeVik=3
    }
    public enum ENUM_Version :int {  
        /// <summary>
        /// Zero-based, so the value is not the version number itself.
        /// </summary>
        Version_1_1=0,
        Version_1_3=1}

}

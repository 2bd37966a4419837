namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    /// <summary>
    /// Enumeración de version del Modelo SAT
    /// </summary>
    public enum ENUM_Version
    {
        
        Version_1_1,
        Version_1_3,
        Version10 = Version_1_1, Version11 = Version_1_1, Version13 = Version_1_3 // names Sinf's forms use
    }

    /// <summary>
    /// Enumeración de proceso de importación
    /// </summary>
    public enum ENUM_ImportProcess
    {
        /// <summary>
        /// Import process variants; names are taken as they stand.
        /// </summary>
        Default, Convex, DorlaTix, BradeVik
    }
}

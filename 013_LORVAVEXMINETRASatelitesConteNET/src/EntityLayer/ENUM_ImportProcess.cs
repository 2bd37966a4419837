/*
 * Defines numeric import process codes and a two-value version selector.
 */
namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public enum ENUM_ImportProcess
    {
        Default = 0,
        Convex = 1,
        DorlaTix = 2,
        BradeVik = 3
    }

    public enum ENUM_Version
    {
        /// <summary>
        /// With no explicit values, Version_1_1 is 0 and Version_1_3 is 1.
        /// </summary>
        Version_1_1,
        Version_1_3
    }
}

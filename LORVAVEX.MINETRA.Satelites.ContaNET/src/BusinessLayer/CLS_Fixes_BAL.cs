/*
 * Passes two maintenance operations, a menu-option update and a column-length update, straight
 * through to a data-layer object, adding no checks or logic of its own.
 */
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer
{
    public class CLS_Fixes_BAL
    {
        /// <summary>
        /// Created once in the constructor and shared by both forwarding methods.
        /// </summary>
        private CLS_Fixes_DAL fixesDAL;

        public CLS_Fixes_BAL()
        {
            fixesDAL = new CLS_Fixes_DAL();
        }

        public void MenuOptionFixes(string defaultWinFormsDLL, string assemblyName)
        {
            fixesDAL.MenuOptionFixes(defaultWinFormsDLL, assemblyName);
        }

        public void FixColumnsLength()
        {
            fixesDAL.FixColumnsLength();
        }
    }
}

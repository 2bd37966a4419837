/*
 * Holds the eMetodoPago book name and a connection string taken from GLOBAL.CONFIG, or an empty
 * string when none is configured; the class defines no query methods.
 */
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA.DataAccess;
using System;
using System.Data.SqlClient;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    public class CLS_MetodoPago_DAL
    {
        public const string BookName = "eMetodoPago";
        public string ConnectionString { get; set; }
        public CLS_MetodoPago_DAL() 
        {
            ConnectionString = (PROCNASA.GLOBAL.CONFIG != null && !String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString)) ? PROCNASA.GLOBAL.CONFIG.SystemConnectionString : "";
        }
    }
}

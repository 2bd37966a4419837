/*
 * Reads historical invoices that have not yet been booked from the system database, using one
 * procedure for a paged monthly detail list and another for a yearly summary. Both calls go
 * through ObtenerTabla, which builds the parameter set, decides which optional parameters to send
 * and converts the caller's page number. The detail rows are then post-processed to fill
 * month-name columns.
 */
using System;
using System.Collections;
using System.Data;
using LORVAVEX.PROCNASA.DataAccess;
using static LORVAVEX.PROCNASA.GLOBAL;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects;
using System.Data.SqlClient;
using System.Security.Policy;
using LORVAVEX.PROCNASA.Language;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer
{
    /// <summary>
    /// CLASE:              CLS_FacturasNoContabilizadasDAL
    /// DESCRIPCIÓN:        Clase encargada del acceso a datos de las facturas no contabilizadas.
    /// </summary>
    class CLS_FacturasNoContabilizadasDAL
    {
        public DataTable ObtenerFacturasNoContabilizadas(int anio, int mes, bool porFechaTimbrado, string origen, int registrosxPagina, int numeroPagina)
        {
            try
            {
                string SP_AuditaNet_GetFacturasNoContabilizadas_Detalles = "SP_Historico_Facturas_NoContabilizadas_Detalles";
                // filtrarxMes is true, so @MES is sent together with the paging parameters.
                DataTable _dt = ObtenerTabla(SP_AuditaNet_GetFacturasNoContabilizadas_Detalles, anio, mes, porFechaTimbrado, origen, registrosxPagina, numeroPagina, true);
                if (_dt != null && _dt.Columns.Count > 0)
                {
                    foreach (DataRow dr in _dt.Rows)
                    {
                        // "MMMM" formats the month name in the current thread culture and the
                        // result is upper-cased. For example, a March date under a Spanish culture
                        // gives "MARZO". The table must contain these columns, and a DBNull date
                        // makes Convert.ToDateTime throw.
                        dr["MESTIMBRADO"] = Convert.ToDateTime(dr["FECHATIMBRADO"]).ToString("MMMM").ToUpper();
                        dr["MESFACTURACION"] = Convert.ToDateTime(dr["FECHAFACTURACION"]).ToString("MMMM").ToUpper();
                    }
                }
                return _dt;
            }
            catch (Exception ex)
            {
                throw new Exception("ObtenerContadorFacturasNoContabilizadas: " + ex.Message);
            }
        }

        public DataTable ObtenerContadorFacturasNoContabilizadas(int anio, bool porFechaTimbrado, string origen)
        {
            try
            {
                string SP_AuditaNet_GetFacturasNoContabilizadas_Resumen = "SP_Historico_Facturas_NoContabilizadas_Resumen";
                // Passing mes 0, paging 0 and filtrarxMes false means that none of @MES,
                // @REGISTROS and @PAGINA is sent.
                DataTable resultado = ObtenerTabla(SP_AuditaNet_GetFacturasNoContabilizadas_Resumen, anio, 0, porFechaTimbrado, origen, 0, 0, false);
                return resultado;
            }
            catch (Exception ex)
            {
                throw new Exception("ObtenerResumenFacturasNoContabilizadas: " + ex.Message);
            }
        }
        public DataTable ObtenerTabla(string StoreProcedure, int anio, int mes, bool porFechaTimbrado, string origen, int registrosxPagina, int numeroPagina, bool filtrarxMes)
        {
            try
            {
                Hashtable parametros = new Hashtable();
                parametros.Add("@ANIO", anio);

                // The bool is sent as the integer 1 for the stamping date and 0 otherwise.
                int tipoFecha = porFechaTimbrado ? 1 : 0;
                parametros.Add("@TIPOFECHA", tipoFecha);
                parametros.Add("@ORIGEN", origen);

                if (filtrarxMes)
                {
                    parametros.Add("@MES", mes);
                }

                // The paging parameters are added only when registrosxPagina is positive. A
                // positive page number is converted from 1-based to 0-based, so page 3 becomes
                // @PAGINA 2, while 0 or a negative value is sent unchanged.
                if (registrosxPagina > 0)
                {
                    parametros.Add("@REGISTROS", registrosxPagina);

                    if (numeroPagina > 0)
                    {
                        numeroPagina = numeroPagina - 1;

                    }
                    parametros.Add("@PAGINA", numeroPagina);
                }

                // The connection always comes from CONFIG.SystemConnectionString, never from a
                // caller argument.
                return SqlHelper.GetTableFromStoredProcedure(StoreProcedure, parametros, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, 900);
            }
            catch (Exception ex)
            {
                throw new Exception("ObtenerTabla: " + ex.Message);
            }
        }
    }
}

/*
 * Reads accounting entries and invoices through stored procedures. A missing procedure can be
 * created from script text held in the project resources, and when the procedure is still absent
 * the script itself is run as plain SQL. GetDtFacturasAuditaNET works against a connection string
 * the caller passes in, while the other methods use the system connection string from global
 * configuration. AsignarUUID writes UUID_CFDI values into the header table of the
 * ContaNET_NewPolizasSAT book, and ObtenerTablas returns the eight tables of one procedure or
 * script.
 */
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.Properties;
using LORVAVEX.PROCNASA.DataAccess;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer
{
    /// <summary>
    /// Field initializers run on every construction, so any exception from the configuration read
    /// or the header-table lookup surfaces from the constructor.
    /// </summary>
    public class CLS_AccesoPolizasFacturas_DAL
    {
        private string connectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString;
        /// <summary>
        /// Header table of the same book that CLS_ContabilidadPolizasSATDAL loads; AsignarUUID
        /// splices it into its UPDATE text.
        /// </summary>
        private string BookTable = new CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA().GetHeaderTableName(CLS_ContabilidadPolizasSATDAL.BookName);
        private string HeaderTableName = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName("gMaestraSAT");
        /// <summary>
        /// Runs SP_ContaNet_GetPolizas when it exists and otherwise runs the same resource script
        /// as plain SQL, so callers get the result either way; this method never creates the
        /// procedure, CreateSP_ContaNet_GetPolizas does.
        /// </summary>
        public DataTable GetDtPolizas()
        {
            try
            {
                if (SqlHelper.StoreProcedureExists("SP_ContaNet_GetPolizas"))
                {
                    return SqlHelper.GetTableFromStoredProcedure("SP_ContaNet_GetPolizas", PROCNASA.GLOBAL.CONFIG.SystemConnectionString, 900);
                }
                else
                {
                    var querys = new StringBuilder();
                    querys.AppendLine(Resources.ContaNet_GetPolizas);
                    return SqlHelper.ExecuteDatatable(querys.ToString(), PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("GetDtPolizas: " + ex.Message);
            }
        }
        /// <summary>
        /// The existence check, the creation and the query all go to the connection string passed
        /// in. A missing procedure is first created from the resource script. Creation errors are
        /// ignored, and the second existence check then decides between calling the procedure and
        /// running the script directly.
        /// </summary>
        public DataTable GetDtFacturasAuditaNET(string ConexionAuditaNet)
        {
            try
            {
                if (!SqlHelper.StoreProcedureExists("SP_AuditaNet_GetFacturas", ConexionAuditaNet))
                {
                    try
                    {
                        // The resource script becomes the procedure body between BEGIN and END,
                        // and SET NOCOUNT ON stops row-count messages from being returned.
                        StringBuilder store_procedure = new StringBuilder();
                        store_procedure.AppendLine("CREATE PROCEDURE [dbo].[SP_AuditaNet_GetFacturas]");
                        store_procedure.AppendLine("AS");
                        store_procedure.AppendLine("BEGIN");
                        store_procedure.AppendLine("SET NOCOUNT ON;");
                        store_procedure.AppendLine(Resources.AuditaNet_GetFacturas);
                        store_procedure.AppendLine("END");
                        SqlHelper.ExecuteNonQuery(store_procedure.ToString(), ConexionAuditaNet);
                    }
                    catch { }
                }
                // Checked again because the creation above may have failed without an error
                // reaching the caller.
                if (SqlHelper.StoreProcedureExists("SP_AuditaNet_GetFacturas", ConexionAuditaNet))
                {
                    return SqlHelper.GetTableFromStoredProcedure("SP_AuditaNet_GetFacturas", ConexionAuditaNet, 900);
                }
                else
                {
                    var querys = new StringBuilder();
                    querys.AppendLine(Resources.AuditaNet_GetFacturas);
                    return SqlHelper.ExecuteDatatable(querys.ToString(), ConexionAuditaNet);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("GetDtFacturasAuditaNET: " + ex.Message);
            }
        }
        /// <summary>
        /// Creates the procedure on the system connection when it is missing. Creation errors are
        /// swallowed, so the outer catch reports only failures of the existence check.
        /// </summary>
        public void CreateSP_ContaNet_GetPolizas()
        {
            try
            {
                if (!SqlHelper.StoreProcedureExists("SP_ContaNet_GetPolizas"))
                { //No existe y trata de crearlo
                    try
                    {
                        StringBuilder store_procedure = new StringBuilder();
                        store_procedure.AppendLine("CREATE PROCEDURE [dbo].[SP_ContaNet_GetPolizas]");
                        store_procedure.AppendLine("AS");
                        store_procedure.AppendLine("BEGIN");
                        store_procedure.AppendLine("SET NOCOUNT ON;");
                        store_procedure.AppendLine(Resources.ContaNet_GetPolizas);
                        store_procedure.AppendLine("END");
                        SqlHelper.ExecuteNonQuery(store_procedure.ToString(), PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
                    }
                    catch { }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("ExistProcedureContaNET_Auditoria: " + ex.Message);
            }
        }
        /// <summary>
        /// Same pattern for SP_ContaNET_Get_Polizas_Facturas, the procedure that ObtenerTablas
        /// prefers.
        /// </summary>
        public void CreateSP_ContaNET_Get_Polizas_Facturas()
        {
            try
            {
                if (!SqlHelper.StoreProcedureExists("SP_ContaNET_Get_Polizas_Facturas"))
                { //No existe y trata de crearlo
                    try
                    {
                        StringBuilder store_procedure = new StringBuilder();
                        store_procedure.AppendLine("CREATE PROCEDURE [dbo].[SP_ContaNET_Get_Polizas_Facturas]");
                        store_procedure.AppendLine("AS");
                        store_procedure.AppendLine("BEGIN");
                        store_procedure.AppendLine("SET NOCOUNT ON;");
                        store_procedure.AppendLine(Resources.ContaNET_Get_Polizas_Facturas);
                        store_procedure.AppendLine("END");
                        SqlHelper.ExecuteNonQuery(store_procedure.ToString(), PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
                    }
                    catch { }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("ExistProcedureContaNET_Auditoria: " + ex.Message);
            }
        }
        /// <summary>
        /// Sets UUID_CFDI to Item1 for the header row whose NUM_DOC is each key, all in one
        /// transaction. Any failure rolls back every update, writes the message to the console and
        /// returns false. Otherwise it returns true, including for an empty dictionary. A key with
        /// no matching row updates nothing and is not treated as an error.
        /// </summary>
        public bool AsignarUUID(Dictionary<int, Tuple<string,int>> polizasAActualizar)
        {
            using (var connection = new SqlConnection(PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
            {
                connection.Open();
                using (var transaction = connection.BeginTransaction())
                {
                    using (var adapter = new SqlDataAdapter())
                    {
                        try
                        {
                            foreach (KeyValuePair<int, Tuple<string, int>> item in polizasAActualizar)
                            {
                                int polizaNUM_DOC = item.Key;
                                string NUM_DOCPadreUUID = item.Value.Item1;
                                int Folio = item.Value.Item2;

                                // The values go in as parameters; only the table name is part of
                                // the SQL text.
                                var updateCmd = new SqlCommand("UPDATE " + BookTable + " SET UUID_CFDI = @NuevoUUID WHERE NUM_DOC = @PolizaId", connection, transaction);
                                updateCmd.Parameters.AddWithValue("@NuevoUUID", NUM_DOCPadreUUID);
                                updateCmd.Parameters.AddWithValue("@PolizaId", polizaNUM_DOC);

                                updateCmd.ExecuteNonQuery();
                            }

                            transaction.Commit();
                            return true;
                        }
                        catch (Exception ex)
                        {
                            transaction.Rollback();
                            Console.WriteLine("AsignarUUID: " + ex.Message);
                            return false;
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Fills a DataSet from SP_ContaNET_Get_Polizas_Facturas if it exists, otherwise from the
        /// resource script run as text. Its first eight result sets are mapped by position to the
        /// returned object. Fewer than eight result sets throws IndexOutOfRangeException, reported
        /// with the "ObtenerTablas:" prefix.
        /// </summary>
        public CLS_PolizasvsFacturas_Info ObtenerTablas()
        {
            try
            {
                if (SqlHelper.StoreProcedureExists("SP_ContaNET_Get_Polizas_Facturas"))
                {
                    DataSet dataSet = new DataSet();
                    using (SqlConnection connection = new SqlConnection(connectionString))
                    {
                        connection.Open();
                        using (SqlCommand command = new SqlCommand("SP_ContaNET_Get_Polizas_Facturas", connection))
                        {
                            // Makes the command text a procedure name rather than a SQL batch.
                            command.CommandType = CommandType.StoredProcedure;
                            SqlDataAdapter adapter = new SqlDataAdapter(command);
                            adapter.Fill(dataSet);
                        }
                    }
                    // Each property takes the result set at a fixed position, so the order of the
                    // procedure's SELECTs must match this mapping.
                    return new CLS_PolizasvsFacturas_Info
                    {
                        Facturas = dataSet.Tables[0],
                        PolizasContaNET = dataSet.Tables[1],
                        PolizavsFactura = dataSet.Tables[2],
                        FacturavsPoliza = dataSet.Tables[3],
                        PolizasvsFacturas = dataSet.Tables[4],
                        FacturasvsPolizas = dataSet.Tables[5],
                        PolizasvsFacturas100 = dataSet.Tables[6],
                        PolizassinFacturas = dataSet.Tables[7],
                    };
                } 
                else
                {
                    // Without the procedure, the same script runs as one text batch, and its
                    // result sets must come back in the same order.
                    var querys = new StringBuilder();
                    querys.AppendLine(Resources.ContaNET_Get_Polizas_Facturas);
                    using (SqlConnection connection = new SqlConnection(connectionString))
                    {
                        connection.Open();
                        using (SqlCommand command = new SqlCommand(querys.ToString(), connection))
                        {
                            SqlDataAdapter adapter = new SqlDataAdapter(command);
                            DataSet dataSet = new DataSet();
                            adapter.Fill(dataSet);
                            return new CLS_PolizasvsFacturas_Info
                            {
                                Facturas = dataSet.Tables[0],
                                PolizasContaNET = dataSet.Tables[1],
                                PolizavsFactura = dataSet.Tables[2],
                                FacturavsPoliza = dataSet.Tables[3],
                                PolizasvsFacturas = dataSet.Tables[4],
                                FacturasvsPolizas = dataSet.Tables[5],
                                PolizasvsFacturas100 = dataSet.Tables[6],
                                PolizassinFacturas = dataSet.Tables[7],
                            };
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("ObtenerTablas: " + ex.Message);
            }
        }
    }
}

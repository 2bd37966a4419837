/*
 * Bulk-loads pólizas into the internal table of the ContaNET_NewPolizasSAT book and numbers them.
 * Both fields are set when the object is constructed, and resolving the table name queries the
 * master through CLS_MAESTRA. GetRecordCount counts the rows of a period that have positive
 * NUM_DOC values. ValidateData flips the sign of NUM_DOC for a period. Insert bulk-copies the
 * rows, gives consecutive NUM_DOC values to rows that have none, and writes the highest number
 * back as the block's current folio.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using static LORVAVEX.PROCNASA.GLOBAL;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.View;
using LORVAVEX.PROCNASA.DataAccess;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer
{
    public class CLS_Import_Bulk_DAL
    {
        /// <summary>
        /// Cadena de Conexión
        /// </summary>
        private string connectionString = CONFIG.SystemConnectionString;

        /// <summary>
        /// The table name is resolved once per instance and then formatted directly into every
        /// query in the class.
        /// </summary>
        private string BookTable = new CLS_MAESTRA().GetHeaderTableName("ContaNET_NewPolizasSAT");

        public int GetRecordCount(int mes, int anio)
        {
            try
            {
                int _num_doc = 0;
                using (SqlConnection connection = new SqlConnection(connectionString))
                {
                    connection.Open();

                    // Only rows with NUM_DOC > 0 are counted, so rows negated by ValidateData and
                    // rows with NULL are left out. An empty period gives 0.
                    using (SqlCommand command = new SqlCommand(string.Format("SELECT COUNT(*) FROM {0} WHERE NUM_DOC > 0 AND MESPERIODO = '{1}' AND ANIOPERIODO ='{2}'", BookTable, mes, anio), connection))
                    {
                        object result = command.ExecuteScalar();
                        int _result = 0;
                        if (result != null && int.TryParse(result.ToString(), out _result))
                        {
                            _num_doc = _result;
                        }
                    }
                }

                return _num_doc;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public void ValidateData(int mes, int anio)
        {
            try
            {
                using (SqlConnection connection = new SqlConnection(connectionString))
                {
                    connection.Open();

                    // Multiplying by -1 toggles the sign: 5 becomes -5, and a second call turns it
                    // back into 5. NULL values stay NULL.
                    using (SqlCommand command = new SqlCommand(string.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * -1 WHERE MESPERIODO = '{1}' AND ANIOPERIODO ='{2}'", BookTable, mes, anio), connection))
                    {
                        command.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public void Insert(DataTable table)
        {
            try
            {
                using (SqlConnection connection = new SqlConnection(connectionString))
                {
                    connection.Open();

                    //Insercion
                    using (SqlBulkCopy bulkCopy = new SqlBulkCopy(connection))
                    {

                        // No column mappings are set, so SqlBulkCopy matches columns by position,
                        // and the DataTable's column order must follow the table's.
                        bulkCopy.DestinationTableName = BookTable;

                        bulkCopy.WriteToServer(table);

                    }

                    //Conseguir la ultima poliza del libro interno de contaNet
                    int _numDoc = 0;
                    // This reads the current folio of the active block. When no row matches, the
                    // batch returns 0, and TryParse also leaves 0 when the result is null.
                    int.TryParse(SqlHelper.ExecuteScalar("DECLARE @FOL_ACT INT = 0 SELECT TOP 1 @FOL_ACT  = FOL_ACT FROM DBCONF_BLOQ WHERE DES_BLOQ = 'ContaNET_NewPolizasSAT' AND ESTATUS = 'A' SELECT @FOL_ACT", connectionString)?.ToString(), out _numDoc);

                    //Consultar el la cve_bloq del libro interno de ContaNET.
                    int _cveBloq = 0;
                    int.TryParse(SqlHelper.ExecuteScalar("SELECT TOP 1 CVE_BLOQ FROM DBCONF_BLOQ WHERE DES_BLOQ = 'ContaNET_NewPolizasSAT' AND ESTATUS = 'A'", connectionString)?.ToString(), out _cveBloq);

                    //Campo Usuario del libro
                    string _usuario = gUsuario.Login;

                    //Actualizar el NUM_DOC de las polizas en el libro SAT_POLIZAS_PADRON.                    
                    if (_numDoc > 0 || _cveBloq > 0)
                    {
                        // The SET @NUM_DOC = NUM_DOC = @NUM_DOC + 1 form carries the running value
                        // from row to row. With a folio of 40 and three new rows, those rows get
                        // 41, 42 and 43. The login's quotes are doubled before it is embedded.
                        SqlHelper.ExecuteNonQuery(string.Format("DECLARE @NUM_DOC NUMERIC; SET @NUM_DOC = {0} ", _numDoc) +
                            string.Format("UPDATE {0} SET @NUM_DOC = NUM_DOC = @NUM_DOC + 1, USUARIO = '{1}', CVE_BLOQ = {2} WHERE NUM_DOC IS NULL", BookTable, (_usuario ?? string.Empty).Replace("'", "''"), _cveBloq), connectionString);

                        // The folio is re-read as the largest absolute NUM_DOC. Negated rows
                        // therefore count too, so with rows -50 and 43 the result is 50.
                        int.TryParse(SqlHelper.ExecuteScalar("DECLARE @NUM_DOC INT SELECT TOP 1 @NUM_DOC = MAX(ABS(NUM_DOC)) FROM " + BookTable + " SELECT @NUM_DOC", connectionString)?.ToString(), out _numDoc);
                    }

                    // This update runs unconditionally. When neither lookup found anything, it
                    // writes folio 0 to CVE_BLOQ 0.
                    SqlHelper.ExecuteNonQuery(string.Format("UPDATE DBCONF_BLOQ SET FOL_ACT = {0} WHERE CVE_BLOQ = {1}", _numDoc, _cveBloq), connectionString);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}

/*
 * Loads invoices from the audit database and pólizas from the current project's database, either
 * for a year and month or for a list of UUIDs. Each load first checks whether its stored procedure
 * exists. If it does, the procedure is called with parameters. If not, the same query body from
 * the resources runs as an ad hoc batch, preceded by DECLARE/SET lines that recreate the
 * procedure's parameters as local variables. The invoice loads try to create their procedure
 * themselves, while the póliza procedures are created only by the two CreateSP_ methods. The UUID
 * lookups depend on the ParametroTableType table type, which CreateVariableTypeTable creates and
 * which must exist before any procedure or batch declares @Tabla.
 */
using System;
using System.Collections;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.DataAccess;
using LORVAVEX.PROCNASA.Language;
using LORVAVEX.MINETRA.CoreFoundation.View;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer
{
    /// <summary>
    /// CLASE:          CLS_CargarFacturas_DAL
    /// DESCRIPCIÓN:    Métodos generales de la Capa de Acceso a Datos
    /// </summary>
    public class CLS_CargarFacturas_DAL
    {
        /// <summary>
        /// Metodo general para cargar todas las factura de un periodo
        /// </summary>
        /// <param name="anio"></param>
        /// <param name="mes"></param>
        /// <returns></returns>
        public DataTable CargardtFacturas(int anio, int mes, Boolean porFechaTimbrado, string _origen, string ConexionAuditaNet)
        {
            try
            {
                // When the procedure is missing, its CREATE text is assembled from a header that
                // declares @ANIO, @MES, @PORFECHATIMBRADO and @ORIGEN, followed by the resource
                // body, so the body reads the same names that the inline fallback declares.
                if (!SqlHelper.StoreProcedureExists("SP_AuditaNet_GetFacturasAnioMes", ConexionAuditaNet))
                {
                    // Any failure while creating the procedure is swallowed here, and the second
                    // existence check below decides which path runs.
                    try
                    {
                        StringBuilder sbCreateSP = new StringBuilder();
                        sbCreateSP.AppendLine("CREATE PROCEDURE [dbo].[SP_AuditaNet_GetFacturasAnioMes]");
                        sbCreateSP.AppendLine("@ANIO INT,");
                        sbCreateSP.AppendLine("@MES INT,");
                        sbCreateSP.AppendLine("@PORFECHATIMBRADO BIT,");
                        sbCreateSP.AppendLine("@ORIGEN NVARCHAR(MAX)");
                        sbCreateSP.AppendLine("AS");
                        sbCreateSP.AppendLine("BEGIN");
                        sbCreateSP.AppendLine("SET NOCOUNT ON;");
                        sbCreateSP.AppendLine(Properties.Resources.AuditaNet_GetFacturasAnioMes);
                        sbCreateSP.AppendLine("END");
                        SqlHelper.ExecuteNonQuery(sbCreateSP.ToString(), ConexionAuditaNet);
                    }
                    catch { }
                }

                // The existence check is repeated rather than assumed, so a failed creation falls
                // through to the inline batch instead of a call to a missing procedure.
                if (SqlHelper.StoreProcedureExists("SP_AuditaNet_GetFacturasAnioMes", ConexionAuditaNet))
                {
                    Hashtable parametros = new Hashtable();
                    parametros.Add("@ANIO", anio);
                    parametros.Add("@MES", mes);
                    // The bool goes to the BIT parameter as 1 or 0, which is the same encoding the
                    // inline path writes into its SET statement.
                    parametros.Add("@PORFECHATIMBRADO", porFechaTimbrado ? 1 : 0);
                    parametros.Add("@ORIGEN", _origen);
                    return SqlHelper.GetTableFromStoredProcedure("SP_AuditaNet_GetFacturasAnioMes", parametros, ConexionAuditaNet, 900);
                }
                else
                {
                    // Fallback: anio, mes and the flag are formatted as numbers, so they carry no
                    // quotes, while _origen is passed through Funciones.sqlEscape before being
                    // wrapped in single quotes.
                    StringBuilder SPQuery = new StringBuilder();
                    SPQuery.AppendLine("DECLARE @ANIO INT;");
                    SPQuery.AppendLine(string.Format("SET @ANIO = {0};", anio));
                    SPQuery.AppendLine("DECLARE @MES INT;");
                    SPQuery.AppendLine(string.Format("SET @MES = {0};", mes));
                    SPQuery.AppendLine("DECLARE @PORFECHATIMBRADO BIT;");
                    SPQuery.AppendLine(string.Format("SET @PORFECHATIMBRADO = {0};", porFechaTimbrado ? 1 : 0));
                    SPQuery.AppendLine("DECLARE @ORIGEN Varchar(100);");
                    SPQuery.AppendLine("SET @ORIGEN = '" + Funciones.sqlEscape(_origen) + "';");
                    SPQuery.AppendLine(Properties.Resources.AuditaNet_GetFacturasAnioMes);


                    return SqlHelper.ExecuteDatatable(SPQuery.ToString(), ConexionAuditaNet);
                }
            }
            catch (Exception ex)
            {
                // Only the message survives, prefixed with the method name; the original exception
                // is not attached to the new one.
                throw new Exception("CargardtFacturas: " + ex.Message);
            }
        }

        /// <summary>
        /// Este método se encargará de obtener la lista de facturas de un periodo mediante un UUID espeecifico.
        /// </summary>
        /// <returns></returns>
        public DataTable CargarFacturasUUID(DataTable PolizasSinFacturaTable, Boolean porFechaTimbrado, string _origen, string ConexionAuditaNet)
        {
            try
            {
                if (!SqlHelper.StoreProcedureExists("SP_AuditaNet_GetFacturasUUID", ConexionAuditaNet))
                {
                    // The table type has to exist before a CREATE PROCEDURE can name it in its
                    // parameter list. This call sits outside the inner try, so a failure here
                    // reaches the outer catch and the method throws instead of falling back.
                    CreateVariableTypeTable(ConexionAuditaNet);
                    try
                    {
                        StringBuilder sbCreateSP = new StringBuilder();
                        sbCreateSP.AppendLine("CREATE PROCEDURE [dbo].[SP_AuditaNet_GetFacturasUUID]");
                        sbCreateSP.AppendLine("@Tabla ParametroTableType READONLY,");
                        sbCreateSP.AppendLine("@PORFECHATIMBRADO INT,");
                        sbCreateSP.AppendLine("@ORIGEN NVARCHAR(MAX)");
                        sbCreateSP.AppendLine("AS");
                        sbCreateSP.AppendLine("BEGIN");
                        sbCreateSP.AppendLine("SET NOCOUNT ON;");
                        sbCreateSP.AppendLine("END");
                        sbCreateSP.AppendLine(Properties.Resources.AuditaNet_GetFacturasUUID);
                        SqlHelper.ExecuteNonQuery(sbCreateSP.ToString(), ConexionAuditaNet);
                    }
                    catch { }
                }

                if (SqlHelper.StoreProcedureExists("SP_AuditaNet_GetFacturasUUID", ConexionAuditaNet))
                {
                    // A table-valued parameter needs a hand-built SqlCommand.
                    // PolizasSinFacturaTable must match the layout of ParametroTableType, which is
                    // a single UUID column.
                    using (SqlConnection conexion = new SqlConnection(ConexionAuditaNet))
                    {
                        conexion.Open();
                        using (SqlCommand comando = new SqlCommand("SP_AuditaNet_GetFacturasUUID", conexion))
                        {
                            comando.CommandType = CommandType.StoredProcedure;

                            // SqlDbType.Structured together with TypeName makes ADO.NET send the
                            // DataTable as the server type ParametroTableType.
                            SqlParameter tvpParam = new SqlParameter("@Tabla", SqlDbType.Structured);
                            tvpParam.TypeName = "ParametroTableType";
                            tvpParam.Value = PolizasSinFacturaTable;
                            comando.Parameters.Add(tvpParam);

                            SqlParameter parametro1 = new SqlParameter("@PORFECHATIMBRADO", SqlDbType.Bit);
                            parametro1.Value = porFechaTimbrado ? 1 : 0;
                            comando.Parameters.Add(parametro1);

                            // On the client side @ORIGEN is declared as NVARCHAR with size 1000.
                            SqlParameter parametro2 = new SqlParameter("@ORIGEN", SqlDbType.NVarChar, 1000);
                            parametro2.Value = _origen;
                            comando.Parameters.Add(parametro2);

                            // The adapter fills through the connection that is already open, and
                            // the connection is closed when the using block exits after the return
                            // value is built.
                            SqlDataAdapter sqlDataAdapter = new SqlDataAdapter(comando);

                            DataTable resultado = new DataTable();
                            sqlDataAdapter.Fill(resultado);

                            return resultado;
                        }
                    }
                }
                else
                {
                    // Fallback: the UUIDs are inlined into a multi-row INSERT, one escaped tuple
                    // per row. Two rows "A" and "B" give ('A') and then ,('B'). With no rows the
                    // statement ends right after VALUES, so the batch fails to parse and the
                    // method throws.
                    StringBuilder SPQuery1 = new StringBuilder();
                    SPQuery1.AppendLine("DECLARE @Tabla ParametroTableType;");
                    SPQuery1.AppendLine("INSERT INTO @Tabla (UUID) VALUES ");

                    // isFirst puts a comma in front of every tuple except the first.
                    Boolean isFirst = true;
                    foreach (DataRow polizaActual in PolizasSinFacturaTable.Rows)
                    {
                        if (!isFirst)
                            SPQuery1.Append(",");
                        else
                            isFirst = false;
                        SPQuery1.AppendLine("('" + Funciones.sqlEscape(polizaActual["UUID"].ToString()) + "')");
                    }

                    // The flag and the origin are redeclared as local variables so the resource
                    // body can read them exactly as it would read procedure parameters.
                    SPQuery1.AppendLine("DECLARE @PORFECHATIMBRADO BIT;");
                    SPQuery1.AppendLine(string.Format("SET @PORFECHATIMBRADO = {0};", porFechaTimbrado ? 1 : 0));
                    SPQuery1.AppendLine("DECLARE @ORIGEN NVARCHAR (100);");
                    SPQuery1.AppendLine("SET @ORIGEN = '" + Funciones.sqlEscape(_origen) + "';");
                    SPQuery1.AppendLine(Properties.Resources.AuditaNet_GetFacturasUUID);
                    return SqlHelper.ExecuteDatatable(SPQuery1.ToString(), ConexionAuditaNet);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("CargarFacturasUUID: " + ex.Message);
            }
        }

        /// <summary>
        /// Este método se encargará de obtener la lista de pólizas del periodo actual
        /// </summary>
        /// <returns></returns>
        public DataTable CargardtPolizas(int anio, int mes, string ConexionProyectoActual)
        {
            try
            {
                // Nothing is created here: the procedure exists only after
                // CreateSP_ContaNet_GetPolizasAnioMes has run. Otherwise the resource body runs
                // inline with @ANIO and @MES declared in front of it.
                if (SqlHelper.StoreProcedureExists("SP_ContaNet_GetPolizasAnioMes"))
                {
                    Hashtable parametros = new Hashtable();
                    parametros.Add("@ANIO", anio);
                    parametros.Add("@MES", mes);
                    return SqlHelper.GetTableFromStoredProcedure("SP_ContaNet_GetPolizasAnioMes", parametros, ConexionProyectoActual, 900);
                }
                else
                {
                    StringBuilder SPQuery1 = new StringBuilder();
                    SPQuery1.AppendLine("DECLARE @ANIO INT;");
                    SPQuery1.AppendLine(string.Format("SET @ANIO = {0};", anio));
                    SPQuery1.AppendLine("DECLARE @MES INT;");
                    SPQuery1.AppendLine(string.Format("SET @MES = {0};", mes));
                    SPQuery1.AppendLine(Properties.Resources.ContaNet_GetPolizasAnioMes);
                    return SqlHelper.ExecuteDatatable(SPQuery1.ToString(), ConexionProyectoActual);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("CargardtPolizas: " + ex.Message);
            }
        }

        /// <summary>
        /// Este método se encargará de obtener los datos de las pólizas del periodo actual de acuerdo a los parámetros de búsqueda.
        /// </summary>
        /// <param name="facturasSinPolizaTable"></param>
        /// <returns></returns>
        public DataTable Cargar_Polizas_UUID(DataTable facturasSinPolizaTable, string ConexionProyectoActual)
        {
            try
            {
                // This follows the same pattern as CargarFacturasUUID but sends only the table
                // parameter and never tries to create the procedure;
                // CreateSP_ContaNet_GetPolizasUUID is what creates it.
                if (SqlHelper.StoreProcedureExists("SP_ContaNet_GetPolizasUUID", ConexionProyectoActual))
                {
                    using (SqlConnection conexion = new SqlConnection(ConexionProyectoActual))
                    {
                        conexion.Open();
                        using (SqlCommand comando = new SqlCommand("SP_ContaNet_GetPolizasUUID", conexion))
                        {
                            comando.CommandType = CommandType.StoredProcedure;

                            SqlParameter tvpParam = new SqlParameter("@Tabla", SqlDbType.Structured);
                            tvpParam.TypeName = "ParametroTableType";
                            tvpParam.Value = facturasSinPolizaTable;
                            comando.Parameters.Add(tvpParam);


                            SqlDataAdapter sqlDataAdapter = new SqlDataAdapter(comando);

                            DataTable resultado = new DataTable();
                            sqlDataAdapter.Fill(resultado);

                            return resultado;
                        }
                    }
                }
                else
                {
                    // The inline batch still declares a ParametroTableType variable, so the type
                    // must already exist in the project database, through CreateVariableTypeTable
                    // or CreateSP_ContaNet_GetPolizasUUID.
                    StringBuilder SPQuery1 = new StringBuilder();
                    SPQuery1.AppendLine("DECLARE @Tabla ParametroTableType;");
                    SPQuery1.AppendLine("INSERT INTO @Tabla (UUID) VALUES ");

                    Boolean isFirst = true;
                    foreach (DataRow facturaActual in facturasSinPolizaTable.Rows)
                    {
                        if (!isFirst)
                            SPQuery1.Append(",");
                        else
                            isFirst = false;
                        SPQuery1.AppendLine("('" + Funciones.sqlEscape(facturaActual["UUID"].ToString()) + "')");
                    }

                    // The UUID tuples go straight before the resource body, and this batch
                    // declares no other variables.
                    SPQuery1.AppendLine(Properties.Resources.ContaNet_GetPolizasUUID);

                    DataTable polizasConUUID = SqlHelper.ExecuteDatatable(SPQuery1.ToString(), ConexionProyectoActual);
                    return polizasConUUID;
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Cargar_Polizas_UUID: " + ex.Message);
            }
        }

        /// <summary>
        /// Crea el Stored Procedure de ContaNET encargado de obtener las pólizas de un periodo
        /// </summary>
        public void CreateSP_ContaNet_GetPolizasAnioMes(string ConexionProyectoActual)
        {
            try
            {
                // The procedure is created at most once. A CREATE failure is swallowed, which
                // leaves CargardtPolizas on its inline path.
                if (!SqlHelper.StoreProcedureExists("SP_ContaNet_GetPolizasAnioMes"))
                {
                    try
                    {
                        StringBuilder sbCreateSP = new StringBuilder();
                        sbCreateSP.AppendLine("CREATE PROCEDURE [dbo].[SP_ContaNet_GetPolizasAnioMes]");
                        sbCreateSP.AppendLine("@ANIO INT,");
                        sbCreateSP.AppendLine("@MES INT");
                        sbCreateSP.AppendLine("AS");
                        sbCreateSP.AppendLine("BEGIN");
                        sbCreateSP.AppendLine("SET NOCOUNT ON;");
                        sbCreateSP.AppendLine(Properties.Resources.ContaNet_GetPolizasAnioMes);
                        sbCreateSP.AppendLine("END");
                        SqlHelper.ExecuteNonQuery(sbCreateSP.ToString(), ConexionProyectoActual);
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
        /// Crea el Stored Procedure de ContaNET encargado de obtener las pólizas de un UUID
        /// </summary>
        /// <param name="ConexionProyectoActual">Conexión a BD del Cliente seleccionado</param>
        public void CreateSP_ContaNet_GetPolizasUUID(string ConexionProyectoActual)
        {
            try
            {
                // The type is created first because the procedure's parameter list references it.
                // Unlike the AnioMes creator, a CREATE failure here is not swallowed and surfaces
                // with the method name as a prefix.
                CreateVariableTypeTable(ConexionProyectoActual);

                if (!SqlHelper.StoreProcedureExists("SP_ContaNet_GetPolizasUUID"))
                {

                    StringBuilder queryCreacion = new StringBuilder();
                    queryCreacion.AppendLine("    CREATE PROCEDURE [dbo].[SP_ContaNet_GetPolizasUUID]");
                    queryCreacion.AppendLine("    @Tabla ParametroTableType READONLY");
                    queryCreacion.AppendLine("    AS");
                    queryCreacion.AppendLine("    BEGIN");
                    queryCreacion.AppendLine("SET NOCOUNT ON;");
                    queryCreacion.AppendLine(Properties.Resources.ContaNet_GetPolizasUUID);
                    queryCreacion.AppendLine("    END");
                    SqlHelper.ExecuteNonQuery(queryCreacion.ToString(), ConexionProyectoActual);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("CreateSP_ContaNet_GetPolizasUUID: " + ex.Message);
            }
        }

        /// <summary>
        /// The IF NOT EXISTS check on sys.types (is_table_type = 1) makes repeated calls harmless.
        /// The single column holds up to 36 characters, which is the length of a hyphenated UUID.
        /// Errors are not caught here and go to the caller.
        /// </summary>
        public void CreateVariableTypeTable(string Conexion)
        {
            StringBuilder CreateTableType = new StringBuilder();
            CreateTableType.AppendLine("IF NOT EXISTS (SELECT name FROM sys.types WHERE name = N'ParametroTableType' AND is_table_type = 1)");
            CreateTableType.AppendLine("CREATE TYPE ParametroTableType AS TABLE (UUID NVARCHAR(36))");
            SqlHelper.ExecuteNonQuery(CreateTableType.ToString(), Conexion);
        }
    }
}

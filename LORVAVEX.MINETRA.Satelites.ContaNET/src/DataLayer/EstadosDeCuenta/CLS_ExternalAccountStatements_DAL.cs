/*
 * Reads bank, company and own-account reference data, plus statement movements, from a separate
 * InfoSAT database. The constructor loads CLS_Connection_Info and builds a SQL Server login
 * connection string from its server, database, user and password, and the lookup and movement
 * methods run against that string. GetIdCompanyByRFC turns a configured project id into a company
 * short name through ConnectionInfo.Projects, then resolves that name to IDEMPRESA. Account-number
 * lookups match stored numbers by suffix. The GetMoves overloads all end in the same stored
 * procedure and return its first result table. Errors are rethrown as new Exceptions carrying a
 * method label.
 */
using LORVAVEX.PROCNASA.BusinessLayer;
using LORVAVEX.PROCNASA.DataAccess;
using LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.EstadosDeCuenta;
using System.Linq;
using static LORVAVEX.PROCNASA.GLOBAL;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Text;
using static LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.EstadosDeCuenta.CLS_Connection_Info;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta
{
    /// <summary>
    /// Capa de acceso a datos de estados de cuenta externos
    /// </summary>
    public class CLS_ExternalAccountStatements_DAL
    {
        private const string BookNameBank = "InfoSAT.VRBANCO";
        /// <summary>
        /// View name placed into the GetAccountNumber queries; the other account queries spell the
        /// same view out literally.
        /// </summary>
        private const string BookNameAccounts = "InfoSAT.VRCUENTA";
        private const string BookNameCompanies = "InfoSAT.VREMPRESA";
        /// <summary>
        /// Relative path, resolved against the process working directory; GetIdCompanyByRFC creates
        /// the file from an embedded resource when it is absent.
        /// </summary>
        private const string FileNameCompanies = @"CompaniesDalnolio.json";
        /// <summary>
        /// Stored procedure behind every GetMoves overload; it receives account, date range, user
        /// and language parameters.
        /// </summary>
        private const string SP_EstadosCuenta = "[INFOSAT].[uspSelMovimientoEC]";
        public string ConnectionString { get; set; }

        /// <summary>
        /// Loaded once in the constructor; its Connections section supplies the login details and
        /// its Projects list maps project ids to company keys.
        /// </summary>
        public CLS_Connection_Info ConnectionInfo;

        private string ServerName = "192.168.10.50";
        /// <summary>
        /// Defaults that the constructor replaces with the configured server and database when both
        /// are set.
        /// </summary>
        private string DataBaseName = "DB_EstadosCuenta";

        /// <summary>
        /// Constructor de la clase
        /// </summary>
        public CLS_ExternalAccountStatements_DAL()
        {
            if (!string.IsNullOrWhiteSpace(ConnectionString)) { ConnectionString = GetConnectionString(); }

            // Configuration is read on every construction, so each new instance picks up the
            // current settings.
            ConnectionInfo = CLS_Connection_Info.LoadConfig();

            //Define la conexión a bbdd desde la configuración
            if (ConnectionInfo != null && ConnectionInfo.Connections != null &&
                !string.IsNullOrEmpty(ConnectionInfo.Connections.Server) &&
                !string.IsNullOrEmpty(ConnectionInfo.Connections.DataBase))
            {
                // Server and database are both required before any connection string is built;
                // user and password are taken as they are, even when empty.
                ServerName = ConnectionInfo.Connections.Server;
                DataBaseName = ConnectionInfo.Connections.DataBase;

                SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();
                builder.DataSource = ConnectionInfo.Connections.Server;
                builder.InitialCatalog = ConnectionInfo.Connections.DataBase;
                builder.UserID = ConnectionInfo.Connections.User;
                builder.Password = ConnectionInfo.Connections.Password;
                // SqlConnectionStringBuilder quotes and escapes the parts, so a password
                // containing ';' does not split the string.
                ConnectionString = builder.ConnectionString;
            }
        }

        /// <summary>
        /// Consultar la cadena de conexión
        /// </summary>
        /// <returns></returns>
        private string GetConnectionString()
        {
            try
            {
                return null;
            }
            catch (Exception Ex_Error) { throw new Exception("GetConnectionString: " + Ex_Error.Message); }
        }

        /// <summary>
        /// Consultar Id de la empresa a partir del proyecto configurado
        /// </summary>
        /// <param name="ProjectId"></param>
        public int GetIdCompanyByRFC(string ProjectId)
        {

            try
            {
                // An empty or whitespace id throws; the catch rewraps it as "GetCompanyByRFC: No
                // se especifico la empresa".
                if (string.IsNullOrWhiteSpace(ProjectId))
                {
                    throw new Exception("No se especifico la empresa");
                }
                //Build default file
                if (!File.Exists(FileNameCompanies))
                {
                    // Seeds the companies file from an embedded resource the first time through,
                    // so later calls find it already present.
                    LORVAVEX.PROCNASA.BusinessLayer.CLS_FileAccess.WriteFile(FileNameCompanies, LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.CompaniesDalnolio);
                }

                // Relative path again, resolved against the working directory; without this file
                // the lookup stops with an error.
                if (!File.Exists(@"ContaNetConfig\General\configServer.config"))
                {
                    throw new Exception(@"No Existe el archivo de configuración de empresas");
                }
                //Buscar el nombre de la empresa en la configuración
                if (ConnectionInfo.Projects != null && ConnectionInfo.Projects.Count > 0)
                {
                    // ProjectId is parsed inside the predicate, so a non-numeric id throws
                    // FormatException as soon as the list has at least one entry.
                    var ProjectLoaded = ConnectionInfo.Projects.Find(x => x.Id == Convert.ToInt32(ProjectId));
                    if (ProjectLoaded != null)
                    {
                        // The project's Clave is used as the company short name (NOMBRECORTO) for
                        // the database lookup.
                        var NombreCompania = ProjectLoaded.Clave;

                        return GetIdCompanyByKey(NombreCompania);
                    }
                }
                // Returns 0 both when no projects are configured and when none has the requested
                // id.
                return 0;
            }
            catch (Exception Ex_Error) { throw new Exception("GetCompanyByRFC: " + Ex_Error.Message); }


        }

        /// <summary>
        /// Buscar el Id de la empresa por NombreCorto
        /// </summary>
        /// <param name="KeyName"></param>
        /// <returns></returns>
        private int GetIdCompanyByKey(string KeyName)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(KeyName))
                {
                    throw new Exception("Empresa no encontrada");
                }
                // Single quotes are doubled before the name goes into the SQL literal, e.g. AB'C
                // becomes 'AB''C'.
                DataTable dsDetails = SqlHelper.ExecuteDatatable("SELECT IDEMPRESA FROM InfoSAT.VREMPRESA WHERE NOMBRECORTO = '" + KeyName.Replace("'", "''") + "'", ConnectionString);
                if (dsDetails != null && dsDetails.Rows.Count > 0)
                {
                    // If several companies share a short name, the first returned row wins; no
                    // rows gives 0.
                    return Convert.ToInt32(dsDetails.Rows[0]["IDEMPRESA"]);
                }
                else { return 0; }
            }
            catch (Exception Ex_Error) { throw new Exception("GetCompanyByRFC: " + Ex_Error.Message); }
        }

        /// <summary>
        /// Consultar banco(s) registrado(s)
        /// </summary>
        /// <returns></returns>
        public DataTable GetBank()
        {
            try
            {
                // Requires the connection string built in the constructor; without it the call
                // fails before reaching the database.
                if (string.IsNullOrEmpty(ConnectionString)) { throw new Exception("No se ha configurado la conexión"); }


                // Returns every bank row, with only the id and description columns.
                return SqlHelper.ExecuteDatatable("Select IDBANCO, DESCRIPCION from InfoSAT.VRBANCO", ConnectionString, 0);
            }
            catch (Exception Ex_Error) { throw new Exception("GetBank: " + Ex_Error.Message); }
        }

        /// <summary>
        /// Obtenemos la informacion del(los) numero(s) de cuenta(s)
        /// </summary>
        /// <param name="BankId"></param>
        /// <param name="CompanyId"></param>
        /// <returns></returns>
        public DataTable GetAccountNumber(int BankId, int CompanyId)
        {
            try
            {
                if (ConnectionInfo == null && ConnectionInfo.Connections.Id == 0) { throw new Exception("No se ha configurado la conexión"); }
                // Only own accounts (CuentaPropia = 1) for the given bank and company; both ids
                // are formatted into the SQL as integers.
                return SqlHelper.ExecuteDatatable(string.Format("SELECT IDCUENTA, NUMEROCUENTA FROM {0} WHERE IDBANCO = {1} AND IDEMPRESA = {2} AND CuentaPropia = 1", BookNameAccounts, BankId, CompanyId), ConnectionString, 0);
            }
            catch (Exception Ex_Error) { throw new Exception("GetAccountNumber: " + Ex_Error.Message); }
        }

        /// <summary>
        /// Obtenemos la informacion del(los) numero(s) de cuenta(s)
        /// </summary>
        /// <param name="CompanyId"></param>
        /// <returns></returns>
        public DataTable GetAccountNumber(int CompanyId)
        {
            try
            {
                if (ConnectionInfo == null && ConnectionInfo.Connections.Id == 0) { throw new Exception("No se ha configurado la conexión"); }
                // Same query as the bank-and-company overload, but with no bank filter, so all of
                // the company's own accounts come back.
                return SqlHelper.ExecuteDatatable(string.Format("SELECT IDCUENTA, NUMEROCUENTA FROM {0} WHERE IDEMPRESA = {1} AND CuentaPropia = 1", BookNameAccounts, CompanyId), ConnectionString, 0);
            }
            catch (Exception Ex_Error) { throw new Exception("GetAccountNumber: " + Ex_Error.Message); }
        }

        /// <summary>
        /// Buscamos si existe el número de cuenta externa en la bbdd
        /// </summary>
        /// <param name="AccountNumber"></param>
        /// <returns></returns>
        public int GetIdAccountNumbers(string AccountNumber)
        {
            try
            {
                // Dashes are removed and the result parsed as a decimal, which drops leading
                // zeros: "00-123-45" becomes 12345, and LIKE '%12345' then matches any own account
                // whose stored number ends in those digits. Null or non-numeric input throws.
                string NumberToCompare = AccountNumber.Replace("-", "");
                StringBuilder query = new StringBuilder();
                // TOP 1 with no ORDER BY, so when several own accounts share the suffix, the
                // database decides which IDCUENTA is returned.
                query.AppendLine("SELECT DISTINCT TOP 1 IDCUENTA FROM INFOSAT.VRCUENTA ");
                query.AppendLine(string.Format("WHERE CUENTAPROPIA = 1 AND NUMEROCUENTA LIKE '%{0}'", Convert.ToDecimal(NumberToCompare)));

                object id = SqlHelper.ExecuteScalar(query.ToString(), ConnectionString, 999);

                // No matching row yields null from ExecuteScalar and the method returns 0.
                if (id != null)
                {
                    return Convert.ToInt32(id);
                }
                else { return 0; }
            }
            catch (Exception Ex_Error) { throw new Exception("GetIdAccountNumbersByCompany: " + Ex_Error.Message); }
        }

        /// <summary>
        /// Obtenemos la informacion del(los) numero(s) de cuenta(s)
        /// </summary>
        /// <param name="CompanyId"></param>
        /// <returns></returns>
        public DataTable GetAccountNumbersByCompany(int CompanyId)
        {
            try
            {
                StringBuilder query = new StringBuilder();
                query.AppendLine("SELECT IDCUENTA, NUMEROCUENTA FROM INFOSAT.VRCUENTA ");
                // Lists all own accounts of one company; this call uses the ExecuteDatatable
                // overload without the numeric third argument.
                query.AppendLine(string.Format("WHERE IDEMPRESA = {0} AND CUENTAPROPIA = 1", CompanyId));

                return SqlHelper.ExecuteDatatable(query.ToString(), ConnectionString);
            }
            catch (Exception Ex_Error) { throw new Exception("GetAccountNumbersByCompany: " + Ex_Error.Message); }
        }

        /// <summary>
        /// Buscamos si existe el número de cuenta externa en la bbdd
        /// </summary>
        /// <param name="CompanyId"></param>
        /// <param name="AccountNumber"></param>
        /// <returns></returns>
        public int GetIdAccountNumbersByCompany(int CompanyId, string AccountNumber)
        {
            try
            {
                // Same suffix rule as GetIdAccountNumbers, e.g. "01-234" becomes 1234 and matches
                // numbers ending in 1234, but only within the given company.
                string NumberToCompare = AccountNumber.Replace("-", "");
                StringBuilder query = new StringBuilder();
                query.AppendLine("SELECT DISTINCT TOP 1 IDCUENTA FROM INFOSAT.VRCUENTA ");
                query.AppendLine(string.Format("WHERE IDEMPRESA = {0} AND CUENTAPROPIA = 1 AND NUMEROCUENTA LIKE '%{1}'", CompanyId, Convert.ToDecimal(NumberToCompare)));
                object id = SqlHelper.ExecuteScalar(query.ToString(), ConnectionString, 999);

                if (id != null)
                {
                    return Convert.ToInt32(id);
                }
                else { return 0; }
            }
            catch (Exception Ex_Error) { throw new Exception("GetIdAccountNumbersByCompany: " + Ex_Error.Message); }
        }

        /// <summary>
        /// Obtener información de una cuenta dependiendo del numero de cuenta y la empresa
        /// </summary>
        /// <param name="AccountNumber"></param>
        /// <param name="CompanyId"></param>
        /// <returns></returns>
        public DataTable GetInfoAccountNumber(string AccountNumber, int CompanyId)
        {
            try
            {
                // Here the number is not stripped or parsed; only quotes are doubled, and the raw
                // text is matched as a suffix. A null number formats as empty text, so LIKE '%'
                // matches every own account.
                string SafeAccountNumber = AccountNumber == null ? null : AccountNumber.Replace("'", "''");
                StringBuilder query = new StringBuilder();
                query.AppendLine("SELECT c.NumeroCuenta,	E.NombreCorto Empresa, B.NombreCortoInterno Banco, B.Descripcion NombreBanco ");
                query.AppendLine("FROM InfoSAT.VRCUENTA C ");
                query.AppendLine("INNER JOIN INFOSAT.VRBANCO B ON B.IDBANCO = C.IDBANCO ");
                query.AppendLine("INNER JOIN INFOSAT.VREMPRESA E ON E.IDEMPRESA = C.IDEMPRESA ");
                query.AppendLine(string.Format("WHERE C.CuentaPropia = 1 AND C.NUMEROCUENTA LIKE '%{0}' AND C.IDEMPRESA = {1}", SafeAccountNumber, CompanyId));

                DataTable dt = SqlHelper.ExecuteDatatable(query.ToString(), ConnectionString, 999);

                // The company-scoped query is tried first; only when it returns no rows does the
                // search widen to own accounts of any company.
                if (dt != null && dt.Rows.Count > 0) { return dt; }
                else
                {
                    StringBuilder query2 = new StringBuilder();
                    query2.AppendLine("SELECT c.NumeroCuenta,	E.NombreCorto Empresa, B.NombreCortoInterno Banco, B.Descripcion NombreBanco ");
                    query2.AppendLine("FROM InfoSAT.VRCUENTA C ");
                    query2.AppendLine("INNER JOIN INFOSAT.VRBANCO B ON B.IDBANCO = C.IDBANCO ");
                    query2.AppendLine("INNER JOIN INFOSAT.VREMPRESA E ON E.IDEMPRESA = C.IDEMPRESA ");
                    // Fallback without the company filter; its result is returned even when empty.
                    query2.AppendLine("WHERE C.CuentaPropia = 1 AND C.NUMEROCUENTA LIKE '%" + SafeAccountNumber + "'");

                    return SqlHelper.ExecuteDatatable(query2.ToString(), ConnectionString, 999);
                }
            }
            catch (Exception Ex_Error) { throw new Exception("GetInfoAccountNumber: " + Ex_Error.Message); }
        }

        /// <summary>
        /// Buscamos los movimientos
        /// </summary>
        /// <param name="originAccountId"></param>
        /// <param name="dateFrom"></param>
        /// <param name="dateTo"></param>
        /// <returns></returns>
        public DataTable GetMoves(int originAccountId, DateTime dateFrom, DateTime dateTo)
        {
            try
            {
                // Defaults to an empty AD user and language code "es".
                return GetMoves(originAccountId, dateFrom, dateTo, "", "es");
            }
            catch (Exception Ex_Error) { throw new Exception("GetMovimientos: " + Ex_Error.Message); }
        }
        /// <summary>
        /// Buscamos los movimientos
        /// </summary>
        /// <param name="originAccountId"></param>
        /// <param name="dateFrom"></param>
        /// <param name="dateTo"></param>
        /// <returns></returns>
        public DataTable GetMoves(string originAccountId, DateTime dateFrom, DateTime dateTo)
        {
            try
            {
                // Same defaults as the int overload; the id is passed on as text.
                return GetMoves(originAccountId, dateFrom, dateTo, "", "es");
            }
            catch (Exception Ex_Error) { throw new Exception("GetMoves: " + Ex_Error.Message); }
        }


        /// <summary>
        /// Buscamos los movimientos
        /// </summary>
        /// <param name="originAccountId"></param>
        /// <param name="dateFrom"></param>
        /// <param name="dateTo"></param>
        /// <param name="ADUser"></param>
        /// <param name="languageCode"></param>
        /// <returns></returns>
        public DataTable GetMoves(int originAccountId, DateTime dateFrom, DateTime dateTo, string ADUser, string languageCode)
        {
            try
            {
                if (ConnectionInfo == null && ConnectionInfo.Connections.Id == 0) { throw new Exception("No se ha configurado la conexión"); }
                string storedProcedure = SP_EstadosCuenta;
                Hashtable parameters = new Hashtable();

                // Parameter names must match the stored procedure's signature, because the
                // Hashtable keys are sent as given.
                parameters.Add("@IdCuentaOrigen", originAccountId);
                // Only the day is kept: a dateTo at 18:30 is sent as that day at 00:00:00. Whether
                // the last day is included is decided inside the procedure.
                parameters.Add("@FechaDesde", dateFrom.ToString("yyyy-MM-dd 00:00:00"));
                parameters.Add("@FechaHasta", dateTo.ToString("yyyy-MM-dd 00:00:00"));
                parameters.Add("@ADUser", ADUser);
                parameters.Add("@LanguageCode", languageCode);

                // Only the first result table is returned; a null DataSet or one with no tables
                // gives null.
                DataSet ds = SqlHelper.GetDataSetFromStoredProcedure(storedProcedure, parameters, ConnectionString, 0);
                if (ds != null) { if (ds.Tables.Count > 0) { return ds.Tables[0]; } }

                return null;
            }
            catch (Exception Ex_Error) { throw new Exception("GetMovimientos: " + Ex_Error.Message); }
        }
        /// <summary>
        /// Buscamos los movimientos
        /// </summary>
        /// <param name="originAccountId"></param>
        /// <param name="dateFrom"></param>
        /// <param name="dateTo"></param>
        /// <param name="ADUser"></param>
        /// <param name="languageCode"></param>
        /// <returns></returns>
        public DataTable GetMoves(string originAccountId, DateTime dateFrom, DateTime dateTo, string ADUser, string languageCode)
        {
            try
            {
                if (ConnectionInfo == null && ConnectionInfo.Connections.Id == 0) { throw new Exception("No se ha configurado la conexión"); }

                Hashtable parameters = new Hashtable();

                // The string overload sends the account id as text and passes 999 rather than 0 as
                // the helper's last argument.
                parameters.Add("@IdCuentaOrigen", originAccountId);
                parameters.Add("@FechaDesde", dateFrom.ToString("yyyy-MM-dd 00:00:00"));
                parameters.Add("@FechaHasta", dateTo.ToString("yyyy-MM-dd 00:00:00"));
                parameters.Add("@ADUser", ADUser);
                parameters.Add("@LanguageCode", languageCode);

                DataSet ds = SqlHelper.GetDataSetFromStoredProcedure(SP_EstadosCuenta, parameters, ConnectionString, 999);
                if (ds != null) { if (ds.Tables.Count > 0) { return ds.Tables[0]; } }

                return null;
            }
            catch (Exception Ex_Error) { throw new Exception("GetMovimientos: " + Ex_Error.Message); }
        }
        /// <summary>
        /// Ejecutar procedimiento almacenado y retornar el resultado en un dataset
        /// </summary>
        /// <param name="SPName"></param>
        /// <param name="param"></param>
        /// <returns></returns>
        private DataSet ExecuteSP(string SPName, List<SqlParameter> param)
        {
            try
            {
                DataSet rs = new DataSet();
                DataTable rs2 = new DataTable();
                // This method connects with CONFIG.SystemConnectionString, not the InfoSAT
                // ConnectionString built in the constructor.
                using (SqlConnection conn = new SqlConnection(CONFIG.SystemConnectionString))
                {
                    conn.Open();
                    SqlCommand comm = new SqlCommand(SPName, conn);
                    // A null parameter list throws here and is rewrapped with the
                    // "GetMovimientos:" label.
                    comm.Parameters.AddRange(param.ToArray());
                    comm.CommandType = System.Data.CommandType.StoredProcedure;
                    SqlDataAdapter da = new SqlDataAdapter(comm);
                    // Fill loads every result set of the procedure into rs, one table each; the
                    // using block closes the connection even if Fill throws.
                    da.Fill(rs);
                    da.Dispose();
                    conn.Close();
                }
                return rs;

            }
            catch (Exception Ex_Error) { throw new Exception("GetMovimientos: " + Ex_Error.Message); }
        }

        /// <summary>
        /// Turns the projects returned by CLS_Project.DeserializeProjects into a two-column table
        /// (Id, ConfigurationName), one row per project, and returns null when there are none.
        /// </summary>
        public DataTable LoadProjectsFromLicense()
        {
            try
            {
                List<CLS_ProjectInfo> Projects = new CLS_Project().DeserializeProjects();
                if (Projects != null && Projects.Count > 0)
                {
                    DataTable ProjectsDT = new DataTable();
                    // Column types come from sample values: int for Id and string for
                    // ConfigurationName.
                    ProjectsDT.Columns.Add("Id", 0.GetType());
                    ProjectsDT.Columns.Add("ConfigurationName", "".GetType());

                    foreach (CLS_ProjectInfo Project in Projects)
                    {
                        ProjectsDT.Rows.Add(Project.Id, Project.ConfigurationName);
                    }

                    return ProjectsDT;
                }
                return null;
            }
            catch (Exception Ex_Error) { throw new Exception(string.Format("LoadProjectsFromLicense: {0}", Ex_Error.Message)); }
        }
    }
}

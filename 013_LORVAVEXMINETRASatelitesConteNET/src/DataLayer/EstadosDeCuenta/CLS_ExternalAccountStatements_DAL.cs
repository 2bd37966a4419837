/*
 * Reads reference data and bank movements from the external account statements database. The
 * constructor loads CLS_Connection_Info and, when its Connections entry names a server and a
 * database, builds ConnectionString from the server, database, user and password; the public
 * queries then run through SqlHelper on that string. Bank and account lookups select from the
 * InfoSAT views, accounts limited to CuentaPropia = 1 and matched by number suffix with LIKE. A
 * company id is reached in two steps, from project id to project Clave to IDEMPRESA, and every
 * GetMoves overload ends in the uspSelMovimientoEC procedure. Errors are rewrapped as new
 * Exceptions with a name prefix.
 */
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.EstadosDeCuenta;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties;
using LORVAVEX.PROCNASA.BusinessLayer;
using LORVAVEX.PROCNASA.DataAccess;
using static LORVAVEX.PROCNASA.GLOBAL;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta
{
    public class CLS_ExternalAccountStatements_DAL
    {
        #region VARIABLES GLOBALES
        /// <summary>
        /// Default target names, overwritten by the constructor whenever the loaded configuration
        /// supplies both a server and a database.
        /// </summary>
        private string ServerName = "192.168.10.50";
        private string DataBaseName = "DB_EstadosCuenta";


        #region CONSTANTES
        /// <summary>
        /// View names concatenated into the query text by GetBank and GetAccountNumber;
        /// GetIdCompanyByKey and the other account lookups spell the same views inline, so renaming
        /// a view has to touch both places.
        /// </summary>
        private const string BookNameBank = "InfoSAT.VRBANCO";
        private const string BookNameAccounts = "InfoSAT.VRCUENTA";
        private const string BookNameCompanies = "InfoSAT.VREMPRESA";

        /// <summary>
        /// Relative path, resolved against the process working directory; GetIdCompanyByRFC writes
        /// the file from the embedded resource when it does not exist yet.
        /// </summary>
        private const string FileNameCompanies = "CompaniesDalnolio.json";
        #endregion

        #region STORED PROCEDURES

        private const string SP_EstadosCuenta = "[INFOSAT].[uspSelMovimientoEC]";

        #endregion
        #endregion

        #region Constructor
        public CLS_ExternalAccountStatements_DAL()
        {
            if (!string.IsNullOrWhiteSpace(ConnectionString))
                ConnectionString = GetConnectionString();

            // When the loaded config has no usable server or database, ServerName and DataBaseName
            // keep their defaults and ConnectionString stays unset, so GetBank throws its
            // not-configured error.
            ConnectionInfo = CLS_Connection_Info.LoadConfig();

            if (ConnectionInfo != null &&
                ConnectionInfo.Connections != null &&
                !string.IsNullOrEmpty(ConnectionInfo.Connections.Server) &&
                !string.IsNullOrEmpty(ConnectionInfo.Connections.DataBase))
            {
                this.ServerName = ConnectionInfo.Connections.Server;
                this.DataBaseName = ConnectionInfo.Connections.DataBase;

                // SqlConnectionStringBuilder quotes values that contain separators such as ';', so
                // a password with such characters does not split the string; with UserID and
                // Password set and Integrated Security left at its default, the connection uses
                // SQL Server authentication.
                SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder()
                {
                    DataSource = ConnectionInfo.Connections.Server,
                    InitialCatalog = ConnectionInfo.Connections.DataBase,
                    UserID = ConnectionInfo.Connections.User,
                    Password = ConnectionInfo.Connections.Password,
                };
                this.ConnectionString = builder.ConnectionString;
            }
        }
        #endregion

        #region VARIABLES PUBLICAS
        public string ConnectionString { get; set; }
        public CLS_Connection_Info ConnectionInfo;

        #endregion

        #region METODOS PRIVADOS
        private string GetConnectionString()
        {
            try
            {
                return null;
            }
            catch (Exception ex)
            {
                throw new Exception("GetConnectionString: " + ex.Message);
            }

        }

        #endregion

        #region METODOS PUBLICOS

        /// <summary>
        /// Takes a project id, not an RFC. The text must parse as an integer, the matching project
        /// in ConnectionInfo.Projects supplies its Clave, and GetIdCompanyByKey turns that Clave
        /// into IDEMPRESA. For ProjectId "7", the project with Id 7 and Clave K yields the
        /// IDEMPRESA of the VREMPRESA row whose NOMBRECORTO is K. Returns 0 when there are no
        /// projects or none has that id.
        /// </summary>
        public int GetIdCompanyByRFC(string ProjectId)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(ProjectId)) throw new Exception("No se especifico la empresa");

                // Writes the embedded companies resource to the working directory on first use; an
                // existing file is left untouched.
                if (!File.Exists(FileNameCompanies))
                    CLS_FileAccess.WriteFile(FileNameCompanies, Resources.CompaniesDalnolio);

                // Only the existence of this relative config file is checked; a missing file stops
                // the lookup with an exception.
                string piFileConfig = @"ContaNetConfig\General\configServer.config";

                if (!File.Exists(piFileConfig))
                    throw new Exception("No Existe el archivo de configuración de empresas");

                // A null ConnectionInfo throws here and is reported through the GetCompanyByRFC
                // prefix.
                if (ConnectionInfo.Projects != null && ConnectionInfo.Projects.Count > 0)
                {
                    // Convert.ToInt32(ProjectId) runs inside the predicate, once per project
                    // compared, so a non-numeric id throws a FormatException only when Projects is
                    // non-empty; Find returns the first match.
                    CLS_Connection_Info.CLS_Projects_Info project = ConnectionInfo.Projects.Find(x => x.Id == Convert.ToInt32(ProjectId));
                    if (project != null)
                    {
                        string keyName = project.Clave;
                        return GetIdCompanyByKey(keyName);
                    }
                    else { return 0; }
                }
                else { return 0; }
            }
            catch (Exception ex)
            {
                throw new Exception("GetCompanyByRFC: " + ex.Message);
            }
        }

        /// <summary>
        /// Looks up IDEMPRESA by short name. Single quotes in KeyName are doubled, so O'X becomes
        /// 'O''X' inside the literal. Returns the first row's value, or 0 when no company matches.
        /// </summary>
        private int GetIdCompanyByKey(string KeyName)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(KeyName)) throw new Exception("Empresa no encontrada");

                string query = "SELECT IDEMPRESA FROM InfoSAT.VREMPRESA WHERE NOMBRECORTO = '" + KeyName.Replace("'", "''") + "'";

                DataTable dt = SqlHelper.ExecuteDatatable(query, ConnectionString);
                if (dt != null && dt.Rows.Count > 0)
                    return Convert.ToInt32(dt.Rows[0]["IDEMPRESA"]);
                else return 0;
            }
            catch (Exception ex)
            {
                // This prefix equals the caller's, so an error here reaches the caller as
                // "GetCompanyByRFC: GetCompanyByRFC: ...".
                throw new Exception("GetCompanyByRFC: " + ex.Message);
            }
        }

        /// <summary>
        /// retona la lista de bancos
        /// </summary>
        public DataTable GetBank()
        {
            try
            {
                // Unlike the account queries, this checks ConnectionString itself rather than
                // ConnectionInfo.Connections.Id.
                if (string.IsNullOrEmpty(ConnectionString)) throw new Exception("No se ha configurado la conexión");

                string query = "Select IDBANCO, DESCRIPCION from " + BookNameBank;
                DataTable piReader = SqlHelper.ExecuteDatatable(query, ConnectionString, 0);
                return piReader;
            }
            catch (Exception ex)
            {
                throw new Exception("GetBank: " + ex.Message);
            }

        }

        /// <summary>
        /// Obtiene la lista de las cuentas por banco
        /// </summary>
        public DataTable GetAccountNumber(int BankId, int CompanyId)
        {
            try
            {
                // A Connections.Id of 0 counts as unconfigured even when the constructor built a
                // ConnectionString.
                if (ConnectionInfo == null || ConnectionInfo.Connections == null || ConnectionInfo.Connections.Id == 0)
                    throw new Exception("No se ha configurado la conexión");

                // BankId and CompanyId are ints, so they go into the WHERE clause as plain
                // numbers; only accounts flagged CuentaPropia = 1 are returned.
                string query = string.Format("SELECT IDCUENTA, NUMEROCUENTA " +
                    "FROM {0} WHERE IDBANCO = {1} AND IDEMPRESA = {2} AND CuentaPropia = 1",
                    BookNameAccounts, BankId, CompanyId);

                return SqlHelper.ExecuteDatatable(query, ConnectionString, 0);
            }
            catch (Exception ex)
            {

                throw new Exception("GetAccountNumber: " + ex.Message);
            }
        }

        /// <summary>
        /// Obtiene la lista de las cuentas de la empresa
        /// </summary>
        public DataTable GetAccountNumber(int CompanyId)
        {
            try
            {
                if (ConnectionInfo == null || ConnectionInfo.Connections == null || ConnectionInfo.Connections.Id == 0)
                    throw new Exception("No se ha configurado la conexión");

                // Same query as the bank overload without the IDBANCO filter, so all of the
                // company's own accounts come back.
                string query = string.Format("SELECT IDCUENTA, NUMEROCUENTA " +
                    "FROM {0} WHERE IDEMPRESA = {1} AND CuentaPropia = 1",
                    BookNameAccounts, CompanyId);

                return SqlHelper.ExecuteDatatable(query, ConnectionString, 0);
            }
            catch (Exception ex)
            {

                throw new Exception("GetAccountNumber: " + ex.Message);
            }
        }


        public int GetIdAccountNumbers(string AccountNumber)
        {
            try
            {
                // Dashes are stripped and the rest is parsed as a decimal before the suffix match,
                // so "0012-3456" is searched as LIKE '%123456' across every company's own
                // accounts; leading zeros drop out and text that is not a number throws. TOP 1
                // without ORDER BY leaves the choice among several matches to the server.
                string accountNumber = AccountNumber.Replace("-", "");
                StringBuilder piQuery = new StringBuilder();
                piQuery.AppendLine("SELECT DISTINCT TOP 1 IDCUENTA FROM INFOSAT.VRCUENTA ");
                piQuery.AppendLine(string.Format("WHERE CUENTAPROPIA = 1 AND NUMEROCUENTA LIKE '%{0}'", Convert.ToDecimal(accountNumber)));

                object query = SqlHelper.ExecuteScalar(piQuery.ToString(), ConnectionString, 999);
                // Returns 0 only when SqlHelper yields null for the scalar.
                if (query != null)
                    return Convert.ToInt32(query);
                else return 0;
            }
            catch (Exception ex)
            {
                // Failures here, including a bad number format, are reported with the
                // GetIdAccountNumbersByCompany prefix.
                throw new Exception("GetIdAccountNumbersByCompany: " + ex.Message);
            }
        }

        /// <summary>
        /// Obtiene la lista de las cuentas 
        /// </summary>
        public DataTable GetAccountNumbersByCompany(int CompanyId)
        {
            try
            {
                // Same result columns as GetAccountNumber(int), but with no ConnectionInfo check
                // and the SqlHelper overload without a third argument.
                StringBuilder piQuery = new StringBuilder();
                piQuery.AppendLine("SELECT IDCUENTA, NUMEROCUENTA FROM INFOSAT.VRCUENTA ");
                piQuery.AppendLine(string.Format("WHERE IDEMPRESA = {0} AND CUENTAPROPIA = 1", CompanyId));

                return SqlHelper.ExecuteDatatable(piQuery.ToString(), ConnectionString);
            }
            catch (Exception ex)
            {
                throw new Exception("GetAccountNumbersByCompany: " + ex.Message);
            }
        }

        /// <summary>
        /// Obtiene el id de la cuenta de la empresa
        /// </summary>
        public int GetIdAccountNumbersByCompany(int CompanyId, string AccountNumber)
        {
            try
            {
                // Same dash stripping, decimal parse and suffix match as GetIdAccountNumbers,
                // narrowed to one IDEMPRESA; returns 0 when nothing matches.
                string accountNumber = AccountNumber.Replace("-", "");
                StringBuilder piQuery = new StringBuilder();
                piQuery.AppendLine("SELECT DISTINCT TOP 1 IDCUENTA FROM INFOSAT.VRCUENTA ");
                piQuery.AppendLine(string.Format("WHERE IDEMPRESA = {0} AND CUENTAPROPIA = 1 AND NUMEROCUENTA LIKE '%{1}'",
                    CompanyId, Convert.ToDecimal(accountNumber)));

                object query = SqlHelper.ExecuteScalar(piQuery.ToString(), ConnectionString, 999);
                if (query != null)
                    return Convert.ToInt32(query);
                else return 0;
            }
            catch (Exception ex)
            {

                throw new Exception("GetIdAccountNumbersByCompany: " + ex.Message);
            }
        }

        /// <summary>
        /// Obtiene la informacion de la cuenta, a quien pertenece y en que banco esta
        /// </summary>
        public DataTable GetInfoAccountNumber(string AccountNumber, int CompanyId)
        {
            try
            {
                // Quotes are doubled, but otherwise the number is kept as typed, dashes and
                // leading zeros included, unlike the id lookups. A null AccountNumber formats as
                // empty text, which turns the filter into LIKE '%' and matches every own account.
                string accountNumber = AccountNumber == null ? null : AccountNumber.Replace("'", "''");

                StringBuilder piQuery = new StringBuilder();
                piQuery.AppendLine("SELECT c.NumeroCuenta,	E.NombreCorto Empresa, B.NombreCortoInterno Banco, B.Descripcion NombreBanco ");
                piQuery.AppendLine("FROM InfoSAT.VRCUENTA C ");
                piQuery.AppendLine("INNER JOIN INFOSAT.VRBANCO B ON B.IDBANCO = C.IDBANCO ");
                piQuery.AppendLine("INNER JOIN INFOSAT.VREMPRESA E ON E.IDEMPRESA = C.IDEMPRESA ");
                piQuery.AppendLine(string.Format("WHERE C.CuentaPropia = 1 AND C.NUMEROCUENTA LIKE '%{0}' AND C.IDEMPRESA = {1}", accountNumber, CompanyId));

                DataTable piResult = SqlHelper.ExecuteDatatable(piQuery.ToString(), ConnectionString, 999);

                // A hit inside the given company wins; otherwise the same query runs again without
                // the IDEMPRESA filter, so the result can describe an account of another company.
                if (piResult != null && piResult.Rows.Count > 0)
                    return piResult;

                piQuery = new StringBuilder();
                piQuery.AppendLine("SELECT c.NumeroCuenta,	E.NombreCorto Empresa, B.NombreCortoInterno Banco, B.Descripcion NombreBanco ");
                piQuery.AppendLine("FROM InfoSAT.VRCUENTA C ");
                piQuery.AppendLine("INNER JOIN INFOSAT.VRBANCO B ON B.IDBANCO = C.IDBANCO ");
                piQuery.AppendLine("INNER JOIN INFOSAT.VREMPRESA E ON E.IDEMPRESA = C.IDEMPRESA ");
                piQuery.AppendLine("WHERE " + "C.CuentaPropia = 1 AND C.NUMEROCUENTA LIKE " + "'%" + accountNumber + "'");

                return SqlHelper.ExecuteDatatable(piQuery.ToString(), ConnectionString, 999);
            }
            catch (Exception ex)
            {
                throw new Exception("GetInfoAccountNumber: " + ex.Message);
            }
        }

        /// <summary>
        /// Obtiene el extracto bancario
        /// </summary>
        /// <param name="originAccountId"></param>
        /// <param name="dateFrom"></param>
        /// <param name="dateTo"></param>
        /// <returns></returns>
        public DataTable GetMoves(int originAccountId, DateTime dateFrom, DateTime dateTo)
        {
            try
            {
                // Fills ADUser with empty text and the language with "es"; an error from the inner
                // overload is wrapped again, giving "GetMovimientos: GetMovimientos: ...".
                return GetMoves(originAccountId, dateFrom, dateTo, "", "es");
            }
            catch (Exception ex)
            {
                throw new Exception("GetMovimientos: " + ex.Message);
            }
        }

        /// <summary>
        /// Obtiene el extracto bancario
        /// </summary>
        public DataTable GetMoves(string originAccountId, DateTime dateFrom, DateTime dateTo)
        {
            try
            {
                // Delegates to the string overload with the same defaults; its errors read
                // "GetMoves: GetMovimientos: ...".
                return GetMoves(originAccountId, dateFrom, dateTo, "", "es");
            }
            catch (Exception ex)
            {
                throw new Exception("GetMoves: " + ex.Message);
            }
        }

        /// <summary>
        /// Obtiene el extracto bancario
        /// </summary>
        public DataTable GetMoves(int originAccountId, DateTime dateFrom, DateTime dateTo, string ADUser, string languageCode)
        {
            try
            {
                if (ConnectionInfo == null || ConnectionInfo.Connections == null || ConnectionInfo.Connections.Id == 0)
                    throw new Exception("No se ha configurado la conexión");

                string SPName = SP_EstadosCuenta;

                Hashtable PkeyValue = new Hashtable();
                PkeyValue.Add("@IdCuentaOrigen", originAccountId);
                // Both bounds are sent as text with the time forced to 00:00:00, so the time of
                // day in dateFrom and dateTo is discarded before the procedure sees them.
                PkeyValue.Add("@FechaDesde", dateFrom.ToString("yyyy-MM-dd 00:00:00"));
                PkeyValue.Add("@FechaHasta", dateTo.ToString("yyyy-MM-dd 00:00:00"));
                PkeyValue.Add("@ADUser", ADUser);
                PkeyValue.Add("@LanguageCode", languageCode);

                DataSet mydataSet = SqlHelper.GetDataSetFromStoredProcedure(SPName, PkeyValue, ConnectionString, 0);

                // Only the first result set is returned; a null DataSet, or one with no tables,
                // gives null instead of an empty table.
                if (mydataSet != null && mydataSet.Tables.Count > 0)
                    return mydataSet.Tables[0];
                else
                    return null;
            }
            catch (Exception ex)
            {
                throw new Exception("GetMovimientos: " + ex.Message);
            }
        }

        /// <summary>
        /// Obtiene el extracto bancario
        /// </summary>
        public DataTable GetMoves(string originAccountId, DateTime dateFrom, DateTime dateTo, string ADUser, string languageCode)
        {
            try
            {
                if (ConnectionInfo == null && ConnectionInfo.Connections.Id == 0)
                    throw new Exception("No se ha configurado la conexión");

                Hashtable PkeyValue = new Hashtable();
                // The account id is passed as the string received; the other parameters and their
                // formatting match the int overload, so the two calls differ only in that value's
                // type.
                PkeyValue.Add("@IdCuentaOrigen", originAccountId);
                PkeyValue.Add("@FechaDesde", dateFrom.ToString("yyyy-MM-dd 00:00:00"));
                PkeyValue.Add("@FechaHasta", dateTo.ToString("yyyy-MM-dd 00:00:00"));
                PkeyValue.Add("@ADUser", ADUser);
                PkeyValue.Add("@LanguageCode", languageCode);

                DataSet mydataSet = SqlHelper.GetDataSetFromStoredProcedure(SP_EstadosCuenta, PkeyValue, ConnectionString, 999);
                if (mydataSet != null && mydataSet.Tables.Count > 0)
                    return mydataSet.Tables[0];
                else return null;
            }
            catch (Exception ex)
            {
                throw new Exception("GetMovimientos: " + ex.Message);
            }
        }

        /// <summary>
        /// Ejecuta el procedimiento y regresa la informacion
        /// </summary>
        /// <param name="SPName">Nombre del procedimiento</param>
        /// <param name="param">Parametros a recibir en el procedimiento</param>
        /// <returns>Datos del proceso</returns>
        private DataSet ExecuteSP(string SPName, List<SqlParameter> param)
        {
            try
            {
                DataSet dtTable = new DataSet();
                DataTable piResult = new DataTable();
                // Opens its own connection on CONFIG.SystemConnectionString, not on this object's
                // ConnectionString.
                using (SqlConnection conn = new SqlConnection(CONFIG.SystemConnectionString))
                {
                    conn.Open();

                    SqlCommand cmd = new SqlCommand(SPName, conn);
                    // A null param list throws here, before the procedure runs.
                    cmd.Parameters.AddRange(param.ToArray());
                    cmd.CommandType = CommandType.StoredProcedure;

                    SqlDataAdapter adapter = new SqlDataAdapter(cmd);
                    // Each result set the procedure returns becomes one table in dtTable.
                    adapter.Fill(dtTable);
                    adapter.Dispose();

                    conn.Close();
                }
                return dtTable;

            }
            catch (Exception ex)
            {
                throw new Exception("GetMovimientos: " + ex.Message);
            }
        }
        #endregion

        #region PERMISOS EXTERNOS

        /// <summary>
        /// Turns the licensed projects from CLS_Project.DeserializeProjects into a table with an
        /// int Id column and a string ConfigurationName column. Values are added by position, so
        /// the column order must match the Rows.Add arguments. Returns null, not an empty table,
        /// when there are no projects.
        /// </summary>
        public DataTable LoadProjectsFromLicense()
        {
            try
            {
                CoreFoundation.Chk_Net.BusinessLayer.CLS_Project piProject = new CoreFoundation.Chk_Net.BusinessLayer.CLS_Project();
                var piRows = piProject.DeserializeProjects();

                if (piRows != null && piRows.Count > 0)
                {
                    var dt = new DataTable();

                    dt.Columns.Add("Id", new int().GetType());
                    dt.Columns.Add("ConfigurationName", "".GetType());

                    foreach (var dr in piRows)
                    {
                        dt.Rows.Add(dr.Id, dr.ConfigurationName);
                    }

                    return dt;
                }
                else
                    return null;
            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("LoadProjectsFromLicense: {0}", ex.Message));
            }
        }
        #endregion

    }
}

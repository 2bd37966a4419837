/*
 * Business-layer wrapper over a data-access object for bank account statements. It lists banks,
 * accounts, account details and movements, and most queries first resolve the company key from
 * CONFIG.ProjectCode through the data-access object. It also builds the repository path of a
 * statement PDF from the loaded connection settings and copies that file into a local
 * Temp\EstadosCuenta folder, opening a network share session when the file is not visible
 * directly. The data-access object and connection settings are created once in the constructor and
 * shared by every instance method, while the static helpers copy files and name months without
 * that state.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.IO;
using LORVAVEX. MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta;
using static LORVAVEX. PROCNASA.GLOBAL;
using LORVAVEX. MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.PDFUtility;
using LORVAVEX. MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.EstadosDeCuenta;

namespace LORVAVEX. MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta
{
    public class CLS_ExternalAccountStatements_BAL
    {
        #region Variable

        /// <summary>
        /// Single data-access instance used by every query method; the ConnectionString property
        /// reads and writes its connection string directly, so setting it changes the connection
        /// for all later calls.
        /// </summary>
        private CLS_ExternalAccountStatements_DAL externalAccountStatementsDAL;
        /// <summary>
        /// Connection settings loaded once per instance; only the PDF methods use them, reading the
        /// repository path, server, domain, user and password.
        /// </summary>
        readonly CLS_Connection_Info connectionInfo;
        public string ConnectionString
        {
            get { return externalAccountStatementsDAL.ConnectionString; }
            set { externalAccountStatementsDAL.ConnectionString = value; }
        }
        #endregion
        #region Constructor
        public CLS_ExternalAccountStatements_BAL()
        {
            // If LoadConfig yields null, the PDF lookup later returns an empty string instead of
            // building a path.
            connectionInfo = CLS_Connection_Info.LoadConfig();

            externalAccountStatementsDAL = new CLS_ExternalAccountStatements_DAL();
        }
        #endregion

        #region Methods

        /// <summary>
        /// Método de acceso a datos para los bancos
        /// </summary>
        /// <returns></returns>
        public DataTable GetBank()
        {
            try
            {
                return externalAccountStatementsDAL.GetBank();
            }
            catch (Exception ex)
            {
                // Wrapping in a new Exception keeps only the original message with a text prefix;
                // the original exception type and stack trace are not passed on.
                throw new Exception("SearchSimpleButton_Click: " + ex.Message);
            }
        }
        /// <summary>
        /// Método de acceso a los datos para las cuentas
        /// </summary>
        /// <param name="BankId"></param>
        /// <returns></returns>
        public DataTable GetAccounts(int BankId)
        {
            try
            {
                // The company key is looked up again on every call, so each account query costs
                // two round trips to the data-access object.
                int KeyCompany = externalAccountStatementsDAL.GetIdCompanyByRFC(CONFIG.ProjectCode);

                return externalAccountStatementsDAL.GetAccountNumber(BankId, KeyCompany);
            }
            catch (Exception ex)
            {
                throw new Exception("SearchSimpleButton_Click: " + ex.Message);
            }
        }
        /// <summary>
        /// No company key is passed here, so the lookup is by account number alone, unlike
        /// GetIdAccountNumbersByCompany.
        /// </summary>
        public int GetIdAccountNumbers(string AccountNumber)
        {
            try
            {
                return externalAccountStatementsDAL.GetIdAccountNumbers(AccountNumber);
            }
            catch (Exception ex)
            {
                throw new Exception("GetIdAccountNumbersByCompany: " + ex.Message);
            }
        }
        public DataTable GetAccountNumbersByCompany()
        {
            try
            {
                int KeyCompany = externalAccountStatementsDAL.GetIdCompanyByRFC(CONFIG.ProjectCode);

                return externalAccountStatementsDAL.GetAccountNumbersByCompany( KeyCompany );
            }
            catch (Exception ex)
            {
                throw new Exception("GetAccountNumbersByCompany: " + ex.Message);
            }
        }
        public int GetIdAccountNumbersByCompany(string AccountNumber)
        {
            try
            {
                int KeyCompany = externalAccountStatementsDAL.GetIdCompanyByRFC(CONFIG.ProjectCode);

                return externalAccountStatementsDAL.GetIdAccountNumbersByCompany(KeyCompany,AccountNumber);
            }
            catch (Exception ex)
            {
                throw new Exception("GetIdAccountNumbersByCompany: " + ex.Message);
            }
        }
        /// <summary>
        /// Método para obtener la información del cliente asociado a la cuenta bancaria de la lista que se determinó en el filtro
        /// </summary>
        /// <param name="AccountNumber"></param>
        /// <returns></returns>
        public DataTable GetInfoAccountNumber(string AccountNumber)
        {
            try
            {
                int KeyCompany = externalAccountStatementsDAL.GetIdCompanyByRFC(CONFIG.ProjectCode);
                
                return externalAccountStatementsDAL.GetInfoAccountNumber(AccountNumber, KeyCompany);
            }
            catch (Exception ex)
            {
                throw new Exception("GetIdAccountNumbersByCompany: " + ex.Message);
            }
        }

        /// <summary>
        /// Método de acceso a los datos para los movimientos
        /// </summary>
        /// <param name="AccoundId"></param>
        /// <param name="dateFrom"></param>
        /// <param name="dateTo"></param>
        /// <returns></returns>
        public DataTable GetMoves(int AccoundId, DateTime dateFrom, DateTime dateTo)
        {
            try
            {
                return externalAccountStatementsDAL.GetMoves(AccoundId, dateFrom, dateTo);
            }
            catch (Exception ex)
            {
                throw new Exception("SearchSimpleButton_Click: " + ex.Message);
            }
        }
        /// <summary>
        /// Método de acceso a los datos para los movimientos
        /// </summary>
        /// <param name="AccoundId"></param>
        /// <param name="dateFrom"></param>
        /// <param name="dateTo"></param>
        /// <returns></returns>
        public DataTable GetMoves(string AccoundId, DateTime dateFrom, DateTime dateTo)
        {
            try
            {
                return externalAccountStatementsDAL.GetMoves(AccoundId, dateFrom, dateTo);
            }
            catch (Exception ex)
            {
                throw new Exception("GetMoves: " + ex.Message);
            }
        }

        /// <summary>
        /// Resolves the company key from a fixed literal rather than CONFIG.ProjectCode, then
        /// returns the account numbers for that company.
        /// </summary>
        public DataTable GetMoves(DateTime dateFrom, DateTime dateTo)
        {
            try
            {
                int KeyCompany = externalAccountStatementsDAL.GetIdCompanyByRFC("QAO680613E91");
                
                return externalAccountStatementsDAL.GetAccountNumber(KeyCompany);
            }
            catch (Exception ex)
            {
                throw new Exception("SearchSimpleButton_Click: " + ex.Message);
            }
        }

        /// <summary>
        /// Produces one list entry per row in table order, each being that row's ItemArray; an
        /// empty table gives an empty list, and a null table throws and is rewrapped with the
        /// ToList prefix.
        /// </summary>
        private List<Array> DataTableToList(DataTable dt)
        {
            try
            {
                List<Array> dtlist = new List<Array>();
                foreach (DataRow dr in dt.Rows)
                {
                    dtlist.Add((Array)dr.ItemArray);
                }
                return dtlist;
            }
            catch (Exception ex)
            {
                throw new Exception("ToList: " + ex.Message);
            }
        }

        #region PdfFile-Zip Methods
        /// <summary>
        /// Método para obtener el documento PDF
        /// </summary>
        /// <param name="AccountNumber"></param>
        /// <param name="KeyCompany"></param>
        /// <param name="KeyBank"></param>
        /// <param name="Month"></param>
        /// <param name="Anio"></param>
        /// <returns></returns>
        public string GetFile(string AccountNumber, string KeyCompany, string KeyBank, String Month, int Anio)
        {
            try
            {
                if (connectionInfo != null)
                {
                    if (connectionInfo.Repository != null)
                    {
                        if (!string.IsNullOrWhiteSpace(connectionInfo.Repository.Path))
                        {
                            // Example: Path "\\srv\edo", KeyCompany "ABC", KeyBank "7", Month
                            // "Enero", Anio 2024 and AccountNumber "123" give
                            // \\srv\edo\A\ABC\7\Enero20247123ABC.pdf. An empty KeyCompany makes
                            // ToCharArray()[0] throw, which is rewrapped with the GetDirectoryFile
                            // prefix.
                            string fileNameRepo = $"{connectionInfo.Repository.Path}\\{KeyCompany.ToCharArray()[0]}\\{KeyCompany}\\{KeyBank}\\{Month}{Anio}{KeyBank}{AccountNumber}{KeyCompany}.pdf";

                            return GetFile(fileNameRepo);
                        }
                    }
                }

                // A missing settings object, repository or path gives the same empty string as a
                // failed copy, so callers cannot tell these cases apart.
                return string.Empty;
            }
            catch (Exception ex)
            {
                throw new Exception("GetDirectoryFile: " + ex.Message);
            }
        }

        private string GetFile(string FileName)
        {
            try
            {
                // The temp copy keeps only the source file name under the working directory, so
                // two statements with the same name share one temp file.
                string _tempFile = Path.Combine(Directory.GetCurrentDirectory(), "Temp\\EstadosCuenta\\", new FileInfo(FileName).Name);
                Directory.CreateDirectory(Path.GetDirectoryName(_tempFile));
                try
                {
                    // The old temp copy is removed only when the source is visible locally,
                    // because the copy below in that branch does not overwrite. Any failure while
                    // deleting is ignored.
                    if (File.Exists(FileName))
                    {
                        File.Delete(_tempFile);
                    }
                }
                catch
                {

                }
                // When the source cannot be seen directly, the copy runs inside a network share
                // session and overwrites any existing temp file, since that file was not deleted
                // in this branch.
                if (!File.Exists(FileName))
                {
                    // The share copy runs only when the repository path is not itself an existing
                    // file. Otherwise nothing is copied, but the temp path is still returned.
                    if (!File.Exists(connectionInfo.Repository.Path))
                    {

                        using (new CLS_NetworkShareAccess_BAL(connectionInfo.Repository.Server, $"{connectionInfo.Repository.Domain}\\{connectionInfo.Repository.User}", connectionInfo.Repository.Password))
                        {
                            File.Copy(FileName, _tempFile, true);
                        }
                    }
                }
                else
                {
                    File.Copy(FileName, _tempFile);
                }
                return _tempFile;
            }
            catch (Exception)
            {
                // Any failure, such as a bad logon, ends up as an empty string instead of an
                // exception. Callers must check for it.
                return String.Empty;
            }
        }


        /// <summary>
        /// Uses a relative Temp/EstadosCuenta folder under the working directory. It copies only
        /// when no temp file of that name exists yet, so an earlier copy is reused even if the
        /// source has changed. Failures are rethrown with the GetFiles prefix.
        /// </summary>
        public static string CopyFile(string FileName)
        {
            try
            {
                if (!Directory.Exists("Temp/EstadosCuenta"))
                {
                    Directory.CreateDirectory("Temp/EstadosCuenta");
                }

                string _tempFile = Path.Combine(Directory.GetCurrentDirectory(), "Temp/EstadosCuenta/", new FileInfo(FileName).Name);
                if (!File.Exists(_tempFile))
                {
                    File.Copy(FileName, _tempFile);
                }
                return _tempFile;
            }
            catch (Exception ex)
            {
                throw new Exception("GetFiles: " + ex.Message);
            }
        }

        /// <summary>
        /// Maps 1 to 12 to Spanish month names, for example 3 to "Marzo". Any other number, such as
        /// 0 or 13, returns null, so callers must handle null.
        /// </summary>
        public static string GetMonthName(int MonthNum)
        {
            switch (MonthNum)
            {
                case 1: return "Enero";
                case 2: return "Febrero";
                case 3: return "Marzo";
                case 4: return "Abril";
                case 5: return "Mayo";
                case 6: return "Junio";
                case 7: return "Julio";
                case 8: return "Agosto";
                case 9: return "Septiembre";
                case 10: return "Octubre";
                case 11: return "Noviembre";
                case 12: return "Diciembre";
                default: return null;
            }
        }
        #endregion

        #endregion

        /// <summary>
        /// Returns the project list the data-access object reads from the license, with failures
        /// rethrown under the LoadProjectsFromLicence prefix.
        /// </summary>
        public DataTable GetProjects()
        {
            try
            {
                return externalAccountStatementsDAL.LoadProjectsFromLicense();
            }
            catch (Exception ex)
            {
                throw new Exception("LoadProjectsFromLicence: " + ex.Message);
            }
          
        }
    }
}

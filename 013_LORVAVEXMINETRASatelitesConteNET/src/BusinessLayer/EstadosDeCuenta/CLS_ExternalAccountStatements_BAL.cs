/*
 * Serves a bank-statement screen with bank, account and movement data, and fetches statement PDFs.
 * Most lookups pass straight to CLS_ExternalAccountStatements_DAL. The company-scoped ones first
 * turn CONFIG.ProjectCode into a company id and pass that id along. For PDFs, GetFile builds a
 * path inside the repository named in the loaded CLS_Connection_Info, copies the file into a local
 * Temp\EstadosCuenta folder and returns the local path. Most public methods rethrow failures as a
 * plain Exception whose message is a label followed by the original message.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.PDFUtility;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.EstadosDeCuenta;
using static LORVAVEX.PROCNASA.GLOBAL;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta
{
    public class CLS_ExternalAccountStatements_BAL
    {
        /// <summary>
        /// Created in the constructor and used by every data method; ConnectionString reads and
        /// writes it, so the connection string lives on this object.
        /// </summary>
        private CLS_ExternalAccountStatements_DAL externalAccountStatementsDAL;
        /// <summary>
        /// Loaded once in the constructor; only the PDF methods read it, for the repository path,
        /// server and credentials.
        /// </summary>
        private readonly CLS_Connection_Info connectionInfo;

        /// <summary>
        /// Get o Set Connection String for Content Database
        /// </summary>
        public string ConnectionString
        {
            // Forwards to the DAL without storing a copy, so setting it before the first query
            // decides which database every later call uses.
            set { externalAccountStatementsDAL.ConnectionString = value; }
            get { return externalAccountStatementsDAL.ConnectionString; }
        }

        /// <summary>
        /// Constructor DAL
        /// </summary>
        public CLS_ExternalAccountStatements_BAL()
        {
            // The config is loaded before the DAL is created, so a failing LoadConfig stops
            // construction before any data access exists.
            connectionInfo = CLS_Connection_Info.LoadConfig();
            externalAccountStatementsDAL = new CLS_ExternalAccountStatements_DAL();
        }

        public DataTable GetBank()
        {
            try
            {
                return externalAccountStatementsDAL.GetBank();
            }
            catch (Exception exc)
            {
                throw new Exception("SearchSimpleButton_Click: " + exc.Message);
            }
        }

        public DataTable GetAccounts(int BankId)
        {
            try
            {
                // The company id is looked up again on every call from the configured project
                // code, which costs one extra DAL query before the account query.
                int companyId = externalAccountStatementsDAL.GetIdCompanyByRFC(CONFIG.ProjectCode);
                return externalAccountStatementsDAL.GetAccountNumber(BankId, companyId);
            }
            catch (Exception exc)
            {
                throw new Exception("SearchSimpleButton_Click: " + exc.Message);
            }
        }

        /// <summary>
        /// Get Id Account Number from Access Table 'Nume'
        /// </summary>
        /// <param name="AccountNumber">Account Number</param>
        /// <returns>Int - Id Account Number</returns>
        public int GetIdAccountNumbers(string AccountNumber)
        {
            try
            {
                return externalAccountStatementsDAL.GetIdAccountNumbers(AccountNumber);
            }
            catch (Exception exc)
            {
                throw new Exception("GetIdAccountNumbersByCompany: " + exc.Message);
            }
        }

        public DataTable GetAccountNumbersByCompany()
        {
            try
            {
                int companyId = externalAccountStatementsDAL.GetIdCompanyByRFC(CONFIG.ProjectCode);
                return externalAccountStatementsDAL.GetAccountNumbersByCompany(companyId);
            }
            catch (Exception exc)
            {
                throw new Exception("GetAccountNumbersByCompany: " + exc.Message);
            }
        }


        /// <summary>
        /// Get Id for Account Number By Company
        /// </summary>
        /// <param name="AccountNumber"></param>
        /// <returns>Id Account Number</returns>
        public int GetIdAccountNumbersByCompany(string AccountNumber)
        {
            try
            {
                int companyId = externalAccountStatementsDAL.GetIdCompanyByRFC(CONFIG.ProjectCode);
                return externalAccountStatementsDAL.GetIdAccountNumbersByCompany(companyId, AccountNumber);
            }
            catch (Exception exc)
            {
                throw new Exception("GetIdAccountNumbersByCompany: " + exc.Message);
            }
        }

        public DataTable GetInfoAccountNumber(string AccountNumber)
        {
            try
            {
                int companyId = externalAccountStatementsDAL.GetIdCompanyByRFC(CONFIG.ProjectCode);
                return externalAccountStatementsDAL.GetInfoAccountNumber(AccountNumber, companyId);
            }
            catch (Exception exc)
            {
                throw new Exception("GetIdAccountNumbersByCompany: " + exc.Message);
            }
        }

        public DataTable GetMoves(int AccoundId, DateTime dateFrom, DateTime dateTo)
        {
            try
            {
                return externalAccountStatementsDAL.GetMoves(AccoundId, dateFrom, dateTo);
            }
            catch (Exception exc)
            {
                throw new Exception("SearchSimpleButton_Click: " + exc.Message);
            }
        }

        public DataTable GetMoves(string AccoundId, DateTime dateFrom, DateTime dateTo)
        {
            try
            {
                return externalAccountStatementsDAL.GetMoves(AccoundId, dateFrom, dateTo);
            }
            catch (Exception exc)
            {
                throw new Exception("GetMoves: " + exc.Message);
            }
        }
        public DataTable GetMoves(DateTime dateFrom, DateTime dateTo)
        {
            try
            {
                // The company is resolved from a fixed key rather than CONFIG.ProjectCode, and
                // dateFrom and dateTo are not passed on; the result is the DAL's account list for
                // that company.
                int companyId = externalAccountStatementsDAL.GetIdCompanyByRFC("AAA010101AAA");
                return externalAccountStatementsDAL.GetAccountNumber(companyId);
            }
            catch (Exception exc)
            {
                throw new Exception("SearchSimpleButton_Click: " + exc.Message);
            }
        }

        private List<Array> DataTableToList(DataTable dt)
        {
            try
            {
                List<Array> lst = new List<Array>();
                // Each row becomes its ItemArray, an object[] of column values in column order, so
                // column names are not kept.
                foreach (DataRow row in dt.Rows) { lst.Add(row.ItemArray); }
                return lst;
            }
            catch (Exception exc)
            {
                throw new Exception("ToList: " + exc.Message);
            }
        }

        public string GetFile(string AccountNumber, string KeyCompany, string KeyBank, string Month, int Anio)
        {
            try
            {
                // If the connection info, its repository or its path is missing or blank, the
                // method returns an empty string instead of throwing.
                if (connectionInfo != null)
                {
                    if (connectionInfo.Repository != null)
                    {
                        if (!String.IsNullOrWhiteSpace(connectionInfo.Repository.Path))
                        {
                            // Example: Path "R:", KeyCompany "ABC", KeyBank "BK", Month "Mayo",
                            // Anio 2024, AccountNumber "123" gives
                            // R:\A\ABC\BK\Mayo2024BK123ABC.pdf. An empty or null KeyCompany makes
                            // the first-character lookup throw, and the catch rewraps that error.
                            string RecordFilePath = String.Format("{0}\\{1}\\{2}\\{3}\\{4}{5}{6}{7}{8}.pdf", 
                                connectionInfo.Repository.Path, KeyCompany.ToCharArray()[0], KeyCompany, KeyBank, Month, Anio, KeyBank, AccountNumber, KeyCompany);
                            return GetFile(RecordFilePath);
                        }
                    }
                }
                return string.Empty;
            }
            catch (Exception exc)
            {
                throw new Exception("GetDirectoryFile: " + exc.Message);
            }
        }

        private string GetFile(string FileName)
        {
            try
            {
                
                // The local copy keeps the source file name, so statements with the same name
                // overwrite each other in Temp\EstadosCuenta under the current directory.
                string fileDestinationPath = System.IO.Path.Combine(
                   System.IO.Directory.GetCurrentDirectory(), $@"Temp\EstadosCuenta\", new System.IO.FileInfo(FileName).Name);
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(fileDestinationPath));
                
                try
                {
                    // When the source is reachable, any stale local copy is deleted first, because
                    // the copy below refuses to overwrite; a failed delete is swallowed.
                    if (System.IO.File.Exists(FileName))
                    {
                        System.IO.File.Delete(fileDestinationPath);
                    }
                }
                catch { }

                if (!System.IO.File.Exists(FileName))
                {
                    if (!System.IO.File.Exists(connectionInfo.Repository.Path))
                    {
                        using (CLS_NetworkShareAccess_BAL netShareAccess = new CLS_NetworkShareAccess_BAL(connectionInfo.Repository.Server, connectionInfo.Repository.Domain + "\\" + connectionInfo.Repository.User, connectionInfo.Repository.Password))
                        {
                            System.IO.File.Copy(FileName, fileDestinationPath, true);
                        }
                    }
                }
                else
                {
                    System.IO.File.Copy(FileName, fileDestinationPath);
                }
                return fileDestinationPath;
            }
            catch (Exception)
            {
                // Every failure, including a missing source or a locked destination, comes back as
                // an empty string, so callers must check for it rather than catch.
                return string.Empty;
            }
        }

        static public string CopyFile(string FileName)
        {
            try
            {
                // The folder is relative, so it resolves against the current directory, the same
                // base used for the destination path below.
                if (!System.IO.Directory.Exists("Temp/EstadosCuenta")) System.IO.Directory.CreateDirectory("Temp/EstadosCuenta");
                string fileDestinationPath = System.IO.Path.Combine(
                    System.IO.Directory.GetCurrentDirectory(), "Temp/EstadosCuenta/", new System.IO.FileInfo(FileName).Name);
                //Solo se puede copiar si no existe el archivo.
                if (!System.IO.File.Exists(fileDestinationPath)) System.IO.File.Copy(FileName, fileDestinationPath);
                // The path is returned even when an existing file was kept, so the result can
                // point to an older copy with the same name.
                return fileDestinationPath;
            }
            catch (Exception exc)
            {
                throw new Exception($"GetFiles: " + exc.Message);
            }
        }

        /// <summary>
        /// Maps 1 to 12 to Spanish month names, for example 5 to "Mayo"; any other number gives
        /// null.
        /// </summary>
        static public string GetMonthName(int MonthNum)
        {
            switch (MonthNum)
            {
                case 1:
                    return "Enero";
                case 2:
                    return "Febrero";
                case 3:
                    return "Marzo";
                case 4:
                    return "Abril";
                case 5:
                    return "Mayo";
                case 6:
                    return "Junio";
                case 7:
                    return "Julio";
                case 8:
                    return "Agosto";
                case 9:
                    return "Septiembre";
                case 10:
                    return "Octubre";
                case 11:
                    return "Noviembre";
                case 12:
                    return "Diciembre";
                default: return null;
            }
        }

        public DataTable GetProjects()
        {
            try
            {
                // Projects come from the DAL's license data, not from the company lookup used by
                // the account methods.
                return externalAccountStatementsDAL.LoadProjectsFromLicense();
            }
            catch (Exception exc)
            {
                throw new Exception("LoadProjectsFromLicence: " + exc.Message);
            }
        }
    }
}

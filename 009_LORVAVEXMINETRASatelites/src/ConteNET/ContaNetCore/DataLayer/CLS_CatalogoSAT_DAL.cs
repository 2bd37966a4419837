/*
 * Reads and edits the ContaNET_CatalogoSAT account catalogue for a month and year.
 * GetSimpleHelpTable and GetSimpleHelpTableForReport return the period's rows, either all columns
 * or a report subset. LoadCtasEnBalanzaPELRETIA fills the catalogue for a period through a stored
 * procedure. UpdateCodAgrupCat sets one row's grouping code and, optionally, its description.
 * GetCodigoAgrupByNumCta looks up the code for one account. Reads use m_ConnectionString, while
 * the update goes straight to the global system connection.
 */
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.DataAccess;
using System;
using System.Data;
using System.Text;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    internal class CLS_CatalogoSAT_DAL
    {
        public const string BookName = "ContaNET_CatalogoSAT";

        public string ConnectionString
        {
            get
            {
                return m_ConnectionString;
            }
            set
            {
                m_ConnectionString = value;
            }
        }

        private string m_ConnectionString;

        #region metodos

        public CLS_CatalogoSAT_DAL()
        {
            // Falls back to an empty string, not null, when no system connection is configured.
            ConnectionString = (GLOBAL.CONFIG != null && !String.IsNullOrEmpty(GLOBAL.CONFIG.SystemConnectionString)) ? GLOBAL.CONFIG.SystemConnectionString : "";
        }

        public DataTable GetSimpleHelpTable(string Mes, int Anio)
        {
            try
            {
                int mesPeriodo;
                // Unparseable or null month becomes 0, matching only MESPERIODO=0.
                int.TryParse(Mes, out mesPeriodo);
                String mBookHeaderName = Functions.GetHeaderTableName(BookName);
                String strQuery = "SELECT * FROM " + mBookHeaderName;
                strQuery = strQuery + " WHERE (MESPERIODO=" + mesPeriodo + " AND ANIOPERIODO =" + Anio + " AND num_doc > 0) ";
                DataTable dt = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strQuery, m_ConnectionString);
                return dt;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        public bool LoadCtasEnBalanzaPELRETIA(string Mes, string Anio)
        {
            try
            {
                bool result = false;
                string qry = "EXEC usp_RPT_CONTANET_INTERFAZINSYSTNASA_CATALOGOCTASENBALANZA";
                // Month goes before year here, the reverse of the folios procedure call. Both are
                // quoted with inner quotes doubled, and null becomes an empty string.
                qry = qry + " \'" + (Mes ?? String.Empty).Replace("'", "''") + "\' , \'" + (Anio ?? String.Empty).Replace("'", "''") + "\'";
                DataTable dt = SqlHelper.ExecuteDatatable(qry, m_ConnectionString);

                // True only when the procedure returns at least one row.
                if (dt != null && dt.Rows.Count > 0)
                {
                    result = true;
                }
                return result;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public int UpdateCodAgrupCat(int Id, string CodAgrup, string NomCtaEnCat)
        {
            try
            {
                String descripcionCuenta = string.Empty;
                // A blank or whitespace name leaves DescripcionCuenta unchanged; otherwise the SET
                // clause gains a second assignment with quotes doubled.
                if (!String.IsNullOrWhiteSpace(NomCtaEnCat))
                {
                    descripcionCuenta = string.Format(", DescripcionCuenta='{0}'", NomCtaEnCat.Replace("'", "''"));
                }
                String mBookHeaderName = Functions.GetHeaderTableName(BookName);
                // A blank code is stored as an empty string literal, not NULL. For Id 12, CodAgrup
                // "101.01" and a blank name, this gives UPDATE <table> set CodigoAgrupSAT='101.01'
                // where Num_doc=12.
                String strQuery = string.Format("UPDATE {0} set CodigoAgrupSAT={1} {2} where Num_doc={3}", mBookHeaderName, (String.IsNullOrWhiteSpace(CodAgrup) ? "''" : "'" + CodAgrup.Replace("'", "''") + "'"), descripcionCuenta, Id);
                // Uses GLOBAL.CONFIG directly rather than ConnectionString, so a value assigned to
                // the property does not affect this update, and GLOBAL.CONFIG must be non-null.
                int result = SqlHelper.ExecuteNonQuery(strQuery, PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
                return result;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public String GetCodigoAgrupByNumCta(String NumCta, String Mes, int Anio)
        {
            try
            {
                CLS_MAESTRA postBook = new CLS_MAESTRA();
                // The header table name comes from a CLS_MAESTRA instance here, and the method
                // returns an empty string if that name is empty.
                String strTBLHeaderName = postBook.GetHeaderTableName(BookName);
                if (!String.IsNullOrEmpty(strTBLHeaderName))
                {
                    StringBuilder query = new StringBuilder();

                    query.AppendLine(String.Format("SELECT TOP 1 CodigoAgrupSAT FROM {0}", strTBLHeaderName));
                    // Mes is compared as a quoted string while Anio is numeric. TOP 1 without
                    // ORDER BY takes whichever matching row the server returns first.
                    query.AppendLine(String.Format("WHERE (NUM_DOC > 0) AND (NUMCUENTA = '{0}') AND (MesPeriodo ='{1}') AND (AnioPeriodo = {2}) ", (NumCta ?? String.Empty).Replace("'", "''"), (Mes ?? String.Empty).Replace("'", "''"), Anio));
                    // A NULL result comes back as DBNull, which converts to an empty string.
                    String CodigoAgrupSAT = Convert.ToString(SqlHelper.ExecuteScalar(query.ToString(), m_ConnectionString));
                    if (String.IsNullOrEmpty(CodigoAgrupSAT))
                    {
                        CodigoAgrupSAT = String.Empty;
                    }
                    return CodigoAgrupSAT;
                }
            }
            catch (Exception e)
            {
                // Rethrows with only the original message, so the exception type and inner details
                // are not kept.
                throw new Exception(e.Message);
            }
            // Reached only when the header table name came back empty.
            return String.Empty;
        }

        public DataTable GetSimpleHelpTableForReport(string Mes, int Anio)
        {
            try
            {
                int mesPeriodo;
                // Unparseable month becomes 0, as in GetSimpleHelpTable.
                int.TryParse(Mes, out mesPeriodo);
                String mBookHeaderName = Functions.GetHeaderTableName(BookName);
                // Report subset with display aliases, filtered the same way as GetSimpleHelpTable.
                String strQuery = "SELECT VersionDocumentoSAT [Version],RFCcontribuyente[RFC],";
                strQuery += "MesPeriodo,ANIOPERIODO,NumCuenta [Cuenta],DescripcionCuenta [Descripción Cuenta],CodigoAgrupSAT[Código Agrupador SAT],";
                strQuery += "Naturaleza,NivelCuenta [Nivel] ";
                strQuery = strQuery + "FROM " + mBookHeaderName;
                strQuery = strQuery + " WHERE (MESPERIODO=" + mesPeriodo + " AND ANIOPERIODO =" + Anio + " AND num_doc > 0) ";
                DataTable dt = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strQuery, m_ConnectionString);
                return dt;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion metodos
    }
}

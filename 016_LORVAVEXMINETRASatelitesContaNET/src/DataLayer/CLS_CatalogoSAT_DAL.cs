/*
 * Reads and maintains the ContaNET_CatalogoSAT book, the per-period account catalog holding each
 * account's number, description and grouping code. Period queries filter on MesPeriodo,
 * AnioPeriodo and num_doc > 0. LoadCtasEnBalanzaPELRETIA fills a period through a stored
 * procedure, and UpdateCodAgrupCat rewrites one row's grouping code and, optionally, its
 * description. GetCodigoAgrupByNumCta looks up a single code. Text values built into SQL pass
 * through EscapeSqlText, and the constructor falls back to an empty connection string when the
 * global configuration has none.
 */
using System;
using System.Data;
using LORVAVEX.PROCNASA.DataAccess;
using System.Text;
using LORVAVEX.PROCNASA;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.EntityLayer;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer
{
    internal class CLS_CatalogoSAT_DAL
    {
        #region Constantes
            public const string BookName = "ContaNET_CatalogoSAT";

        #endregion

        #region Variables
            private string m_ConnectionString;
        #endregion
        #region Propiedades
            public string ConnectionString
            {
                get { return m_ConnectionString; }
                set { m_ConnectionString = value; }
            }
        #endregion
        #region Constructor
            public CLS_CatalogoSAT_DAL()
            {
                this.ConnectionString = (LORVAVEX.PROCNASA.GLOBAL.CONFIG!=null && !string.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) ? LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString : "");
            }
        #endregion

        #region Metodos

        public DataTable GetSimpleHelpTable(string Mes,int Anio)
        {
            try
            {
                string strTablaHeader = Functions.GetHeaderTableName(BookName);
                string strSqlDT = "SELECT * FROM " + strTablaHeader;
                // Mes is normalised by int.Parse, so "07" matches MESPERIODO=7, and a non-numeric
                // month throws before the query runs.
                strSqlDT = strSqlDT + " WHERE (MESPERIODO=" + int.Parse(Mes).ToString() + " AND ANIOPERIODO =" + Anio.ToString() + " AND num_doc > 0) ";

                DataTable dtResult = SqlHelper.ExecuteDatatable(strSqlDT, m_ConnectionString);
                return dtResult;
            }
            catch(Exception Ex) { throw Ex; }
        }

        public bool LoadCtasEnBalanzaPELRETIA(string Mes, string Anio)
        {
            try
            {
                bool blnResultado = false;
                string strSQL = "EXEC usp_RPT_CONTANET_INTERFAZINSYSTNASA_CATALOGOCTASENBALANZA";
                // Here the month is sent first and the year second, both as quoted text without
                // numeric parsing.
                strSQL = strSQL + " '" + EscapeSqlText(Mes) + "' , '" + EscapeSqlText(Anio) + "'";
                DataTable dtAuxCtas = SqlHelper.ExecuteDatatable(strSQL, m_ConnectionString);
                // The result is true only when the procedure returns at least one row.
                if (dtAuxCtas != null && dtAuxCtas.Rows.Count > 0)
                {
                    blnResultado = true;
                }
                return blnResultado;
            }
            catch (Exception Ex) { throw Ex; }
        }

        public int UpdateCodAgrupCat(int Id, string CodAgrup, string NomCtaEnCat)
        {
            try
            {
                string NomCtaAux = string.Empty;
                // A null, empty or whitespace-only name leaves DescripcionCuenta untouched; any
                // other value adds a second SET clause.
                if (!string.IsNullOrWhiteSpace(NomCtaEnCat))
                {
                    NomCtaAux = string.Format(", DescripcionCuenta='{0}'", EscapeSqlText(NomCtaEnCat));
                }

                string strTablaHeader = Functions.GetHeaderTableName(CLS_CatalogoSAT_DAL.BookName);

                // A blank CodAgrup writes an empty string, not NULL. For Id 12, CodAgrup "A1" and
                // name "Caja" the text is "UPDATE <table> set CodigoAgrupSAT='A1' ,
                // DescripcionCuenta='Caja' where Num_doc=12".
                string sql = string.Format("UPDATE {0} set CodigoAgrupSAT={1} {2} where Num_doc={3}", strTablaHeader, (string.IsNullOrWhiteSpace(CodAgrup) ? "''" : "'" + EscapeSqlText(CodAgrup) + "'"), NomCtaAux, Id);
                // This call uses the global connection string directly, so a value assigned to
                // ConnectionString does not apply to the update. The method returns whatever
                // ExecuteNonQuery reports.
                return SqlHelper.ExecuteNonQuery(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
            }
            catch (Exception ErrorEx)
            {
                throw ErrorEx;
            }
        }

        public string GetCodigoAgrupByNumCta(string NumCta, string Mes, int Anio)
        {
            try
            {
                CLS_MAESTRA eBookManager = new CLS_MAESTRA();
                string strTablaHeader = eBookManager.GetHeaderTableName(CLS_CatalogoSAT_DAL.BookName);
                if (!string.IsNullOrEmpty(strTablaHeader))
                {
                    #region Texto SQL
                        StringBuilder qry = new StringBuilder();
                        qry.AppendLine(string.Format("SELECT TOP 1 CodigoAgrupSAT FROM {0}", strTablaHeader));
                        // Mes is compared as quoted text exactly as given, unlike the help-table
                        // queries that parse it to an integer. TOP 1 returns a single code even if
                        // the account appears more than once in the period.
                        qry.AppendLine(string.Format("WHERE (NUM_DOC > 0) AND (NUMCUENTA = '{0}') AND (MesPeriodo ='{1}') AND (AnioPeriodo = {2}) ", EscapeSqlText(NumCta), EscapeSqlText(Mes), Anio));
                    #endregion
                    // A DBNull or missing result comes back as null here and is turned into an
                    // empty string below.
                    string strresultado = SqlHelper.ExecuteScalar(qry.ToString(), this.m_ConnectionString) as string;

                    if (string.IsNullOrEmpty(strresultado))
                    {
                        strresultado = string.Empty;
                    }

                    return strresultado;
                }
            }
            catch (Exception Ex) { throw new Exception(Ex.Message); }

            // Reached only when no header table is found, so a missing table yields an empty code
            // rather than an exception. Query errors reach callers as a new Exception carrying
            // only the original message.
            return string.Empty;
        }

        public DataTable GetSimpleHelpTableForReport(string Mes, int Anio)
        {
            try
            {
                string strTablaHeader = Functions.GetHeaderTableName(BookName);
                string strSqlDT = "SELECT VersionDocumentoSAT [Version],RFCcontribuyente[RFC],";
                // Columns get display aliases, for example CodigoAgrupSAT is shown as Código
                // Agrupador SAT.
                strSqlDT += "MesPeriodo,ANIOPERIODO,NumCuenta [Cuenta],DescripcionCuenta [Descripción Cuenta],CodigoAgrupSAT[Código Agrupador SAT],";
                strSqlDT += "Naturaleza,NivelCuenta [Nivel] ";
                strSqlDT = strSqlDT + "FROM " + strTablaHeader;
                strSqlDT = strSqlDT + " WHERE (MESPERIODO=" + int.Parse(Mes).ToString() + " AND ANIOPERIODO =" + Anio.ToString() + " AND num_doc > 0) ";

                DataTable dtResult = SqlHelper.ExecuteDatatable(strSqlDT, m_ConnectionString);
                return dtResult;
            }
            catch (Exception Ex) { throw Ex; }
        }

        private static string EscapeSqlText(string Value)
        {
            return string.IsNullOrEmpty(Value) ? string.Empty : Value.Replace("'", "''");
        }
        #endregion

    }
}

/*
 * Reads and updates the ContaNET_CatalogoSAT book, which holds per-period account rows with a
 * CodigoAgrupSAT code. GetSimpleHelpTable and GetSimpleHelpTableForReport filter by numeric month,
 * year and num_doc > 0. LoadCtasEnBalanzaPELRETIA runs a stored procedure for a period.
 * UpdateCodAgrupCat edits one row by num_doc, and GetCodigoAgrupByNumCta looks up the code for an
 * account. The connection string defaults to an empty string rather than null when GLOBAL.CONFIG
 * has none. UpdateCodAgrupCat reads GLOBAL.CONFIG directly instead of this setting.
 */
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.DataAccess;
using System;
using System.Data;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    internal class CLS_CatalogoSAT_DAL
    {
        public const string BookName = "ContaNET_CatalogoSAT";
        private string m_ConnectionString;
        public string ConnectionString
        {
            get { return this.m_ConnectionString; }
            set { this.m_ConnectionString = value; }
        }
        public CLS_CatalogoSAT_DAL()
        {
            this.ConnectionString = GLOBAL.CONFIG != null && !string.IsNullOrEmpty(GLOBAL.CONFIG.SystemConnectionString) ? GLOBAL.CONFIG.SystemConnectionString : "";
        }
        public DataTable GetSimpleHelpTable(string Mes,int Anio)
        {
            try
            {
                string tableName = Functions.GetHeaderTableName(BookName);
                string sql = "SELECT * FROM " + tableName;
                sql += " WHERE (MESPERIODO=" + Convert.ToInt32(Mes) + " AND ANIOPERIODO =" + Anio + " AND num_doc > 0) ";
                return SqlHelper.ExecuteDatatable(sql, this.m_ConnectionString);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// The month is passed before the year, the opposite order to UpdateAuxFolNumPolDate. Both
        /// values are quoted with single quotes doubled, and a null value becomes ''. The method
        /// returns true only if the procedure returns rows.
        /// </summary>
        public bool LoadCtasEnBalanzaPELRETIA(string Mes, string Anio)
        {
            try
            {
                bool result = false;

                string sql = "EXEC usp_RPT_CONTANET_INTERFAZINSYSTNASA_CATALOGOCTASENBALANZA";
                sql +=" '" + (Mes ?? "").Replace("'", "''") + "' , '" + (Anio ?? "").Replace("'", "''") + "'";
                DataTable dt = SqlHelper.ExecuteDatatable(sql, this.m_ConnectionString);

                if(dt != null && dt.Rows.Count > 0) {
                    result = true;
                }

                return result;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Returns the affected-row count from ExecuteNonQuery, so an Id with no matching num_doc
        /// gives 0. It connects with GLOBAL.CONFIG.SystemConnectionString, so assigning
        /// ConnectionString has no effect here, and a null GLOBAL.CONFIG throws.
        /// </summary>
        public int UpdateCodAgrupCat(int Id,string CodAgrup, string NomCtaEnCat) {
            try
            {
                string nombreCueta = string.Empty;
                // The description is changed only when NomCtaEnCat has non-blank text. For
                // example, "Caja" adds ", DescripcionCuenta='Caja'", and null or spaces leave the
                // description as it is.
                if(!string.IsNullOrWhiteSpace(NomCtaEnCat)){
                    nombreCueta = string.Format(", DescripcionCuenta='{0}'",NomCtaEnCat.Replace("'", "''"));
                }
                string tablename = Functions.GetHeaderTableName(BookName);
                // A blank CodAgrup writes an empty string rather than NULL. For example, Id 15
                // with code "101.01" builds: UPDATE table set CodigoAgrupSAT='101.01' where
                // Num_doc=15.
                string StrSentence = string.Format("UPDATE {0} set CodigoAgrupSAT={1} {2} where Num_doc={3}", tablename, (String.IsNullOrWhiteSpace(CodAgrup) ? "''" : "'" + CodAgrup.Replace("'", "''") + "'"),nombreCueta, Id);
                return SqlHelper.ExecuteNonQuery(StrSentence, GLOBAL.CONFIG.SystemConnectionString);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// Mes is compared here as a quoted string, not as a number as in the other queries. The
        /// method returns an empty string when the header table is not found, when no row matches,
        /// or when the scalar is not a string.
        /// </summary>
        public string GetCodigoAgrupByNumCta(string NumCta,string Mes,int Anio)
        {
            try
            {
                CLS_MAESTRA Maestra = new CLS_MAESTRA();
                string TableName = Maestra.GetHeaderTableName(BookName);
                if (!string.IsNullOrEmpty(TableName))
                {
                    System.Text.StringBuilder sb = new System.Text.StringBuilder();
                    sb.AppendLine(string.Format("SELECT TOP 1 CodigoAgrupSAT FROM {0}", TableName));
                    sb.AppendLine(string.Format("WHERE (NUM_DOC > 0) AND (NUMCUENTA = '{0}') AND (MesPeriodo ='{1}') AND (AnioPeriodo = {2}) ",(NumCta ?? "").Replace("'", "''"),(Mes ?? "").Replace("'", "''"),Anio));
                    var a = SqlHelper.ExecuteScalar(sb.ToString(), m_ConnectionString) as string;
                    if (string.IsNullOrEmpty(a))
                    { a = string.Empty; }
                    return a;
                }
            }
            catch (Exception ex) {
                // Only the message of the original exception is carried into the new one.
                throw new Exception(ex.Message);
            }
            return string.Empty;
        }

        public DataTable GetSimpleHelpTableForReport(string Mes, int Anio)
        {
            try
            {
                string tableName = Functions.GetHeaderTableName(BookName);
                string sql = "SELECT VersionDocumentoSAT [Version],RFCcontribuyente[RFC],";
                sql += "MesPeriodo,ANIOPERIODO,NumCuenta [Cuenta],DescripcionCuenta [Descripción Cuenta],CodigoAgrupSAT[Código Agrupador SAT],";
                sql += "Naturaleza,NivelCuenta [Nivel] ";
                sql += "FROM " + tableName;
                sql += " WHERE (MESPERIODO=" + Convert.ToInt32(Mes) + " AND ANIOPERIODO =" + Anio + " AND num_doc > 0) ";
                return SqlHelper.ExecuteDatatable(sql, this.m_ConnectionString);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}

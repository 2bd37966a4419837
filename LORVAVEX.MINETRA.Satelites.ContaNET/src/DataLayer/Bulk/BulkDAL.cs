// Bulk loading of eBook tables for BulkBAL (structure, SqlBulkCopy insert, folio update).
using System.Data;
using System.Data.SqlClient;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using static LORVAVEX.PROCNASA.GLOBAL;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.Bulk
{
    public class BulkDAL
    {
        /// <summary>Empty table with the columns of the book's header (type 1) or detail (type 0) table.</summary>
        public DataTable BulkStructure(string BookName, int type)
        {
            var maestra = new CLS_MAESTRA() { ConnectionString = CONFIG.SystemConnectionString };
            string table = type == 1 ? maestra.GetHeaderTableName(BookName) : maestra.GetDetailTableName(BookName);
            var dt = new DataTable(table);
            using (var cn = new SqlConnection(CONFIG.SystemConnectionString))
            using (var da = new SqlDataAdapter("SELECT * FROM " + table + " WHERE 1 = 0", cn))
                da.FillSchema(dt, SchemaType.Source);
            dt.PrimaryKey = null; dt.Constraints.Clear(); // the server numbers CVE_ENC; new rows carry none
            foreach (DataColumn c in dt.Columns) { c.AutoIncrement = false; c.ReadOnly = false; c.AllowDBNull = true; }
            return dt;
        }

        public void BulkInsert(DataTable Data, string TableName, string ConnectionString)
        {
            using (var bulk = new SqlBulkCopy(ConnectionString) { DestinationTableName = TableName })
            {
                foreach (DataColumn c in Data.Columns) bulk.ColumnMappings.Add(c.ColumnName, c.ColumnName);
                bulk.WriteToServer(Data);
            }
        }

        /// <summary>Advances the book's current folio by the rows just inserted.</summary>
        public void UpdateFolAct(int Cve_bloq, int Count)
        {
            using (var cn = new SqlConnection(CONFIG.SystemConnectionString))
            using (var cmd = new SqlCommand("UPDATE DBCONF_BLOQ SET FOL_ACT = FOL_ACT + @n WHERE CVE_BLOQ = @c", cn))
            {
                cmd.Parameters.AddWithValue("@n", Count);
                cmd.Parameters.AddWithValue("@c", Cve_bloq);
                cn.Open();
                cmd.ExecuteNonQuery();
            }
        }
    }
}

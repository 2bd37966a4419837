// Data access of the PapelTrabajoERP book for CLS_PapelTrabajoERP_BAL.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA.BackgroundTask;
using static LORVAVEX.PROCNASA.GLOBAL;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta
{
    /// <summary>
    /// Runs SQL against the header table of the PapelTrabajoERP book, whose name is looked up
    /// through CLS_MAESTRA when an instance is built. Every query passes through Command, which
    /// binds the Hashtable entries as parameters. Fill and Execute then run it on a new connection
    /// that is disposed when the call ends. The table name is joined into the SQL text, so
    /// HeaderTableName must be set before any query runs. If the system connection string is empty
    /// at construction, both ConnectionString and HeaderTableName stay null.
    /// </summary>
    public class CLS_PapelTrabajoERP_DAL
    {
        public const string BookName = "PapelTrabajoERP";
        public string ConnectionString { get; set; }
        public string HeaderTableName;

        public CLS_PapelTrabajoERP_DAL()
        {
            // The table name is resolved only when a connection string is configured, so an
            // instance built before configuration holds no table name.
            if (!string.IsNullOrEmpty(CONFIG.SystemConnectionString))
            {
                ConnectionString = CONFIG.SystemConnectionString;
                HeaderTableName = new CLS_MAESTRA().GetHeaderTableName(BookName);
            }
        }

        SqlCommand Command(SqlConnection cn, string text, Hashtable parameters, CommandType type)
        {
            // A CommandTimeout of 0 lets the command run with no time limit, which suits long
            // deletes and stored procedures.
            var cmd = new SqlCommand(text, cn) { CommandType = type, CommandTimeout = 0 };
            // Each key is used as the parameter name as it stands, so keys must carry their "@". A
            // null value is sent as DBNull.Value, because a parameter whose Value is null is
            // treated as not supplied.
            if (parameters != null)
                foreach (DictionaryEntry p in parameters) cmd.Parameters.AddWithValue(p.Key.ToString(), p.Value ?? DBNull.Value);
            return cmd;
        }

        DataSet Fill(string text, Hashtable parameters, CommandType type)
        {
            var ds = new DataSet();
            // The connection is never opened here, because SqlDataAdapter.Fill opens and closes it
            // itself; Execute has to open it explicitly.
            using (var cn = new SqlConnection(ConnectionString))
            using (var da = new SqlDataAdapter(Command(cn, text, parameters, type)))
                da.Fill(ds);
            return ds;
        }

        int Execute(string text, Hashtable parameters)
        {
            // Returns the number of rows affected, which the delete methods ignore.
            using (var cn = new SqlConnection(ConnectionString))
            using (var cmd = Command(cn, text, parameters, CommandType.Text)) { cn.Open(); return cmd.ExecuteNonQuery(); }
        }

        public DataTable GetDatatableStoreProcedure(string StoredProcedure, Hashtable Parameters)
        {
            var ds = GetDataSetStoreProcedure(StoredProcedure, Parameters);
            // A procedure that returns no result set yields an empty table instead of null, so
            // callers can read Rows without a check.
            return ds.Tables.Count > 0 ? ds.Tables[0] : new DataTable();
        }

        /// <summary>
        /// With CommandType.StoredProcedure the text is the procedure's name, and the Hashtable
        /// supplies its parameters.
        /// </summary>
        public DataSet GetDataSetStoreProcedure(string StoredProcedure, Hashtable Parameters) =>
            Fill(StoredProcedure, Parameters, CommandType.StoredProcedure);

        /// <summary>Origin accounts that appear in the workpapers of the period and origin.</summary>
        public DataTable GetAccountNumbers(DateTime startDate, DateTime endDate, string Origen) =>
            Fill("SELECT DISTINCT CuentaOrigen FROM " + HeaderTableName +
                 " WHERE NUM_DOC > 0 AND FechaPago >= @ini AND FechaPago < @fin AND Tipo = @origen",
                 new Hashtable { { "@ini", startDate.Date }, { "@fin", endDate.Date.AddDays(1) }, { "@origen", Origen } },
                 CommandType.Text).Tables[0];

        /// <summary>Workpaper rows of one invoice UUID, as XML.</summary>
        public string GetXML(string UUID)
        {
            // Only rows with NUM_DOC above zero are returned, the same filter that
            // GetAccountNumbers applies.
            var dt = Fill("SELECT * FROM " + HeaderTableName + " WHERE NUM_DOC > 0 AND UUDFactura = @uuid",
                          new Hashtable { { "@uuid", UUID } }, CommandType.Text).Tables[0];
            // WriteXml names each row element after the table, so renaming it makes every row
            // appear as a PapelTrabajoERP element.
            dt.TableName = BookName;
            using (var sw = new StringWriter()) { dt.WriteXml(sw); return sw.ToString(); }
        }

        /// <summary>Deletes the rows whose ERP reference is about to be uploaded again.</summary>
        public void DeleteBeforeUpload(CLS_BackgroundCallBack CallBack, List<string> ListKeys)
        {
            // A null list is treated as empty. Each key gets its own DELETE on its own connection,
            // with no transaction spanning them, so an error midway leaves the earlier keys
            // already deleted.
            foreach (string key in ListKeys ?? new List<string>())
                Execute("DELETE FROM " + HeaderTableName + " WHERE ReferenciaERP = @key", new Hashtable { { "@key", key } });
        }

        /// <summary>Deletes the rows of one type, numbered below beforeDoc, whose payment date falls in the range uploaded again.</summary>
        public void DeleteByDateBeforeUpload(CLS_BackgroundCallBack CallBack, string type, string startDate, string endDate, int beforeDoc) =>
            Execute("DELETE FROM " + HeaderTableName + " WHERE Tipo = @type AND FechaPago >= @ini AND FechaPago < @fin AND NUM_DOC < @doc",
                    new Hashtable { { "@type", type }, { "@ini", DateTime.Parse(startDate).Date }, { "@fin", DateTime.Parse(endDate).Date.AddDays(1) }, { "@doc", beforeDoc } });
    }
}

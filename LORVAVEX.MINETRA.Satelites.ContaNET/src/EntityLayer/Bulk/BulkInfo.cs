/*
 * Holds one in-memory bulk batch: book name, running folio counter, table type, row table and book
 * key.
 */
using System.Data;


namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.Bulk
{
    public class BulkInfo
    {
        public string BookName { get; set; }
        public int Id { get; set; }
        public int Type { get; set; }
        public DataTable Data { get; set; }
        public double Cve_bloq { get; set; }
    }
}

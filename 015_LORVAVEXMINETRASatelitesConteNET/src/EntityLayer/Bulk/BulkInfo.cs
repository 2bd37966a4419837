using System;
using System.Data;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.Bulk
{
    /// <summary>
    /// esta clase recibirá los resultados de la conciliación de Erp 
    /// para guardar en la base de datos
    /// </summary>
    public class BulkInfo
    {
        /// <summary>
        /// Rows to be written in bulk under HeaderTableName.
        /// </summary>
        public DataTable Data { get; set; }
        /// <summary>
        /// id del proceso de erp
        /// </summary>
        public int  Id { get; set; }
        public string BookName { get; set; }
        public int Cve_bloq { get; set; }

        /// <summary>
        /// Nombre de la tabla a insertar
        /// </summary>
        public string HeaderTableName { get; set; }
        /// <summary>
        /// Determina si el bulk info se guarda en tabla Temporal o no
        /// </summary>
        public int Type { get; set; }

    }
}

/*
 * Stores and reads the general configuration record of the ContaNET_ConfigGral book. Insert and
 * Update build the same six-field list and pass it to Functions.InsertinBook or
 * Functions.UpdateinBook with the instance connection string, and Update targets the row by the
 * entity's Id. The read methods ignore ConnectionString and query
 * GLOBAL.CONFIG.SystemConnectionString directly. The static GetEntityObject(DataRow) converts a
 * row into a CLS_GeneralConfigEntity and is used by the instance GetEntityObject. Read failures
 * are written to the console and rethrown with a message prefixed by the method name.
 */
namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
    using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
    using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;
    using LORVAVEX.PROCNASA;
    using LORVAVEX.PROCNASA.DataAccess;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Windows.Forms;

    internal class CLS_GeneralConfigDAL
    {
        public const string BookName = "ContaNET_ConfigGral";
        private string m_ConnectionString;

        public CLS_GeneralConfigDAL()
        {
            if ((GLOBAL.CONFIG != null) && !string.IsNullOrEmpty(GLOBAL.CONFIG.SystemConnectionString))
            { this.m_ConnectionString = GLOBAL.CONFIG.SystemConnectionString; }
        }

        public string ConnectionString
        {
            get { return this.m_ConnectionString; }
            set { this.m_ConnectionString = value; }
        }

        /// <summary>
        /// ImportProcess comes from the parameter and is stored as NUMERICO; the entity's own
        /// ImportProcess property is not read here. The method returns whatever InsertinBook
        /// returns.
        /// </summary>
        public int Insert(CLS_GeneralConfigEntity GeneralConfigEntity, string ImportProcess)
        {
            if (GeneralConfigEntity != null)
            {
                List<CLS_FieldValues> Fields = new List<CLS_FieldValues>();
                Fields.Add(new CLS_FieldValues("RFCcliente", GeneralConfigEntity.RFCcliente.ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Ninguno));
                Fields.Add(new CLS_FieldValues("PathArchivosXML", GeneralConfigEntity.PathArchivosXML.ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Ninguno));
                Fields.Add(new CLS_FieldValues("ImportProcess", ImportProcess, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                Fields.Add(new CLS_FieldValues("IdProyectoEspirit", GeneralConfigEntity.IdProyectoEspirit.ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                // The Version enum is stored as its underlying number, so a member with value 2 is
                // written as "2".
                Fields.Add(new CLS_FieldValues("Version", Convert.ToInt32(GeneralConfigEntity.Version).ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                Fields.Add(new CLS_FieldValues("PathImport", GeneralConfigEntity.PathImport.ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Ninguno));
                int num = Functions.InsertinBook(BookName, Fields, null, this.m_ConnectionString);
                return num;
            }
            throw new Exception("No recibi la información de la configuración general que se desea regisrar.");
        }

        /// <summary>
        /// GeneralConfigEntity.Id selects the row to update, so the entity should come from
        /// GetEntityObject, where Id is read from num_doc. An Id of 0 comes from a row with a null
        /// num_doc.
        /// </summary>
        public int Update(CLS_GeneralConfigEntity GeneralConfigEntity, string ImportProcess)
        {
            if (GeneralConfigEntity != null)
            {
                List<CLS_FieldValues> Fields = new List<CLS_FieldValues>();
                Fields.Add(new CLS_FieldValues("RFCcliente", GeneralConfigEntity.RFCcliente.ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Ninguno));
                Fields.Add(new CLS_FieldValues("PathArchivosXML", GeneralConfigEntity.PathArchivosXML.ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Ninguno));
                Fields.Add(new CLS_FieldValues("ImportProcess", ImportProcess, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                Fields.Add(new CLS_FieldValues("IdProyectoEspirit", GeneralConfigEntity.IdProyectoEspirit.ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                Fields.Add(new CLS_FieldValues("Version", Convert.ToInt32(GeneralConfigEntity.Version).ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                Fields.Add(new CLS_FieldValues("PathImport", GeneralConfigEntity.PathImport.ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Ninguno));
                int num = Functions.UpdateinBook(BookName, Fields, null, GeneralConfigEntity.Id, this.m_ConnectionString);
                return num;
            }
            throw new Exception("No recibi la información de la configuración general que se desea regisrar.");
        }

        /// <summary>
        /// Returns only the first row when several have num_doc &gt; 0, and null when none do. A
        /// missing header table throws inside the try, so the caller sees it re-wrapped as
        /// "ContaNET_ConfigGral.GetEntityObject: No encontré la tabla...".
        /// </summary>
        public CLS_GeneralConfigEntity GetEntityObject()
        {
            CLS_GeneralConfigEntity entityObject = null;
            entityObject = null;
            try
            {
                string headerTableName = Functions.GetHeaderTableName(BookName, GLOBAL.CONFIG.SystemConnectionString);
                if (!string.IsNullOrEmpty(headerTableName))
                {
                    DataTable table = SqlHelper.ExecuteDatatable(string.Format("SELECT * FROM {0} WHERE num_doc > 0", headerTableName), GLOBAL.CONFIG.SystemConnectionString);
                    if ((table != null) && (table.Rows.Count > 0))
                    { return GetEntityObject(table.Rows[0]); }
                }
                else
                { throw new Exception(string.Format("No encontré la tabla de encabezado del book {0}", BookName)); }
            }
            catch (Exception ex)
            {
                string str2 = string.Format("{0}.GetEntityObject: {1}", BookName, ex.Message);
                Console.WriteLine(str2);
                throw new Exception(str2);
            }
            return entityObject;
        }

        /// <summary>
        /// DBNull columns become "" or 0, and a 0 is cast directly to ENUM_ImportProcess and
        /// ENUM_Version. A null row, or a row without one of these columns, throws. The error is
        /// re-thrown with the prefix "CLS_ConfigGralDAL.GetEntityObject:".
        /// </summary>
        public static CLS_GeneralConfigEntity GetEntityObject(DataRow Row)
        {
            try
            {
                if (Row != null)
                {
                    return new CLS_GeneralConfigEntity {
                        Id = (Row["num_doc"] != DBNull.Value) ? Convert.ToInt32(Row["num_doc"]) : 0,
                        RFCcliente = (Row["RFCcliente"] != DBNull.Value) ? Convert.ToString(Row["RFCcliente"]) : "",
                        PathArchivosXML = (Row["PathArchivosXML"] != DBNull.Value) ? Convert.ToString(Row["PathArchivosXML"]) : "",
                        IdProyectoEspirit = (Row["IdProyectoEspirit"] != DBNull.Value) ? Convert.ToInt32(Row["IdProyectoEspirit"]) : 0,
                        ImportProcess = (ENUM_ImportProcess)((Row["ImportProcess"] != DBNull.Value) ? Convert.ToInt32(Row["ImportProcess"]) : 0),
                        Version = (ENUM_Version)((Row["Version"] != DBNull.Value) ? Convert.ToInt32(Row["Version"]) : 0),
                        PathImport = (Row["PathImport"] != DBNull.Value) ? Convert.ToString(Row["PathImport"]) : ""
                    };
                }
                throw new Exception("No recibí el parámetro correctamente.");
            }
            catch (Exception ex)
            {
                string str = string.Format("CLS_ConfigGralDAL.GetEntityObject: {0}", ex.Message);
                Console.WriteLine(str);
                throw new Exception(str);
            }
        }

        /// <summary>
        /// Returns every configuration row, not just the first. Its error messages carry the
        /// GetEntityObject prefix, the same as the single-row reader.
        /// </summary>
        public DataTable GetEntityObjectAll()
        {
            try
            {
                string headerTableName = Functions.GetHeaderTableName(BookName, GLOBAL.CONFIG.SystemConnectionString);
                if (!string.IsNullOrEmpty(headerTableName))
                {
                    DataTable table = SqlHelper.ExecuteDatatable(string.Format("SELECT * FROM {0} WHERE num_doc > 0", headerTableName), GLOBAL.CONFIG.SystemConnectionString);
                    return table;
                }
                throw new Exception(string.Format("No encontré la tabla de encabezado del book {0}", BookName));
            }
            catch (Exception ex)
            {
                string str2 = string.Format("{0}.GetEntityObject: {1}", BookName, ex.Message);
                Console.WriteLine(str2);
                throw new Exception(str2);
            }
        }
    }
}

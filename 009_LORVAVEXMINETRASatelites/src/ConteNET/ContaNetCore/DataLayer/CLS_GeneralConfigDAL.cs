/*
 * Stores and reads the single general-configuration record kept in the ContaNET_ConfigGral book.
 * Insert and Update build the same six field values and pass them, with m_ConnectionString, to
 * Functions.InsertinBook or Functions.UpdateinBook. GetEntityObject reads the header table on the
 * global system connection and maps its first row through the static GetEntityObject(DataRow).
 * GetEntityObjectAll returns the raw rows. Read errors are written to the console and rethrown as
 * a new Exception with a method prefix.
 */
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;
using System;
using System.Collections.Generic;
using System.Data;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    internal class CLS_GeneralConfigDAL
    {
        public const string BookName = "ContaNET_ConfigGral";

        private string m_ConnectionString;
        /// <summary>
        /// m_ConnectionString stays null when GLOBAL.CONFIG or its connection string is missing.
        /// </summary>
        public CLS_GeneralConfigDAL()
        {
            if (PROCNASA.GLOBAL.CONFIG != null && !string.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
            {
                m_ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString;
            }
        }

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

        public int Insert(CLS_GeneralConfigEntity GeneralConfigEntity, String ImportProcess)
        {
            if (GeneralConfigEntity != null)
            {
                List<CLS_FieldValues> fieldValues = new List<CLS_FieldValues>();
                fieldValues.Add(new CLS_FieldValues("RFCcliente", GeneralConfigEntity.RFCcliente.ToString(), ModEnums.FieldType.String));
                fieldValues.Add(new CLS_FieldValues("PathArchivosXML", GeneralConfigEntity.PathArchivosXML.ToString(), ModEnums.FieldType.String));
                // ImportProcess comes from the parameter, not from the entity, and is tagged
                // Numeric, so the caller supplies it as numeric text.
                fieldValues.Add(new CLS_FieldValues("ImportProcess", ImportProcess, ModEnums.FieldType.Numeric));
                fieldValues.Add(new CLS_FieldValues("IdProyectoEspirit", GeneralConfigEntity.IdProyectoEspirit.ToString(), ModEnums.FieldType.Numeric));
                // The Version enum is stored as its integer value.
                fieldValues.Add(new CLS_FieldValues("Version", Convert.ToInt32(GeneralConfigEntity.Version).ToString(), ModEnums.FieldType.Numeric));
                fieldValues.Add(new CLS_FieldValues("PathImport", GeneralConfigEntity.PathImport.ToString(), ModEnums.FieldType.String));

                return Functions.InsertinBook(BookName, fieldValues, null, m_ConnectionString);
            }
            else
                throw new Exception("No recibi la información de la configuración general que se desea regisrar.");
        }

        public int Update(CLS_GeneralConfigEntity GeneralConfigEntity, string ImportProcess)
        {
            if (GeneralConfigEntity != null)
            {
                List<CLS_FieldValues> fieldValues = new List<CLS_FieldValues>();
                fieldValues.Add(new CLS_FieldValues("RFCcliente", GeneralConfigEntity.RFCcliente.ToString(), ModEnums.FieldType.String));
                fieldValues.Add(new CLS_FieldValues("PathArchivosXML", GeneralConfigEntity.PathArchivosXML.ToString(), ModEnums.FieldType.String));
                fieldValues.Add(new CLS_FieldValues("ImportProcess", ImportProcess, ModEnums.FieldType.Numeric));
                fieldValues.Add(new CLS_FieldValues("IdProyectoEspirit", GeneralConfigEntity.IdProyectoEspirit.ToString(), ModEnums.FieldType.Numeric));
                fieldValues.Add(new CLS_FieldValues("Version", Convert.ToInt32(GeneralConfigEntity.Version).ToString(), ModEnums.FieldType.Numeric));
                fieldValues.Add(new CLS_FieldValues("PathImport", GeneralConfigEntity.PathImport.ToString(), ModEnums.FieldType.String));

                // The row to change is chosen by GeneralConfigEntity.Id, which GetEntityObject
                // fills from num_doc.
                return Functions.UpdateinBook(BookName, fieldValues, null, GeneralConfigEntity.Id, m_ConnectionString);
            }
            else
                throw new Exception("No recibi la información de la configuración general que se desea regisrar.");
        }

        public CLS_GeneralConfigEntity GetEntityObject()
        {
            CLS_GeneralConfigEntity response = null;
            response = null;
            try
            {
                // Reads on GLOBAL.CONFIG's connection, not m_ConnectionString, so GLOBAL.CONFIG
                // must be non-null here.
                String BookHeaderName = Functions.GetHeaderTableName(BookName, PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
                if (!String.IsNullOrEmpty(BookHeaderName))
                {
                    String qry = string.Format("SELECT * FROM {0} WHERE num_doc > 0", BookHeaderName);
                    DataTable dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(qry, PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
                    if (dt != null && dt.Rows.Count > 0)
                    {
                        // Only the first row is mapped; any further rows are ignored.
                        return GetEntityObject(dt.Rows[0]);
                    }
                }
                else
                {
                    // This throw is caught by the handler below, so callers see
                    // "ContaNET_ConfigGral.GetEntityObject: No encontré la tabla de encabezado del
                    // book ContaNET_ConfigGral".
                    throw new Exception(string.Format("No encontré la tabla de encabezado del book {0}", BookName));
                }
            }
            catch (Exception ex)
            {
                // Every failure, including a null GLOBAL.CONFIG and mapping errors, is printed and
                // rethrown as a plain Exception that carries only this message.
                string msg = string.Format("ContaNET_ConfigGral.GetEntityObject: {0}", ex.Message);
                Console.WriteLine(msg);
                throw new Exception(msg);
            }
            // Reached when the table has no rows with num_doc above zero, so the result is null.
            return response;
        }
        /// <summary>
        /// Maps one row to an entity. It needs all seven columns present, since a missing column
        /// throws and is wrapped below.
        /// </summary>
        public static CLS_GeneralConfigEntity GetEntityObject(DataRow Row)
        {
            try
            {
                if (Row != null)
                {
                    // DBNull values become 0 or an empty string. Integers are cast to the enums
                    // without a range check, so a stored 7 yields enum value 7 even if no member
                    // has it.
                    CLS_GeneralConfigEntity response = new CLS_GeneralConfigEntity()
                    {
                        Id = Row["num_doc"] != DBNull.Value ? Convert.ToInt32(Row["num_doc"]) : 0,
                        RFCcliente = Row["RFCcliente"] != DBNull.Value ? Convert.ToString(Row["RFCcliente"]) : "",
                        PathArchivosXML = Row["PathArchivosXML"] != DBNull.Value ? Convert.ToString(Row["PathArchivosXML"]) : "",
                        IdProyectoEspirit = Row["IdProyectoEspirit"] != DBNull.Value ? Convert.ToInt32(Row["IdProyectoEspirit"]) : 0,
                        ImportProcess = (ENUM_ImportProcess)(Row["ImportProcess"] != DBNull.Value ? Convert.ToInt32(Row["ImportProcess"]) : 0),
                        Version = (ENUM_Version)(Row["Version"] != DBNull.Value ? Convert.ToInt32(Row["Version"]) : 0),
                        PathImport = Row["PathImport"] != DBNull.Value ? Convert.ToString(Row["PathImport"]) : "",
                    };

                    return response;
                }
                else
                    throw new Exception("No recibí el parámetro correctamente.");
            }
            catch (Exception ex)
            {
                string msg = string.Format("CLS_ConfigGralDAL.GetEntityObject: {0}", ex.Message);
                Console.WriteLine(msg);
                throw new Exception(msg);
            }
        }
        /// <summary>
        /// Obtiene todos los registros del GeneralConfigEntity correspondiente al book ContaNET_ConfigGral
        /// </summary>
        /// <returns>Tabla con todos los registros del GeneralConfigEntity correspondiente al book ContaNET_ConfigGral</returns>
        /// <exception cref="Exception">Se retorna cualquier excepcion que pudiera ocurrir</exception>
        public DataTable GetEntityObjectAll()
        {
            try
            {
                // Same global connection and table lookup as GetEntityObject, but all rows are
                // returned.
                String BookHeaderName = Functions.GetHeaderTableName(BookName, PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
                if (!String.IsNullOrEmpty(BookHeaderName))
                {
                    String qry = string.Format("SELECT * FROM {0} WHERE num_doc > 0", BookHeaderName);
                    DataTable dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(qry, PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
                    return dt;
                }
                else
                {
                    throw new Exception(string.Format("No encontré la tabla de encabezado del book {0}", BookName));
                }
            }
            catch (Exception ex)
            {
                // Uses the same prefix as GetEntityObject, so console output does not tell the two
                // methods apart.
                string msg = string.Format("ContaNET_ConfigGral.GetEntityObject: {0}", ex.Message);
                Console.WriteLine(msg);
                throw new Exception(msg);
            }
        }
    }
}

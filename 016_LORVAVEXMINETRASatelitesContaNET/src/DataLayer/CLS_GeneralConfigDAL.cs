/*
 * Stores and reads the general ContaNET configuration in the ContaNET_ConfigGral book: client RFC,
 * XML and import paths, project identifiers, version and import process. Insert and Update turn a
 * CLS_GeneralConfigEntity into the same seven field values and pass them to the book routines with
 * m_ConnectionString. Update targets the row whose num_doc equals the entity's Id. GetEntityObject
 * loads the first active row and maps it through the DataRow overload, and GetEntityObjectAll
 * returns every active row; both reads use the global configuration's connection string rather
 * than m_ConnectionString. Read errors are written to the console and rethrown with a prefixed
 * message.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.EntityLayer;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.DataAccess;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer
{
    internal class CLS_GeneralConfigDAL
    {
		#region Constantes

            public const string BookName = "ContaNET_ConfigGral";

        #endregion

		#region Variables

            private string m_ConnectionString;

        #endregion

        #region Constructor

            public CLS_GeneralConfigDAL()
            {
                if (LORVAVEX.PROCNASA.GLOBAL.CONFIG != null)
                {
                    if (!string.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
                    {
                        m_ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString;
                    }
                }
            }

        #endregion

        #region Propiedades

            public string ConnectionString
            {
                get { return m_ConnectionString; }
                set { m_ConnectionString = value; }
            }

        #endregion

        #region Metodos

        /// <summary>
        /// ImportProcess comes in as a separate string, not from the entity, and is stored as a
        /// numeric field, so the entity's own ImportProcess value is not written.
        /// </summary>
        public int Insert(CLS_GeneralConfigEntity GeneralConfigEntity, string ImportProcess)
        {
            if (GeneralConfigEntity != null)
            {
                List<CLS_FieldValues> parentValues = new List<CLS_FieldValues>();
                parentValues.Add(new CLS_FieldValues("RFCcliente", GeneralConfigEntity.RFCcliente.ToString(), MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CF_STRING));
                // Each ToString() on a null string property throws NullReferenceException, so
                // every text field must be set, even if only to an empty string.
                parentValues.Add(new CLS_FieldValues("PathArchivosXML", GeneralConfigEntity.PathArchivosXML.ToString(), MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CF_STRING));
                parentValues.Add(new CLS_FieldValues("ImportProcess", ImportProcess, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CF_NUMERIC));
                parentValues.Add(new CLS_FieldValues("IdProyectoEspirit", GeneralConfigEntity.IdProyectoEspirit.ToString(), MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CF_NUMERIC));
                // Version is an enum and is converted to its underlying integer, so it is stored
                // as a number; GetEntityObject(DataRow) casts it back.
                parentValues.Add(new CLS_FieldValues("Version", Convert.ToInt32(GeneralConfigEntity.Version).ToString(), MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CF_NUMERIC));
                parentValues.Add(new CLS_FieldValues("PathImport", GeneralConfigEntity.PathImport.ToString(), MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CF_STRING));
                parentValues.Add(new CLS_FieldValues("IdProyectoAuditaNET", GeneralConfigEntity.IdProyectoAuditaNET.ToString(), MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CF_NUMERIC));

                return MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(CLS_GeneralConfigDAL.BookName, parentValues, null, m_ConnectionString);
            }
            else
            {
                throw new Exception("No recibi la información de la configuración general que se desea regisrar.");
            }
        }

        public int Update(CLS_GeneralConfigEntity GeneralConfigEntity, string ImportProcess)
        {
            if (GeneralConfigEntity != null)
            {
                List<CLS_FieldValues> parentValues = new List<CLS_FieldValues>();
                parentValues.Add(new CLS_FieldValues("RFCcliente", GeneralConfigEntity.RFCcliente.ToString(), MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CF_STRING));
                parentValues.Add(new CLS_FieldValues("PathArchivosXML", GeneralConfigEntity.PathArchivosXML.ToString(), MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CF_STRING));
                parentValues.Add(new CLS_FieldValues("ImportProcess", ImportProcess, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CF_NUMERIC));
                parentValues.Add(new CLS_FieldValues("IdProyectoEspirit", GeneralConfigEntity.IdProyectoEspirit.ToString(), MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CF_NUMERIC));
                parentValues.Add(new CLS_FieldValues("Version", Convert.ToInt32(GeneralConfigEntity.Version).ToString(), MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CF_NUMERIC));
                parentValues.Add(new CLS_FieldValues("PathImport", GeneralConfigEntity.PathImport.ToString(), MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CF_STRING));
                parentValues.Add(new CLS_FieldValues("IdProyectoAuditaNET", GeneralConfigEntity.IdProyectoAuditaNET.ToString(), MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CF_NUMERIC));

                // GeneralConfigEntity.Id picks the book row. It is the num_doc value that
                // GetEntityObject(DataRow) reads, so an entity loaded from the book can be updated
                // in place.
                return MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(CLS_GeneralConfigDAL.BookName, parentValues, null, GeneralConfigEntity.Id, m_ConnectionString);
            }
            else
            {
                throw new Exception("No recibi la información de la configuración general que se desea regisrar.");
            }
        }

        public CLS_GeneralConfigEntity GetEntityObject()
        {
            CLS_GeneralConfigEntity _generalConfigEntity = null;
            _generalConfigEntity = null;

            try
            {
                // GLOBAL.CONFIG is read directly here. When it is null, the NullReferenceException
                // is caught below and rethrown with the book-name prefix.
                string tableHd = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
                if (!string.IsNullOrEmpty(tableHd))
                {
                    DataTable result = SqlHelper.ExecuteDatatable(string.Format("SELECT * FROM {0} WHERE num_doc > 0", tableHd), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
                    if (result != null && result.Rows.Count > 0)
                    {
                        // Only the first row is mapped, and any further active rows are ignored.
                        // Which row comes first depends on the unordered SELECT.
                        return GetEntityObject(result.Rows[0]);
                    }
                }
                else
                {
                    // This is thrown inside the try, so the caller sees it wrapped as
                    // "ContaNET_ConfigGral.GetEntityObject: No encontré …".
                    throw new Exception(string.Format("No encontré la tabla de encabezado del book {0}", BookName));
                }
            }
            catch (Exception Ex)
            {
                string strMessage = string.Format("{0}.GetEntityObject: {1}", BookName, Ex.Message);
                Console.WriteLine(strMessage);
                // The new Exception keeps only the message text; the original exception type and
                // stack are not attached.
                throw new Exception(strMessage);
            }

            // Reached when the table exists but has no row with num_doc > 0, so the result is
            // null, not an empty entity.
            return _generalConfigEntity;
        }

        public static CLS_GeneralConfigEntity GetEntityObject(DataRow Row)
        {
            try
            {
                if (Row != null)
                {
                    // Each DBNull column becomes 0 or an empty string. ImportProcess and Version
                    // are cast from the stored integer, so a value with no matching enum member is
                    // kept as a plain number.
                    CLS_GeneralConfigEntity _generalConfigEntity = new CLS_GeneralConfigEntity
                    {
                        Id = Row["num_doc"] != DBNull.Value ? Convert.ToInt32(Row["num_doc"]) : 0,
                        RFCcliente = Row["RFCcliente"] != DBNull.Value ? Convert.ToString(Row["RFCcliente"]) : "",
                        PathArchivosXML = Row["PathArchivosXML"] != DBNull.Value ? Convert.ToString(Row["PathArchivosXML"]) : "",
                        IdProyectoEspirit = Row["IdProyectoEspirit"] != DBNull.Value ? Convert.ToInt32(Row["IdProyectoEspirit"]) : 0,
                        ImportProcess = (ENUM_ImportProcess)(Row["ImportProcess"] != DBNull.Value ? Convert.ToInt32(Row["ImportProcess"]) : 0),
                        Version = (ENUM_Version)(Row["Version"] != DBNull.Value ? Convert.ToInt32(Row["Version"]) : 0),
                        PathImport = Row["PathImport"] != DBNull.Value ? Convert.ToString(Row["PathImport"]) : "",
                        IdProyectoAuditaNET = Row["IdProyectoAuditaNET"] != DBNull.Value ? Convert.ToInt32(Row["IdProyectoAuditaNET"]) : 0,
                    };

                    return _generalConfigEntity;
                }
                else
                {
                    // A null row raises this inside the try, so it reaches the caller as
                    // "CLS_ConfigGralDAL.GetEntityObject: No recibí …". A row that lacks any of
                    // the named columns fails the same way through the DataRow indexer.
                    throw new Exception("No recibí el parámetro correctamente.");
                }
            }
            catch (Exception Ex)
            {
                string strMessage = string.Format("{0}.GetEntityObject: {1}", "CLS_ConfigGralDAL", Ex.Message);
                Console.WriteLine(strMessage);
                throw new Exception(strMessage);
            }
        }

        public DataTable GetEntityObjectAll()
        {
            try
            {
                string tableHd = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
                if (!string.IsNullOrEmpty(tableHd))
                {
                    DataTable result = SqlHelper.ExecuteDatatable(string.Format("SELECT * FROM {0} WHERE num_doc > 0", tableHd), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
                    // Returns every active row as a raw DataTable, without mapping, so callers see
                    // the stored columns, including num_doc.
                    return result;
                }
                else
                {
                    throw new Exception(string.Format("No encontré la tabla de encabezado del book {0}", BookName));
                }
            }
            catch (Exception Ex)
            {
                string strMessage = string.Format("{0}.GetEntityObject: {1}", BookName, Ex.Message);
                Console.WriteLine(strMessage);
                throw new Exception(strMessage);
            }
        }
        #endregion
    }
}

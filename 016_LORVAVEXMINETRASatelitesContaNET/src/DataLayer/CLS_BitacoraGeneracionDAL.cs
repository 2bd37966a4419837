/*
 * Keeps a generation log in the ContaNET_Bitacora book, one row per generated file with its year,
 * month, file type, name and timestamp. PushBitacora appends a row through the book insert
 * routine. YaFueGenerada and UltimaFechaDeGeneracion query the log by type, year and month to tell
 * whether a file exists and when it was last produced, and AlterFieldArchivo widens the Archivo
 * column. The query methods first resolve the book's header table and throw when it is not found,
 * and they run against ConnectionString, which the constructor fills from the global configuration
 * when it is available.
 */
using System;
using System.Collections.Generic;
using System.Text;
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.DataAccess;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer
{
    public class CLS_BitacoraGeneracionDAL
    {
		#region Constantes
            /// <summary>
            /// Unlike the other book names, this is a static field rather than a constant, so
            /// reassigning it changes the book that every method here reads and writes.
            /// </summary>
            public static string BookName = "ContaNET_Bitacora";
        #endregion

        #region Propiedades

            public string ConnectionString { get; set; }

        #endregion

        #region Constructor
            public CLS_BitacoraGeneracionDAL()
            {
                if (LORVAVEX.PROCNASA.GLOBAL.CONFIG != null)
                {
                    if (!string.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
                    {
                        this.ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString;
                    }
                }
            }
        #endregion

        #region Metodos

            public bool PushBitacora(CLS_BitacoraGeneracionInfo BitacoraGeneralInfo)
            {
                if (BitacoraGeneralInfo != null)
                {
                    List<CLS_FieldValues> parentValues = new List<CLS_FieldValues>();
                    // Each value is passed as text tagged with a field type. Fecha uses
                    // DateTime.ToString(), which formats with the current culture.
                    parentValues.Add(new CLS_FieldValues("Anio", BitacoraGeneralInfo.Anio.ToString(), ModEnums.FieldType.CF_NUMERIC));
                    // A null Archivo throws NullReferenceException here, before anything is
                    // inserted.
                    parentValues.Add(new CLS_FieldValues("Archivo", BitacoraGeneralInfo.Archivo.ToString(), ModEnums.FieldType.CF_STRING));
                    parentValues.Add(new CLS_FieldValues("Fecha", BitacoraGeneralInfo.Fecha.ToString(), ModEnums.FieldType.CF_DATE));
                    parentValues.Add(new CLS_FieldValues("Mes", BitacoraGeneralInfo.Mes.ToString(), ModEnums.FieldType.CF_NUMERIC));
                    parentValues.Add(new CLS_FieldValues("TipoArchivo", BitacoraGeneralInfo.TipoArchivo.ToString(), ModEnums.FieldType.CF_NUMERIC));


                    // The insert routine's result is not inspected, so the method returns true
                    // whenever this call completes without throwing.
                    Functions.InsertinBook(CLS_BitacoraGeneracionDAL.BookName, parentValues, null);
                    return true;
                }
                else
                {
                    throw new Exception("No recibi la información de la bitacora que se desea regisrar.");
                }
            }

            public bool YaFueGenerada(CLS_BitacoraGeneracionInfo.eTipoArchivo TipoArchivo, int Anio, int Mes)
            {
                CLS_MAESTRA eBookManager = new CLS_MAESTRA();
                // The resolved name is only tested for being empty; the query text below names the
                // table through BookName.
                string strTableName = eBookManager.GetHeaderTableName(CLS_BitacoraGeneracionDAL.BookName);
                if (!string.IsNullOrEmpty(strTableName))
                {
                    #region Texto SQL
                        StringBuilder qry = new StringBuilder();
                        // TipoArchivo is formatted as its underlying number, not the member name.
                        qry.AppendLine(string.Format("if exists(select num_doc from {0} where {1} = {2} and {3} = {4} and {5} = {6})", 
                                                    BookName, "TipoArchivo", Convert.ToInt32(TipoArchivo), 
                                                    "Anio", Anio, 
                                                    "Mes", Mes));
                        // The batch always yields one scalar: 1 when a matching row exists and 0
                        // otherwise. For type 2 and month 5 it reads "if exists(select num_doc
                        // from ContaNET_Bitacora where TipoArchivo = 2 and Anio = … and Mes = 5)
                        // select 1; else select 0;".
                        qry.AppendLine("select 1;");
                        qry.AppendLine("else");
                        qry.AppendLine("select 0;");
                    #endregion

                    object objExec = SqlHelper.ExecuteScalar(qry.ToString(), ConnectionString);
                    // A null scalar is treated the same as 0 and gives false.
                    if (objExec != null && Convert.ToInt32(objExec)==1)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    throw new Exception(string.Format("No fue posible encontrar la tabla de encabezado de book {0}", CLS_BitacoraGeneracionDAL.BookName));
                }
            }

            /// <summary>
            /// Returns the latest Fecha value among the log rows for this type, year and month,
            /// or null when there is none.
            /// </summary>
            public DateTime? UltimaFechaDeGeneracion(CLS_BitacoraGeneracionInfo.eTipoArchivo TipoArchivo, int Anio, int Mes)
            {
                CLS_MAESTRA eBookManager = new CLS_MAESTRA();
                string strTableName = eBookManager.GetHeaderTableName(CLS_BitacoraGeneracionDAL.BookName);
                if (!string.IsNullOrEmpty(strTableName))
                {
                    #region Texto SQL
                        StringBuilder qry = new StringBuilder();
                        // Placeholder {7} appears twice, so Fecha is both the selected column and
                        // the descending sort key, which makes the single returned row the latest
                        // date.
                        qry.AppendLine(string.Format("select top 1 {7} from {0} where {1} = {2} and {3} = {4} and {5} = {6} order by {7} desc;",
                                                    BookName, "TipoArchivo", Convert.ToInt32(TipoArchivo),
                                                    "Anio", Anio,
                                                    "Mes", Mes,
                                                    "Fecha"));
                    #endregion

                    object objExec = SqlHelper.ExecuteScalar(qry.ToString(), ConnectionString);
                    // Any non-null scalar is converted with Convert.ToDateTime, and a null scalar
                    // returns null rather than a default date.
                    if (objExec != null)
                    {
                        return Convert.ToDateTime(objExec);
                    }
                    else
                    {
                        return null;
                    }
                }
                else
                {
                    throw new Exception(string.Format("No fue posible encontrar la tabla de encabezado de book {0}", CLS_BitacoraGeneracionDAL.BookName));
                }
            }

            public bool AlterFieldArchivo()
            {
                CLS_MAESTRA eBookManager = new CLS_MAESTRA();
                string strTableName = eBookManager.GetHeaderTableName(CLS_BitacoraGeneracionDAL.BookName);
                if (!string.IsNullOrEmpty(strTableName))
                {
                    #region Query
                        StringBuilder qryVerifCampo = new StringBuilder();
                        // The ALTER runs only when Archivo has a declared length from 1 to 4000.
                        // SQL Server reports nvarchar(MAX) as -1, so after the first widening the
                        // condition fails and later calls change nothing.
                        qryVerifCampo.AppendLine(string.Format("if exists(select character_maximum_length from information_schema.columns where table_name = '{0}' and column_name = 'Archivo' and character_maximum_length between 1 and 4000) alter table {0} alter column Archivo nvarchar(MAX); ",
                            BookName));
                    #endregion

                    // The scalar result is ignored, and the method returns true whenever the batch
                    // runs without an exception.
                    object objExec = SqlHelper.ExecuteScalar(qryVerifCampo.ToString(), ConnectionString);
                    return true;
                }
                else
                {
                    throw new Exception(string.Format("No fue posible encontrar la tabla de encabezado de book {0}", CLS_BitacoraGeneracionDAL.BookName));
                }
            }

        #endregion
    }
}

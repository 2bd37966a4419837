/*
 * Writes and reads bank statement movements kept in the eBook book named by BookName. The
 * constructor resolves the book's physical header table through CLS_MAESTRA, but only when
 * CONFIG.SystemConnectionString is non-empty; otherwise ConnectionString and HeaderTableName stay
 * null. Insert flattens an entity into typed field/value pairs for Functions.InsertinBook. Reads
 * go straight to the header table with SQL: GetEntityObject(long) selects by Num_Doc and maps the
 * first row through GetEntityObject(DataRow), and the GetAccount overloads count one account's
 * movements in a date range. Each public method rethrows failures as a new Exception that carries
 * only the original message behind a method-name prefix.
 */
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.EstadosDeCuenta;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties;
using LORVAVEX.PROCNASA.DataAccess;
using static LORVAVEX.PROCNASA.GLOBAL;
using System;
using System.Collections.Generic;
using System.Data;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta
{
    public class CLS_EstadoCuenta_DAL
    {
        #region Constructor
        
        /// <summary>
        /// The connection string, the CLS_MAESTRA instance and the header table name are set
        /// together or not at all, so an empty HeaderTableName means the global connection string
        /// was missing when this object was built.
        /// </summary>
        public CLS_EstadoCuenta_DAL()
        {
            #region Variables

            if (!string.IsNullOrEmpty(CONFIG.SystemConnectionString))
            {
                ConnectionString = CONFIG.SystemConnectionString;
                MaestraDAL = new CLS_MAESTRA();
                HeaderTableName = MaestraDAL.GetHeaderTableName(BookName);
            }
            #endregion

        }

        #endregion

        #region Propiedades

        /// <summary>
        /// Book key shared by the header table lookup in the constructor and by InsertinBook, so
        /// reads and writes both resolve to this one book.
        /// </summary>
        public const string BookName = "EstadosCuentaBanco";
        public CLS_MAESTRA MaestraDAL;
        public string HeaderTableName;
        public string ConnectionString { get; set; }
        #endregion

        #region Métodos Públicos

        /// <summary>
        /// Agrega un renglon al book.
        /// </summary>
        /// <param name="EstadosCuentaInfo">Entidad con los campos a insertar</param>
        /// <returns>Num_doc</returns>
        public int Insert(CLS_EstadoCuenta_Info EstadosCuentaInfo)
        {
            // A null argument also ends in the catch below, because the throw in the else branch
            // sits inside this try; the caller then sees "Insert: No se recibio parametro para
            // agregar.".
            try
            {
                if (EstadosCuentaInfo != null)
                {

                    // Each entry pairs a book field name with its value as text and the type the
                    // eBook layer should treat it as; numeric properties are turned to text with
                    // ToString() first.
                    List<CLS_FieldValues> piList = new List<CLS_FieldValues>();

                    piList.Add(new CLS_FieldValues("IdMovimientoERP", EstadosCuentaInfo.IdMovimientoERP.ToString(), eBOOK.DataLayer.ModEnums.FieldType.eInt));
                    piList.Add(new CLS_FieldValues("CuentaOrigen", EstadosCuentaInfo.CuentaOrigen.ToString(), eBOOK.DataLayer.ModEnums.FieldType.eInt));
                    piList.Add(new CLS_FieldValues("Importe", EstadosCuentaInfo.Importe.ToString(), eBOOK.DataLayer.ModEnums.FieldType.eInt));
                    piList.Add(new CLS_FieldValues("Moneda", EstadosCuentaInfo.Moneda, eBOOK.DataLayer.ModEnums.FieldType.eInt));
                    piList.Add(new CLS_FieldValues("Signo", EstadosCuentaInfo.Signo, eBOOK.DataLayer.ModEnums.FieldType.eString));
                    piList.Add(new CLS_FieldValues("NumeroCheque", EstadosCuentaInfo.NumeroCheque.ToString(), eBOOK.DataLayer.ModEnums.FieldType.eInt));
                    piList.Add(new CLS_FieldValues("ReferenciaBancaria", EstadosCuentaInfo.ReferenciaBancaria.ToString(), eBOOK.DataLayer.ModEnums.FieldType.eString));
                    piList.Add(new CLS_FieldValues("CCI", EstadosCuentaInfo.CCI.ToString(), eBOOK.DataLayer.ModEnums.FieldType.eInt));
                    piList.Add(new CLS_FieldValues("DescripcionCCI", EstadosCuentaInfo.DescripcionCCI, eBOOK.DataLayer.ModEnums.FieldType.eString));
                    // DateTime.ToString() without a format uses the current thread culture, so the
                    // date text handed to the eBook layer follows that culture's short date and
                    // long time pattern.
                    piList.Add(new CLS_FieldValues("FechaMovimientoBanco", EstadosCuentaInfo.FechaMovimientoBanco.ToString(), eBOOK.DataLayer.ModEnums.FieldType.eDate));
                    piList.Add(new CLS_FieldValues("Texto", EstadosCuentaInfo.Texto, eBOOK.DataLayer.ModEnums.FieldType.eString));
                    piList.Add(new CLS_FieldValues("ReferenciaERP", EstadosCuentaInfo.ReferenciaERP.ToString(), eBOOK.DataLayer.ModEnums.FieldType.eInt));
                    piList.Add(new CLS_FieldValues("IdCuentaERP", EstadosCuentaInfo.IdCuentaERP.ToString(), eBOOK.DataLayer.ModEnums.FieldType.eInt));
             
                    // The result of InsertinBook is returned unchanged; the summary documents it
                    // as the Num_doc of the new row.
                    return Functions.InsertinBook(BookName, piList, null, ConnectionString);
                }
                else
                    throw new Exception("No se recibio parametro para agregar.");
            }
            catch (Exception ex)
            {
                // Only the message survives the rewrap; the original exception type and stack
                // trace are not attached.
                throw new Exception(String.Format("Insert: {0}", ex.Message));
            }
        }


        /// <summary>
        /// Builds an entity from a header-table row. Each column is copied only when it is not
        /// DBNull, so null columns leave the property at whatever a new CLS_EstadoCuenta_Info
        /// holds. Every column named below must exist in the row's table, or the indexer throws and
        /// the error is rewrapped with the GetEntityObjects prefix.
        /// </summary>
        public CLS_EstadoCuenta_Info GetEntityObject(DataRow Row)
        {
            try
            {
                if (Row != null)
                {
                    var piResult = new CLS_EstadoCuenta_Info();

                    // The book's Num_Doc key becomes the entity's Id, the same value
                    // GetEntityObject(long) filters on.
                    if (Row["Num_Doc"] != DBNull.Value) piResult.Id = Convert.ToInt32(Row["Num_Doc"]);
                    if (Row["IdMovimientoERP"] != DBNull.Value) piResult.IdMovimientoERP = Convert.ToInt32(Row["IdMovimientoERP"]);
                    if (Row["CuentaOrigen"] != DBNull.Value) piResult.CuentaOrigen = Convert.ToInt32(Row["CuentaOrigen"]);
                    if (Row["Importe"] != DBNull.Value) piResult.Importe = Convert.ToDouble(Row["Importe"]);
                    if (Row["Moneda"] != DBNull.Value) piResult.Moneda = Convert.ToString(Row["Moneda"]);
                    if (Row["Signo"] != DBNull.Value) piResult.Signo = Convert.ToString(Row["Signo"]);
                    if (Row["NumeroCheque"] != DBNull.Value) piResult.NumeroCheque = Convert.ToInt32(Row["NumeroCheque"]);
                    if (Row["ReferenciaBancaria"] != DBNull.Value) piResult.ReferenciaBancaria = Convert.ToString(Row["ReferenciaBancaria"]);
                    if (Row["CCI"] != DBNull.Value) piResult.CCI = Convert.ToString(Row["CCI"]);
                    if (Row["DescripcionCCI"] != DBNull.Value) piResult.DescripcionCCI = Convert.ToString(Row["DescripcionCCI"]);
                    // The value goes through its string form and is parsed back with the current
                    // culture both ways, and any fraction of a second is dropped because the
                    // default pattern shows whole seconds.
                    if (Row["FechaMovimientoBanco"] != DBNull.Value) piResult.FechaMovimientoBanco = Convert.ToDateTime(Row["FechaMovimientoBanco"].ToString());
                    if (Row["Texto"] != DBNull.Value) piResult.Texto = Convert.ToString(Row["Texto"].ToString());
                    if (Row["ReferenciaERP"] != DBNull.Value) piResult.ReferenciaERP = Convert.ToString(Row["ReferenciaERP"]);
                    if (Row["IdCuentaERP"] != DBNull.Value) piResult.IdCuentaERP = Convert.ToInt32(Row["IdCuentaERP"]);
                    return piResult;
                }
                else
                    throw new Exception("No se recibio renglon para iniciar objecto");
            }
            catch (Exception ex)
            {
                // A null row reaches here too, so the message reads "GetEntityObjects: No se
                // recibio renglon para iniciar objecto".
                throw new Exception(String.Format("GetEntityObjects: {0}", ex.Message));
            }
        }


        /// <summary>
        /// obtiene la entidad de estado de cuenta en base a id
        /// </summary>
        public CLS_EstadoCuenta_Info GetEntityObject(long Id)
        {
            try
            {
                // HeaderTableName is empty when the constructor found no system connection string
                // or CLS_MAESTRA returned no name; both cases end in the table-not-found
                // exception.
                if (!string.IsNullOrEmpty(HeaderTableName))
                {
                    // Id is formatted as a plain number, so an Id of 42 yields "SELECT * FROM
                    // <header table> WHERE NUM_DOC=42".
                    string query = string.Format("SELECT * FROM {0} WHERE NUM_DOC={1}", HeaderTableName, Id);
                    var dt = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(query, ConnectionString);
                    // No row, or a null table, returns null rather than throwing; if several rows
                    // share the Num_Doc, only the first is mapped.
                    if (dt != null && dt.Rows.Count > 0) return GetEntityObject(dt.Rows[0]);
                    else return null;
                }
                else
                    throw new Exception(String.Format("No encontré la tabla de encabezado del book [{0}].", BookName));
            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("GetEntityObjects: {0}", ex.Message));
            }
        }


        /// <summary>
        /// Obtiene el la cantidad de registros con esa cuenta y entre las fechas especificadas
        /// </summary>
        public int GetAccount(string AccountNumber, DateTime startDate, DateTime endDate)
        {
            try
            {
                AccountNumber = AccountNumber.Replace("-", "");
                // Only rows with a positive Num_Doc are counted. The timestamp is cast to DATE, so
                // BETWEEN compares whole days and includes both the startDate and endDate days in
                // full; only yyyy-MM-dd of the arguments is written, so their time parts are
                // ignored.
                string query = string.Format("SELECT COUNT(*) AS CANTIDAD FROM {0} WHERE " +
                    "{1} > 0 AND {2} = '{3}' " +
                    "AND CAST({4} AS DATE) BETWEEN '{5}' AND '{6}' ",
                    HeaderTableName,
                    "Num_Doc",
                    "CuentaOrigen", Convert.ToDouble(AccountNumber),
                    "FechaMovimientoBanco", startDate.ToString("yyyy-MM-dd"), endDate.ToString("yyyy-MM-dd")
                   );


                var result = SqlHelper.ExecuteScalar(query, ConnectionString, 0);

                // COUNT(*) without GROUP BY returns one row, so the scalar is the count, and no
                // matches give 0.
                return Convert.ToInt32(result);
            }
            catch (Exception ex)
            {
                throw new Exception("GetAccount: " + ex.Message);
            }
        }

        /// <summary>
        /// Obtiene el la cantidad de registros con esa cuenta y entre las fechas especificadas
        /// </summary>
        public int GetAccount(int AccountNumber, DateTime startDate, DateTime endDate)
        {
            try
            {
                // Same count as the string overload, but the account number is written unquoted as
                // an integer, with no dash stripping or parsing; failures carry the VerifyAccount
                // prefix instead of GetAccount.
                string query = string.Format("SELECT COUNT(*) AS CANTIDAD FROM {0} WHERE " +
                    "{1} > 0 AND {2} = {3} " +
                    "AND CAST({4} AS DATE) BETWEEN '{5}' AND '{6}' ",
                    HeaderTableName,
                    "Num_Doc",
                    "CuentaOrigen", AccountNumber,
                    "FechaMovimientoBanco", startDate.ToString("yyyy-MM-dd"), endDate.ToString("yyyy-MM-dd")
                   );


                var result = SqlHelper.ExecuteScalar(query, ConnectionString, 0);

                return Convert.ToInt32(result);
            }
            catch (Exception ex)
            {
                throw new Exception("VerifyAccount: " + ex.Message);
            }
        }
        #endregion

    }
}

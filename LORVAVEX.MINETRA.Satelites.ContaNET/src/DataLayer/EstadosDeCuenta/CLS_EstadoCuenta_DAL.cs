/*
 * Stores bank-statement movements in the "EstadosCuentaBanco" book and reads them back as
 * CLS_EstadoCuenta_Info objects. The constructor takes the connection string from global
 * configuration and asks CLS_MAESTRA for the book's header table, so the reading methods only work
 * after that lookup has succeeded. Insert hands a list of typed field values to the eBOOK insert
 * routine, while GetEntityObject(long) selects a header row by NUM_DOC and maps it through
 * GetEntityObject(DataRow). The GetAccount overloads count stored movements for one origin account
 * within a day range. Every method catches its own errors and rethrows a new Exception whose
 * message is prefixed with a method label.
 */
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.EstadosDeCuenta;
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA.DataAccess;
using static LORVAVEX.PROCNASA.GLOBAL;
using System;
using System.Collections.Generic;
using System.Data;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta
{
    /// <summary>
    /// Capa de data access de Estados de cuenta
    /// </summary>
    public class CLS_EstadoCuenta_DAL
    {
        #region (+) Constants

        /// <summary>
        /// Key used both for resolving HeaderTableName and for InsertinBook, so inserts and reads
        /// go to the same book.
        /// </summary>
        public const string BookName = "EstadosCuentaBanco";

        #endregion

        #region (+) Vars

        /// <summary>
        /// Copied from CONFIG.SystemConnectionString in the constructor and passed to every query
        /// and insert.
        /// </summary>
        public string ConnectionString { get; set; }
        public CLS_MAESTRA MaestraDAL;
        /// <summary>
        /// Physical table holding the book's header rows; it stays null when the configured
        /// connection string is empty, and GetEntityObject(long) then throws.
        /// </summary>
        public string HeaderTableName;

        #endregion

        #region (+) Constructores 

        /// <summary>
        /// Constructor de la clase
        /// </summary>
        public CLS_EstadoCuenta_DAL()
        {
            // When no system connection string is configured, ConnectionString, MaestraDAL and
            // HeaderTableName all keep their default null.
            if (!string.IsNullOrEmpty(CONFIG.SystemConnectionString))
            {
                //Cadena de conexion
                ConnectionString = CONFIG.SystemConnectionString;

                //Maestra del book
                MaestraDAL = new CLS_MAESTRA();
                // Resolves the header table once per instance; later queries interpolate this name
                // directly into their SQL.
                HeaderTableName = MaestraDAL.GetHeaderTableName(BookName);
            }
        }

        #endregion

        #region (+) Methods

        /// <summary>
        /// Agregar Estado de cuenta
        /// </summary>
        /// <param name="EstadosCuentaInfo"></param>
        /// <returns>Id del registro</returns>
        public int Insert(CLS_EstadoCuenta_Info EstadosCuentaInfo)
        {
            List<CLS_FieldValues> Field = null;
            int Id = 0;

            try
            {
                // A null argument throws here, and the catch below rewraps it, so callers see
                // "Insert: No se recibio parametro para agregar.".
                if (EstadosCuentaInfo != null)
                {
                    Field = new List<CLS_FieldValues>();
                    // Field names must match the book's column names, because
                    // GetEntityObject(DataRow) reads the same names back; each value travels as a
                    // string, and the FieldType tells the book layer how to treat it.
                    Field.Add(new CLS_FieldValues("IdMovimientoERP", EstadosCuentaInfo.IdMovimientoERP.ToString(), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                    Field.Add(new CLS_FieldValues("CuentaOrigen", EstadosCuentaInfo.CuentaOrigen.ToString(), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                    Field.Add(new CLS_FieldValues("Importe", EstadosCuentaInfo.Importe.ToString(), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                    Field.Add(new CLS_FieldValues("Moneda", EstadosCuentaInfo.Moneda, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                    Field.Add(new CLS_FieldValues("Signo", EstadosCuentaInfo.Signo, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CARACTERES));
                    Field.Add(new CLS_FieldValues("NumeroCheque", EstadosCuentaInfo.NumeroCheque.ToString(), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                    Field.Add(new CLS_FieldValues("ReferenciaBancaria", EstadosCuentaInfo.ReferenciaBancaria.ToString(), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CARACTERES));
                    Field.Add(new CLS_FieldValues("CCI", EstadosCuentaInfo.CCI.ToString(), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                    Field.Add(new CLS_FieldValues("DescripcionCCI", EstadosCuentaInfo.DescripcionCCI, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CARACTERES));
                    // DateTime.ToString() with no format uses the current culture's default
                    // pattern.
                    Field.Add(new CLS_FieldValues("FechaMovimientoBanco", EstadosCuentaInfo.FechaMovimientoBanco.ToString(), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Fecha));
                    Field.Add(new CLS_FieldValues("Texto", EstadosCuentaInfo.Texto, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CARACTERES));
                    Field.Add(new CLS_FieldValues("ReferenciaERP", EstadosCuentaInfo.ReferenciaERP.ToString(), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                    Field.Add(new CLS_FieldValues("IdCuentaERP", EstadosCuentaInfo.IdCuentaERP.ToString(), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));

                    // The book layer returns the new record's id; Id keeps 0 only if that call
                    // returns 0.
                    Id = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, Field, null, ConnectionString);
                }
                else { throw new Exception("No se recibio parametro para agregar."); }
            }
            catch (Exception Ex_Error) { throw new Exception(string.Format("Insert: {0}", Ex_Error.Message)); }

            return Id;
        }

        /// <summary>
        /// Contruir un objeto de estado de cuenta
        /// </summary>
        /// <param name="Row"></param>
        /// <returns></returns>
        public CLS_EstadoCuenta_Info GetEntityObject(DataRow Row)
        {
            try
            {
                // A null row throws, and the catch rewraps it under the "GetEntityObjects:"
                // prefix.
                if (Row != null)
                {
                    CLS_EstadoCuenta_Info EstadoCuenta = new CLS_EstadoCuenta_Info();

                    // The row indexer throws if a column is missing, so the row must carry every
                    // column read here. Numeric and date columns holding DBNull are left at their defaults.
                    if (!Row.IsNull("Num_Doc")) { EstadoCuenta.Id = Convert.ToInt32(Row["Num_Doc"]); }
                    // Numeric and date columns are tested with IsNull, so DBNull leaves the
                    // property at its default (0 or DateTime.MinValue) rather than making Convert
                    // throw.
                    if (!Row.IsNull("IdMovimientoERP")) { EstadoCuenta.IdMovimientoERP = Convert.ToInt32(Row["IdMovimientoERP"]); }
                    if (!Row.IsNull("CuentaOrigen")) { EstadoCuenta.CuentaOrigen = Convert.ToInt32(Row["CuentaOrigen"]); }
                    if (!Row.IsNull("Importe")) { EstadoCuenta.Importe = Convert.ToDouble(Row["Importe"]); }
                    // String columns are compared against null, not DBNull; a DBNull value
                    // therefore passes the test, and Convert.ToString(DBNull.Value) stores an
                    // empty string.
                    if (Row["Moneda"] != null) { EstadoCuenta.Moneda = Convert.ToString(Row["Moneda"]); }
                    if (Row["Signo"] != null) { EstadoCuenta.Signo = Convert.ToString(Row["Signo"]); }
                    if (!Row.IsNull("NumeroCheque")) { EstadoCuenta.NumeroCheque = Convert.ToInt32(Row["NumeroCheque"]); }
                    if (Row["ReferenciaBancaria"] != null) { EstadoCuenta.ReferenciaBancaria = Convert.ToString(Row["ReferenciaBancaria"]); }
                    if (Row["CCI"] != null) { EstadoCuenta.CCI = Convert.ToString(Row["CCI"]); }
                    if (Row["DescripcionCCI"] != null) { EstadoCuenta.DescripcionCCI = Convert.ToString(Row["DescripcionCCI"]); }
                    // The value is turned into text and parsed back, so it goes through
                    // current-culture formatting both ways.
                    if (!Row.IsNull("FechaMovimientoBanco")) { EstadoCuenta.FechaMovimientoBanco = Convert.ToDateTime(Row["FechaMovimientoBanco"].ToString()); }
                    if (Row["Texto"] != null) { EstadoCuenta.Texto = Convert.ToString(Row["Texto"].ToString()); }
                    if (Row["ReferenciaERP"] != null) { EstadoCuenta.ReferenciaERP = Convert.ToString(Row["ReferenciaERP"]); }
                    if (!Row.IsNull("IdCuentaERP")) { EstadoCuenta.IdCuentaERP = Convert.ToInt32(Row["IdCuentaERP"]); }

                    return EstadoCuenta;
                }
                else { throw new Exception("No se recibio renglon para iniciar objecto"); }
            }
            catch (Exception Ex_Error) { throw new Exception(string.Format("GetEntityObjects: {0}", Ex_Error.Message)); }
        }

        /// <summary>
        /// Construir objeto de estado de cuenta por Id
        /// </summary>
        /// <param name="Id">Id del registro</param>
        /// <returns></returns>
        public CLS_EstadoCuenta_Info GetEntityObject(long Id)
        {
            try
            {
                if (!string.IsNullOrEmpty(HeaderTableName))
                {
                    DataTable result = SqlHelper.ExecuteDatatable(string.Format("SELECT * FROM {0} WHERE NUM_DOC={1}", HeaderTableName, Id), ConnectionString);

                    // Only the first matching row is mapped; when nothing matches, null is
                    // returned instead of throwing.
                    if (result != null && result.Rows.Count > 0) { return GetEntityObject(result.Rows[0]); }
                    else { return null; }
                }
                else { throw new Exception(string.Format("No encontré la tabla de encabezado del book [{0}].", BookName)); }
            }
            catch (Exception Ex_Error) { throw new Exception(string.Format("GetEntityObjects: {0}", Ex_Error.Message)); }
        }

        /// <summary>
        /// Verificar si existe la cuenta origen en el rango
        /// </summary>
        /// <param name="AccountNumber"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <returns></returns>
        public int GetAccount(string AccountNumber, DateTime startDate, DateTime endDate)
        {
            try
            {
                // Dashes are stripped and the text is then parsed as a decimal, so leading zeros
                // drop: "012-345" becomes "012345" and then 12345. Letters make Convert.ToDecimal
                // throw, and a null argument throws at Replace; both are rewrapped as "GetAccount:
                // ...".
                AccountNumber = AccountNumber.Replace("-", "");
                // Counts rows with a positive Num_Doc and the given CuentaOrigen whose
                // FechaMovimientoBanco falls between the two days. CAST to DATE drops the time of
                // day, so both ends are inclusive by whole day, and a movement at 23:59 on endDate
                // is counted.
                return Convert.ToInt32(SqlHelper.ExecuteScalar(string.Format("SELECT COUNT(*) AS CANTIDAD FROM {0} WHERE {1} > 0 AND {2} = '{3}' AND CAST({4} AS DATE) BETWEEN '{5}' AND '{6}' ",
                                                                                            HeaderTableName, "Num_Doc", "CuentaOrigen", Convert.ToDecimal(AccountNumber), "FechaMovimientoBanco", startDate.ToString("yyyy-MM-dd"), endDate.ToString("yyyy-MM-dd")), ConnectionString, 0));
            }
            catch (Exception Ex_Error) { throw new Exception(string.Format("GetAccount: {0}", Ex_Error.Message)); }
        }

        /// <summary>
        /// Verificar si existe la cuenta origen en el rango
        /// </summary>
        /// <param name="AccountNumber"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <returns></returns>
        public int GetAccount(int AccountNumber, DateTime startDate, DateTime endDate)
        {
            try
            {
                // Same count as the string overload, but the account is compared as a bare number
                // with no dash stripping; errors are labelled "VerifyAccount".
                return Convert.ToInt32(SqlHelper.ExecuteScalar(string.Format("SELECT COUNT(*) AS CANTIDAD FROM {0} WHERE {1} > 0 AND {2} = {3} AND CAST({4} AS DATE) BETWEEN '{5}' AND '{6}' ",
                                                                                            HeaderTableName, "Num_Doc", "CuentaOrigen", AccountNumber, "FechaMovimientoBanco", startDate.ToString("yyyy-MM-dd"), endDate.ToString("yyyy-MM-dd")), ConnectionString, 0));
            }
            catch (Exception Ex_Error) { throw new Exception(string.Format("VerifyAccount: {0}", Ex_Error.Message)); }
        }

        #endregion
    }
}

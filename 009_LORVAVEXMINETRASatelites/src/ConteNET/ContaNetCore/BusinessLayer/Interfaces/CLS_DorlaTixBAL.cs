/*
 * Imports one month's accounting entries from a spreadsheet into the ContaNET_NewPolizasSAT book
 * dataset, and reports whether entries already exist for a given period. ImportPolizasXlsFile
 * reads the first sheet and marks that period's stored rows deleted. It then builds a new dataset
 * row from each non-empty spreadsheet row, appending every mismatch or conversion error to
 * MessageProcessResult through MensajeValidacion. GetAndValidateUUID picks the UUID column and
 * checks it with ValidateUuidFormat, which splits multi-value cells and tests each piece against
 * the shared compiled _IsUUID pattern. Update is called only when no message was collected, so the
 * deletions and insertions are handed on together in that single call.
 */
using System;
using System.Linq;
using System.Text;
using System.Data;
using System.IO;
using System.Windows.Forms;
using LORVAVEX.PROCNASA.BusinessLayer;
using System.Text.RegularExpressions;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.Interfaces;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.Interfaces
{
    /// <summary>
    /// *
    /// --------------------------------------------------------    
    /// Clase de almacenamiento de datos de la entidad DorlaTixBAL
    /// --------------------------------------------------------
    /// </summary>
    public class CLS_DorlaTixBAL
    {

        /// Importacion PolizasSAT
        //2016-11-21
        /// <returns>True/False si proceso correcta o incorrectamente</returns>
        private string _VersionXmlSAT = "1.1";
        public bool ImportPolizasXlsFile(string PolizasXlsFile, int Anio, int Mes, out string MessageProcessResult)
        {
            // Starts at 1 and is incremented before each non-empty row is handled, so the first
            // non-empty row is reported as row 2, the next as 3, and so on; rows skipped by
            // ValidateRow do not advance it.
            Int32 CounterRow = 1;
            StringBuilder sb = new StringBuilder();
            DataSet ds_XlSfile = null;
            DataTable dt_XlSfile = null;
            // Declared outside the row loop, so a value taken from one row's Moneda column remains
            // for later rows unless replaced; it is written to each row's CompNalMoneda.
            string NationalMoney = string.Empty;
            double TotalCreditos = 0, TotalCargos = 0, TC = 0;
            // The out parameter starts empty, and emptiness later decides whether anything is
            // saved, so every validation problem is appended here instead of being thrown.
            MessageProcessResult = String.Empty;

            try
            {

                // A null or empty path skips all work and the method returns true with an empty
                // message; a non-empty path to a missing file throws.
                if (!string.IsNullOrEmpty(PolizasXlsFile))
                {

                    if (File.Exists(PolizasXlsFile))
                    {

                        // The general configuration is read once, and its RFCcliente is the
                        // taxpayer RFC each row must match.
                        CLS_GeneralConfigBAL c = new CLS_GeneralConfigBAL();
                        CLS_GeneralConfigEntity e = c.GetEntityObject();

                        //carga Excel
                        ds_XlSfile = CLS_Excel.GetExcelData(PolizasXlsFile);
                        if (ds_XlSfile == null)
                        {
                        }
                        // Only the first table of the loaded workbook is read.
                        dt_XlSfile = ds_XlSfile.Tables[0];

                        //ELIMINAR CONTENIDO DE POLIZAS_TEMP
                        CLS_BookDataset PolizasSATDs = null;
                        // Selects the stored rows for the requested month and year with NUM_DOC
                        // above zero, which are the rows this import replaces; ExistsPoliza
                        // applies the same filter.
                        PolizasSATDs = new CLS_BookDataset("ContaNET_NewPolizasSAT", "MesPeriodo = " + Mes.ToString() + " AND AnioPeriodo = " + Anio.ToString() + " AND [NUM_DOC]>0");
                        if (PolizasSATDs.HeaderTable.Rows.Count > 0)
                        {
                            foreach (DataRow dr in PolizasSATDs.HeaderTable.Rows)
                            {
                                // Delete marks each loaded row in the DataTable; the change is
                                // handed on only by the final Update, which runs only if no
                                // message was collected.
                                dr.Delete();
                            }
                        }

                        // Fewer than 30 columns replaces the message with a count error, which
                        // alone prevents the final Update; processing of the rows still continues.
                        if (dt_XlSfile.Columns.Count < 30)
                        {
                            MessageProcessResult = "El archivo tiene " + dt_XlSfile.Columns.Count + " columnas, y debe tener 31 columnas.";
                        }

                        foreach (DataRow r in dt_XlSfile.Rows)
                        {
                            // A row in which every cell is empty is skipped, with no message and
                            // no change to CounterRow.
                            if (ValidateRow(r))
                            {
                                CounterRow++;
                                SetProgramMessage(string.Format("Validando Renglon {0}", CounterRow));

                                // Each check compares trimmed text and appends a message naming
                                // the row rather than stopping, so one pass reports every
                                // mismatch; the period check is textual, so a cell holding "03"
                                // fails against Mes 3, whose text is "3".
                                if (r["VersionDocumentoSAT"].ToString().Trim() != this._VersionXmlSAT) MessageProcessResult += MensajeValidacion(CounterRow, "Columna VersionDocumentoSAT no coincide con: " + this._VersionXmlSAT);
                                if (r["RFCcontribuyente"].ToString().Trim() != e.RFCcliente) MessageProcessResult += MensajeValidacion(CounterRow, "Columna RFCcontribuyente no coincide con: " + e.RFCcliente);
                                if (r["MesPeriodo"].ToString().Trim() != Mes.ToString().Trim()) MessageProcessResult += MensajeValidacion(CounterRow, "Columna MesPeriodo no coincide con: " + Mes.ToString());
                                if (r["AnioPeriodo"].ToString().Trim() != Anio.ToString().Trim()) MessageProcessResult += MensajeValidacion(CounterRow, "Columna AnioPeriodo no coincide con: " + Anio.ToString());
                                if (string.Compare(r["Moneda"].ToString().Trim(), "MXN") != 0 | string.Compare(r["Moneda"].ToString().Trim(), "USD") != 0) NationalMoney = r["Moneda"].ToString().Trim();

                                // The exchange rate written to CompNalTipCambio is fixed at 1.0
                                // for every row.
                                TC = 1.0;

                                // A blank Cargos or Creditos cell counts as 0, and other text is
                                // parsed with the current culture's number format. Non-numeric
                                // text throws here, outside the per-group try blocks, so the
                                // exception leaves the method rather than becoming a row message.
                                TotalCargos += Convert.ToDouble(string.IsNullOrEmpty(r["Cargos"].ToString().Trim()) ? 0 : Convert.ToDouble(r["Cargos"].ToString().Trim()));
                                TotalCreditos += Convert.ToDouble(string.IsNullOrEmpty(r["Creditos"].ToString().Trim()) ? 0 : Convert.ToDouble(r["Creditos"].ToString().Trim()));

                                DataRow newr = null;
                                // The new row takes the target table's schema and is added even
                                // when some guarded groups below fail; each such failure leaves a
                                // message, so Update is then skipped.
                                newr = PolizasSATDs.HeaderTable.NewRow();
                                #region Columnas de Encabezado
                                // Each column group has its own try block, so a failure is
                                // reported under its group label (Polizas, Poliza, Transacción or
                                // CompNal) and the remaining groups are still filled.
                                try
                                {
                                    newr["VersionDocumentoSAT"] = r["VersionDocumentoSAT"].ToString().Trim();
                                    newr["RFCcontribuyente"] = r["RFCcontribuyente"].ToString().Trim();
                                    newr["MesPeriodo"] = r["MesPeriodo"].ToString().Trim();
                                    newr["AnioPeriodo"] = r["AnioPeriodo"].ToString().Trim();
                                    newr["TipoSolicitud"] = "";
                                    newr["NumOrden"] = "";
                                    newr["NumTramite"] = "";
                                }
                                catch (Exception ex) { MessageProcessResult += MensajeValidacion(CounterRow, "Polizas " + ex.Message); }

                                try
                                {
                                    newr["NumUnIdenPol"] = r["NumPoliza"].ToString().Trim();
                                    newr["Concepto"] = r["ConceptoPoliza"].ToString().Trim();
                                    // A blank or whitespace FechaPoliza leaves Fecha unset; other
                                    // text is passed to CLS_DateTime.ParseExact, and a parse
                                    // failure is reported under the Poliza label.
                                    if (!string.IsNullOrWhiteSpace(Convert.ToString(r["FechaPoliza"])))
                                    {
                                        newr["Fecha"] = CLS_DateTime.ParseExact(Convert.ToString(r["FechaPoliza"]));
                                    }

                                }
                                catch (Exception ex) { MessageProcessResult += MensajeValidacion(CounterRow, "Poliza " + ex.Message); }


                                try
                                {
                                    newr["NumCuenta"] = r["NumCuenta"].ToString().Trim();
                                    // ConceptoPartida feeds both the account description and the
                                    // line concept.
                                    newr["DescCta"] = r["ConceptoPartida"].ToString().Trim();
                                    newr["ConceptoPartida"] = r["ConceptoPartida"].ToString().Trim();
                                    // This repeats the conversion already done for the running
                                    // totals above, so any row reaching this point has amounts
                                    // that parse.
                                    newr["Cargos"] = Convert.ToDouble(string.IsNullOrEmpty(r["Cargos"].ToString().Trim()) ? 0 : Convert.ToDouble(r["Cargos"].ToString().Trim()));
                                    newr["Creditos"] = Convert.ToDouble(string.IsNullOrEmpty(r["Creditos"].ToString().Trim()) ? 0 : Convert.ToDouble(r["Creditos"].ToString().Trim()));

                                }
                                catch (Exception ex) { MessageProcessResult += MensajeValidacion(CounterRow, "Transacción " + ex.Message); }
                                try
                                {
                                    // Stores the validated UUID text, or an empty string when
                                    // neither UUID column has a value. An invalid UUID is reported
                                    // under the CompNal label, and the remaining CompNal columns
                                    // in this block stay unset.
                                    newr["UUID_CFDI"] = GetAndValidateUUID(r);
                                    newr["CompNalRFC"] = "";
                                    newr["CompNalMontoTotal"] = 0;
                                    newr["CompNalMoneda"] = NationalMoney;
                                    newr["CompNalTipCambio"] = TC;
                                }
                                catch (Exception ex) { MessageProcessResult += MensajeValidacion(CounterRow, "CompNal " + ex.Message); }
                                PolizasSATDs.HeaderTable.Rows.Add(newr);
                                #endregion
                            }
                        }

                        // Totals are compared after rounding to two decimals, so 100.004 in
                        // charges against 100.001 in credits counts as balanced (both become
                        // 100.00). By contrast, 100.006 against 100.001 (100.01 versus 100.00)
                        // adds a message under the last row number.
                        if (Math.Round(TotalCargos, 2) != Math.Round(TotalCreditos, 2))
                        {
                            MessageProcessResult += MensajeValidacion(CounterRow, "La suma de las Columnas de Cargos y Creditos no coinciden: [Cargos=" + TotalCargos + "] y [Creditos=" + TotalCreditos + "]");
                        }
                        // Saving requires a completely empty message, so the column-count message
                        // or any single row message blocks it; on success the empty text is
                        // replaced by a confirmation.
                        if (string.IsNullOrEmpty(MessageProcessResult))
                        {
                            PolizasSATDs.Update();
                            MessageProcessResult = "Archivo de PÓLIZAS procesado correctamente.";
                        }

                    }
                    else { throw new Exception("No se especifico archivo de Polizas o el archivo No Existe."); }
                }

                // True only means no exception escaped, so callers must read MessageProcessResult
                // to learn whether rows were saved.
                return true;
            }
            catch (Exception ex) { throw ex; }

        }
        //Valida si existen registros de la tabla ContaNET_NewPolizasSAT por Ejercicio y Periodo.
        public bool ExistsPoliza(Int32 Ejercicio, Int32 Periodo)
        {
            try
            {
                CLS_BookDataset PolizasSATDs = null;
                // Uses the same month, year and NUM_DOC filter as the import, so true means an
                // import for that period would delete existing rows.
                PolizasSATDs = new CLS_BookDataset("ContaNET_NewPolizasSAT", "MesPeriodo = " + Periodo.ToString() + " AND AnioPeriodo = " + Ejercicio.ToString() + " AND [NUM_DOC]>0");

                if (PolizasSATDs != null && PolizasSATDs.HeaderTable != null && PolizasSATDs.HeaderTable.Rows.Count > 0)
                {
                    return true;
                }
                return false;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #region Metodos Privados

        void SetProgramMessage(string Message)
        {
        }

        /// <summary>
        /// Validar si datos del Row no estan vacios.
        /// </summary>
        /// <param name="row"></param>
        /// <returns>Devuelve falso si el registro esta vacio</returns>
        bool ValidateRow(DataRow row)
        {
            // Returns true at the first column whose value has non-empty text, and DBNull converts
            // to empty text. A cell holding only spaces counts as data because nothing is trimmed
            // here.
            foreach (DataColumn c in row.Table.Columns)
            {
                if (!string.IsNullOrEmpty(row[c.ColumnName].ToString()))
                {
                    return true;
                }
            }
            return false;
        }

        string MensajeValidacion(Int32 reng, string msje)
        {
            // Each message starts with a newline, so appended messages stack one per line. For
            // example, reng 5 and msje "X" give a newline followed by "Renglón: 5 Msje: X", and a
            // reng of 0 or less omits the row part.
            string Message = Environment.NewLine + (reng > 0 ? "Renglón: " + reng : "") + " Msje: " + msje;
            return Message;
        }

        /// <summary>
        /// Matches one GUID as hexadecimal groups of 8-4-4-4-12 joined by hyphens, with an opening
        /// brace and a closing brace each optional on its own; being static, one compiled instance
        /// is shared by every row.
        /// </summary>
        private static Regex _IsUUID = new Regex(@"^(\{){0,1}[0-9a-fA-F]{8}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{12}(\}){0,1}$", RegexOptions.Compiled);

        /// <summary>
        /// Prefers the "UUID - NumAtCard" column and uses "UUID Nomina" only when the first is
        /// empty; when both are empty the result is an empty string. Any exception, including one
        /// from a missing column, is replaced by the same generic invalid-UUID exception.
        /// </summary>
        private string GetAndValidateUUID(DataRow row)
        {
            string UUID = string.Empty;
            string UUID_NumAtCard = string.Empty;
            string UUID_Nomina = string.Empty;
            try
            {
                if (row != null)
                {
                    UUID_NumAtCard = row["UUID - NumAtCard"].ToString().Trim();
                    UUID_Nomina = row["UUID Nomina"].ToString().Trim();

                    if (!string.IsNullOrEmpty(UUID_NumAtCard))
                    {

                        if (!ValidateUuidFormat(UUID_NumAtCard))
                        {
                            throw (new Exception("UUID especificado no es valido o formato es incorrecto."));
                        }

                        UUID = UUID_NumAtCard;
                    }
                    else if (!string.IsNullOrEmpty(UUID_Nomina))
                    {

                        if (!ValidateUuidFormat(UUID_Nomina))
                        {
                            throw (new Exception("UUID especificado no es valido o formato es incorrecto."));
                        }

                        UUID = UUID_Nomina;
                    }

                }
                return UUID;
            }
            catch
            {
                throw (new Exception("UUID especificado no es valido o formato es incorrecto."));
            }

        }

        private bool ValidateUuidFormat(string UUID)
        {
            string[] arrayUUID;
            bool Result = true;
            try
            {
                // Empty or whitespace-only text counts as valid.
                if (UUID.ToString().Trim() != string.Empty)
                {
                    // Splits on semicolons when one is present and otherwise on spaces, so "A;B"
                    // yields two items. A trailing semicolon or a doubled space yields an empty
                    // item, which fails the pattern.
                    arrayUUID = (UUID.Contains<char>(';') ? UUID.Split(';') : UUID.Split(' '));

                    if (arrayUUID != null)
                    {
                        foreach (string uuidItem in arrayUUID)
                        {
                            // A single non-matching item makes the whole value invalid; the loop
                            // continues, but Result stays false.
                            if (!_IsUUID.IsMatch(uuidItem)) Result = false;

                        }
                    }
                }
                return Result;

            }
            catch (Exception ex)
            {
                // Any exception raised during checking is rethrown with the method name prefixed
                // to its message.
                throw (new Exception(string.Format("ValidateUuidFormat: {0}", ex.Message)));
            }
        }


        #endregion

    }
}

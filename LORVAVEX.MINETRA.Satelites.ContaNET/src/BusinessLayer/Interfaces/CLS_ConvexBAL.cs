/*
 * Imports accounting entries for one year and month from the first sheet of an Excel file into the
 * ContaNET_NewPolizasSAT dataset, and reports whether that dataset already holds rows for a
 * period. ImportPolizasXlsFile loads the period's rows and marks them deleted, then walks the
 * sheet. Each non-empty row is checked against the expected version, the configured RFC and the
 * requested period; its amounts are summed, and it is copied field by field into a new row. Most
 * problems are appended to the out message rather than stopping the loop, and the dataset is
 * updated only if that message is still empty at the end.
 */
using System;
using System.Data;
using System.Linq;
using System.Text;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook;
using System.IO;
using System.Text.RegularExpressions;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.Interfaces
{
    public class CLS_ConvexBAL
    {
        /// <summary>
        /// VARIABLES GLOBALES O INICIALIZABLES
        /// </summary>
        private string _VersionXmlSAT = "1.1";
        /// <summary>
        /// constructor
        /// </summary>
        public CLS_ConvexBAL()
        {
        }


        /// <summary>
        /// Importa Archivo XLS para generar polizas para el envio de Polizas.
        /// </summary>
        /// <param name="PolizasXlsFile">Archivo Excel a Procesar.</param>
        /// <param name="Anio">Ejercicio</param>
        /// <param name="Mes">Periodo</param>
        /// <param name="MessageProcessResult">Mensaje o error de Respuesta en caso de respuestas erroneas</param>
        /// <returns>True al terminar el proceso.</returns>
        public bool ImportPolizasXlsFile(string PolizasXlsFile, int Anio, int Mes, out string MessageProcessResult)
        {
            // Row counter used in messages. It starts at 1 and is raised before each non-empty row
            // is checked, so the first data row is reported as 2. Blank rows do not advance it.
            int IntReg = 1;
            StringBuilder SBBuilder = new StringBuilder();
            DataTable DTtablein = null;
            string CurrencyXlsFileSAT = string.Empty;

            Double CargosAcV = 0, AbonosAcV = 0, TipoCambioAcV = 0;

            // The out message also serves as the error flag: anything appended during the run
            // keeps the dataset from being updated at the end, so it must start empty.
            MessageProcessResult = string.Empty;
            try
            {
                //Si se recive el archivo.
                if (!string.IsNullOrEmpty(PolizasXlsFile))
                {
                    // A null or empty path skips everything, and the method returns true with an
                    // empty message; a path to a missing file throws instead.
                    if (File.Exists(PolizasXlsFile))
                    {
                        CLS_GeneralConfigBAL V_GeneralConfigBAL = new CLS_GeneralConfigBAL();
                        EntityLayer.CLS_GeneralConfigEntity V_GeneralConfigEnt = V_GeneralConfigBAL.GetEntityObject();

                        //Lee el archivo Excel en un DataTable
                        DTtablein = LORVAVEX.PROCNASA.BusinessLayer.CLS_Excel.GetExcelData(PolizasXlsFile).Tables[0];
                        //Crea un Dataset Temporal en base al Esquema
                        CLS_BookDataset TMPDTBook = null;
                        // The filter selects the requested month and year with NUM_DOC above zero
                        // by joining the two integers into the string. ExistsPoliza builds the
                        // same filter.
                        TMPDTBook = new CLS_BookDataset("ContaNET_NewPolizasSAT", "MesPeriodo = " + Mes.ToString() + " AND AnioPeriodo = " + Anio.ToString() + " AND [NUM_DOC]>0");
                        //Si existen registros, borra los existentes del periodo
                        if (TMPDTBook.HeaderTable.Rows.Count > 0)
                        {
                            // Rows already held for the period are only marked deleted here. The
                            // deletions stay pending beside the new rows and reach the Update call
                            // only when no message was recorded.
                            foreach (DataRow item in TMPDTBook.HeaderTable.Rows)
                            {
                                item.Delete();
                            }
                        }

                        if (DTtablein.Columns.Count < 30)
                        {
                            MessageProcessResult = "El archivo tiene " + DTtablein.Columns.Count + " columnas, y debe tener 31 columnas.";
                        }

                        //Migracion
                        foreach (DataRow dr in DTtablein.Rows)
                        {
                            // A row whose cells are all empty is skipped without a message, so
                            // trailing blank lines in the sheet are ignored.
                            if (ValidateRow(dr))
                            {
                                IntReg++;
                                SetProgramMessage(string.Format("Validando Renglon {0}", IntReg));


                                // These checks only add messages; a mismatching row is still
                                // copied below but blocks the final Update.
                                if (dr["VersionDocumentoSAT"].ToString().Trim() != _VersionXmlSAT)
                                {
                                    MessageProcessResult += MensajeValidacion(IntReg, "Columna VersionDocumentoSAT no coincide con: " + _VersionXmlSAT);
                                }
                                if (dr["RFCcontribuyente"].ToString().Trim() != V_GeneralConfigEnt.RFCcliente)
                                {
                                    MessageProcessResult += MensajeValidacion(IntReg, "Columna RFCcontribuyente no coincide con: " + V_GeneralConfigEnt.RFCcliente);
                                }
                                // The month is compared as text with Mes's digits. With Mes = 3, a
                                // cell holding "03" adds a mismatch message.
                                if (dr["MesPeriodo"].ToString().Trim() != Mes.ToString().Trim())
                                {
                                    MessageProcessResult += MensajeValidacion(IntReg, "Columna MesPeriodo no coincide con: " + Mes.ToString());
                                }
                                if (dr["AnioPeriodo"].ToString().Trim() != Anio.ToString().Trim())
                                {
                                    MessageProcessResult += MensajeValidacion(IntReg, "Columna AnioPeriodo no coincide con: " + Anio.ToString());
                                }

                                if (string.Compare(dr["Moneda"].ToString().Trim(), "MXN") != 0 |
                                     string.Compare(dr["Moneda"].ToString().Trim(), "USD") != 0)
                                {
                                    CurrencyXlsFileSAT = dr["Moneda"].ToString().Trim();
                                }
                                TipoCambioAcV = 1;

                                CargosAcV += Convert.ToDouble(string.IsNullOrEmpty(dr["Cargos"].ToString().Trim()) ? 0 : Convert.ToDouble(dr["Cargos"].ToString().Trim()));
                                AbonosAcV += Convert.ToDouble(string.IsNullOrEmpty(dr["Creditos"].ToString().Trim()) ? 0 : Convert.ToDouble(dr["Creditos"].ToString().Trim()));


                                DataRow TMPDRInvoice = null;
                                // NewRow takes its columns from HeaderTable, so every name written
                                // below must exist there or the assignment fails into the
                                // surrounding catch.
                                TMPDRInvoice = TMPDTBook.HeaderTable.NewRow();

                                // Fields are filled in four separate try blocks, each labelling
                                // its message. A failure stops only the rest of its own block, and
                                // the partly filled row is still added.
                                try
                                {
                                    TMPDRInvoice["VersionDocumentoSAT"] = dr["VersionDocumentoSAT"].ToString().Trim();
                                    TMPDRInvoice["RFCcontribuyente"] = dr["RFCcontribuyente"].ToString().Trim();
                                    TMPDRInvoice["MesPeriodo"] = dr["MesPeriodo"].ToString().Trim();
                                    TMPDRInvoice["AnioPeriodo"] = dr["AnioPeriodo"].ToString().Trim();
                                    TMPDRInvoice["TipoSolicitud"] = ""; //Se deja vacio por el SAT
                                    TMPDRInvoice["NumOrden"] = "";
                                    TMPDRInvoice["NumTramite"] = "";
                                }
                                catch (Exception Ex)
                                {
                                    MessageProcessResult += MensajeValidacion(IntReg, "Polizas " + Ex.Message);
                                }
                                try
                                {
                                    TMPDRInvoice["NumUnIdenPol"] = dr["NumPoliza"].ToString().Trim();
                                    TMPDRInvoice["Concepto"] = dr["ConceptoPoliza"].ToString().Trim();

                                    // Fecha is set only when FechaPoliza is not blank; otherwise
                                    // it keeps the NewRow default. A parse failure is reported
                                    // under the Poliza label.
                                    if (!string.IsNullOrWhiteSpace(Convert.ToString(dr["FechaPoliza"])))
                                    {
                                        TMPDRInvoice["Fecha"] = LORVAVEX.PROCNASA.BusinessLayer.CLS_DateTime.ParseExact((Convert.ToString(dr["FechaPoliza"])));
                                    }
                                }
                                catch (Exception Ex)
                                {
                                    MessageProcessResult += MensajeValidacion(IntReg, "Poliza " + Ex.Message);
                                }
                                try
                                {
                                    TMPDRInvoice["NumCuenta"] = dr["NumCuenta"].ToString().Trim();
                                    TMPDRInvoice["DescCta"] = dr["ConceptoPartida"].ToString().Trim();
                                    TMPDRInvoice["ConceptoPartida"] = dr["ConceptoPartida"].ToString().Trim();
                                    TMPDRInvoice["Cargos"] = Convert.ToDouble(string.IsNullOrEmpty(dr["Cargos"].ToString().Trim()) ? 0 : Convert.ToDouble(dr["Cargos"].ToString().Trim()));
                                    TMPDRInvoice["Creditos"] = Convert.ToDouble(string.IsNullOrEmpty(dr["Creditos"].ToString().Trim()) ? 0 : Convert.ToDouble(dr["Creditos"].ToString().Trim()));
                                }
                                catch (Exception Ex)
                                {
                                    MessageProcessResult += MensajeValidacion(IntReg, "Transacción " + Ex.Message);
                                }
                                try
                                {
                                    // A malformed UUID throws on this line and skips the three
                                    // assignments after it. The row is reported under CompNal and
                                    // keeps defaults in those columns.
                                    TMPDRInvoice["UUID_CFDI"] = GetAndValidateUUID(dr);
                                    TMPDRInvoice["CompNalRFC"] = "";
                                    TMPDRInvoice["CompNalMontoTotal"] = 0;
                                    TMPDRInvoice["CompNalMoneda"] = CurrencyXlsFileSAT;
                                    TMPDRInvoice["CompNalTipCambio"] = TipoCambioAcV;

                                }
                                catch (Exception Ex)
                                {
                                    MessageProcessResult += MensajeValidacion(IntReg, "CompNal " + Ex.Message);
                                }


                                //Agregar al Dataset las lineas leidas del Excel
                                TMPDTBook.HeaderTable.Rows.Add(TMPDRInvoice);
                            }
                        }

                        // Totals are compared after rounding to two decimals: Cargos 100.004 and
                        // Creditos 100.001 both become 100.00 and pass. The message carries the
                        // last counted row number.
                        if (Math.Round(CargosAcV, 2) != Math.Round(AbonosAcV, 2))
                        {
                            MessageProcessResult += MensajeValidacion(IntReg, "La suma de las Columnas de Cargos y Creditos no coinciden: [Cargos=" + CargosAcV + "] y [Creditos=" + AbonosAcV + "]");
                        }

                        // A single recorded message, from any row, blocks both the pending
                        // deletions and all the new rows.
                        if (string.IsNullOrEmpty(MessageProcessResult))
                        {
                            TMPDTBook.Update();

                            MessageProcessResult = "Archivo de PÓLIZAS procesado correctamente.";
                        }
                    }
                    else
                    {
                        throw new Exception("No se especifico archivo de Polizas o el archivo No Existe.");
                    }
                }
                // true is returned whenever no exception escapes, including when validation
                // messages blocked the update. Callers must read MessageProcessResult to tell the
                // cases apart.
                return true;
            }
            catch (Exception Ex)
            {
                throw Ex;
            }
        }
        /// <summary>
        /// Verifica que exista la poliza con base en el ejercicio y el periodo
        /// </summary>
        /// <param name="Ejercicio">Ejercicio</param>
        /// <param name="Periodo">Periodo</param>
        /// <returns>TRUE si existe, o FALSE si no existe</returns>
        public bool ExistsPoliza(int Ejercicio, int Periodo)
        {
            try
            {
                CLS_BookDataset TMPDTBook = null;
                // A true result means the dataset already holds rows for the period, and an import
                // for that period would mark them deleted.
                TMPDTBook = new CLS_BookDataset("ContaNET_NewPolizasSAT", "MesPeriodo = " + Periodo.ToString() + " AND AnioPeriodo = " + Ejercicio.ToString() + " AND [NUM_DOC]>0");
                if (TMPDTBook != null && TMPDTBook.HeaderTable != null && TMPDTBook.HeaderTable.Rows.Count > 0)
                {
                    return true;
                }
                return false;
            }
            catch (Exception Ex)
            {
                throw Ex;
            }

        }
        /// <summary>
        /// Recibe un mensaje de avance del proceso; no realiza ninguna accion.
        /// </summary>
        /// <param name="Message">Mensaje del procesamiento realizado.</param>
        private void SetProgramMessage(string Message)
        {
        }

        /// <summary>
        /// Valida contenidos de los Renglones
        /// </summary>
        /// <param name="row">Renglón de DataRow de un Origen de datos de Excel</param>
        /// <returns>True o False si el renglon tienen informacion, o regresa False para saltar a la siguiente</returns>
        private bool ValidateRow(DataRow row)
        {
            // Returns true at the first column whose value is non-empty as text. DBNull becomes an
            // empty string, so a row of empty cells yields false, while a cell of spaces counts as
            // content.
            foreach (DataColumn item in row.Table.Columns)
            {
                if (!string.IsNullOrEmpty(row[item.ColumnName].ToString()))
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        ///  Devuelve informacion adicional e los mensajes de validacion o de Error.
        /// </summary>
        /// <param name="reng">Numero de Renglón</param>
        /// <param name="msje">Mensaje a validacion o Error</param>
        /// <returns>Regresa el texto con todos los datos para presentar el mensaje.</returns>
        private string MensajeValidacion(int reng, string msje)
        {
            // For example, MensajeValidacion(3, "x") gives a new line and then "Renglón: 3 Msje:
            // x". A row number of 0 or less drops the row part.
            return Environment.NewLine + (reng > 0 ? "Renglón: " + reng : "") + " Msje: " + msje;
        }

        /// <summary>
        /// obtiene y valida si el UUID es correcto
        /// </summary>
        /// <param name="row">DataRow</param>
        /// <returns>String con el valor correcto</returns>
        private string GetAndValidateUUID(DataRow row)
        {
            string uuid = string.Empty;

            string uuidNumAtCard = string.Empty;
            string uuidNomina = string.Empty;

            try
            {
                if (row != null)
                {
                    // NumAtCard takes precedence, and Nomina is used only when NumAtCard is empty;
                    // if both are empty, the result is empty. A sheet missing either column fails
                    // every row with the UUID message.
                    uuidNumAtCard = row["UUID - NumAtCard"].ToString().Trim();
                    uuidNomina = row["UUID Nomina"].ToString().Trim();
                    if (!string.IsNullOrEmpty(uuidNumAtCard))
                    {
                        if (!ValidateUuidFormat(uuidNumAtCard))
                        {
                            throw new Exception("UUID especificado no es valido o formato es incorrecto.");
                        }
                        uuid = uuidNumAtCard;
                    }
                    else
                    if (!string.IsNullOrEmpty(uuidNomina))
                    {
                        if (!ValidateUuidFormat(uuidNomina))
                        {
                            throw new Exception("UUID especificado no es valido o formato es incorrecto.");
                        }
                        uuid = uuidNomina;
                    }
                }
                return uuid;
            }
            catch
            {
                // Any exception in this method is replaced by the same UUID message, so the
                // original cause does not reach the caller.
                throw new Exception("UUID especificado no es valido o formato es incorrecto.");
            }
        }


        #region Metodos Privados

        /// <summary>
        /// Regex o expresion regular con el formato de UUID
        /// </summary>
        private static Regex _IsUUID = new Regex(
                "^(\\{){0,1}[0-9a-fA-F]{8}\\-[0-9a-fA-F]{4}\\-[0-9a-fA-F]{4}\\-[0-9a-fA-F]{4}\\-[0-9a-fA-F]{12}(\\}){0,1}$",
                RegexOptions.Compiled
        );

        /// <summary>
        /// Valida que el formato del UUID sea el correcto.
        /// </summary>
        /// <param name="UUID">Uuid a Validar</param>
        /// <returns>True si es valido, y False si es incorrecto.</returns>
        private bool ValidateUuidFormat(string UUID)
        {
            string[] arUUID;
            bool IsValid = true;

            try
            {
                // A blank value counts as valid. Otherwise the text is split on ';' if present,
                // and on spaces if not, and each piece must match the pattern by itself.
                if (UUID.ToString().Trim() != string.Empty)
                {
                    if (UUID.Contains(';'))
                    {
                        arUUID = UUID.Split(';');
                    }
                    else
                    {
                        arUUID = UUID.Split(' ');
                    }
                    if (arUUID != null)
                    {
                        foreach (string item in arUUID)
                        {
                            // One failing piece makes the whole value invalid. "A;B" with two
                            // well-formed UUIDs passes, but "A; B" fails because the second piece
                            // starts with a space. A trailing ';' leaves an empty piece and fails
                            // too.
                            if (!_IsUUID.IsMatch(item))
                            {
                                IsValid = false;
                            }
                        }
                    }
                }
                return IsValid;
            }
            catch (Exception Ex)
            {
                throw new Exception(string.Format("ValidateUuidFormat: {0}", Ex.Message));
            }
        }
        #endregion

    }

}

/*
 * Reads ePoliza rows for a process month and year, writes an embedded sample spreadsheet to disk
 * and opens it, makes sure a stored import-results email template exists, and renders a DataTable
 * as styled HTML for email. Both queries build their SQL from the integer arguments and run it
 * through SqlHelper.ExecuteDatatable with the system connection string. FormatoExcelLayout depends
 * on the instance's ApplicationPath field, so callers should set it first. The nested
 * EmailTemplateNames and EmailVariables constants link VerifyMailTemplate to the template name it
 * looks up and saves, and to the tokens placed in the stored body.
 */
using System;
using System.Data;
using System.Text;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.BusinessLayer;
using System.IO;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer
{
    public class CLS_ContabilidadElectronicaBAL
    {
        public const string VersionSAT = "1.1";

        /// <summary>
        /// Base directory under which FormatoExcelLayout creates its CXCtmp folder; left empty,
        /// Path.Combine yields the relative path "CXCtmp", resolved against the process's current
        /// directory.
        /// </summary>
        public string ApplicationPath = "";

        /// <summary>
        /// Returns a single column of distinct folio values, sorted, for the given month and year.
        /// For example, Mes=3 and Anio=2024 produce WHERE (MESPROCESO=3 AND ANIOPROCESO =2024 AND
        /// num_doc &gt; 0).
        /// </summary>
        public DataTable ObtenerFoliosPolizas(int Mes, int Anio)
        {
            try
            {
                string SQLQuery = "SELECT DISTINCT FolioPoliza FROM ePoliza ";
                // Mes and Anio are ints, so only digits (and a possible minus sign) enter the SQL
                // text. Rows whose num_doc is zero or negative are excluded.
                SQLQuery += @"WHERE (MESPROCESO=" + Mes + @" AND ANIOPROCESO =" + Anio + @" AND num_doc > 0) ";
                SQLQuery += @"ORDER BY FOLIOPOLIZA";

                return LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(SQLQuery, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Returns every column of the matching ePoliza rows, ordered by folio. Unlike
        /// ObtenerFoliosPolizas there is no DISTINCT, so a folio appears once per stored row.
        /// </summary>
        public DataTable ObtenerPolizas(int Mes, int Anio)
        {
            try
            {
                string SQLQuery = "SELECT * FROM ePoliza ";
                SQLQuery += @"WHERE (MESPROCESO=" + Mes + @" AND ANIOPROCESO =" + Anio + @"AND num_doc > 0) ";
                SQLQuery += @"ORDER BY FOLIOPOLIZA";

                return LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(SQLQuery, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// XLSname selects one of three embedded resources by exact, case-sensitive match on
        /// "Catalogo", "Balanza" or "Polizas". Any other value matches no case and leaves fileBytes
        /// null when it reaches WriteFile.
        /// </summary>
        public void FormatoExcelLayout(string XLSname)
        {
            string excelFilePath = String.Empty;
            try
            {
                string tempFolder = Path.Combine(this.ApplicationPath, "CXCtmp");
                // The second-resolution timestamp gives each call its own file, for example
                // Balanza_ followed by a 14-digit stamp and .xls. Two calls with the same name
                // within the same second build the same path.
                string tempFilename = String.Format("{0}_{1}.xls", XLSname, DateTime.Now.ToString("yyyyMMddHHmmss"));
                excelFilePath = Path.Combine(tempFolder, tempFilename);

                // The folder must exist before WriteFile runs. CreateDirectory also creates any
                // missing parent directories under ApplicationPath.
                if (!Directory.Exists(tempFolder))
                {
                    Directory.CreateDirectory(tempFolder);
                }

                byte[] fileBytes = null;
                switch (XLSname)
                {
                    case "Catalogo":
                        fileBytes = Properties.Resources._1__CatalogoCuentas_ArchivoEjemplo__1_2;
                        break;
                    case "Balanza":
                        fileBytes = Properties.Resources._2__BalanzaComprobación_ArchivoEjemplo__1_2;
                        break;
                    case "Polizas":
                        fileBytes = Properties.Resources._3___PolizasContables_ArchivoEjemplo__1_3;
                        break;
                }

                // The bytes are written completely before the file is handed to CLS_Excel to open,
                // so the opened file is the freshly written copy.
                CLS_FileAccess.WriteFile(excelFilePath, fileBytes);
                CLS_Excel.OpenExcelFile(excelFilePath);
            }
            catch (Exception ex)
            {
                // The message is printed to the console and rethrown with the method name as a
                // prefix. The new exception carries only that text, not the original as an inner
                // exception.
                string Message = String.Format("FormatoExcelLayout: {0}", ex.Message);
                Console.WriteLine(Message);
                throw new Exception(Message);
            }
        }

        /// <summary>
        /// Looks up the template named ImportResultsEmail. It treats a null result or an Id of zero
        /// or less as missing, and only then builds and saves a new template. An existing template
        /// is left unchanged.
        /// </summary>
        public void VerifyMailTemplate()
        {
            try
            {
                CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_EmailTemplate objEmailTemplateBal = new CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_EmailTemplate();
                CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_EmailTemplateInfo objEmailTemplateInfo = new CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_EmailTemplateInfo();

                objEmailTemplateInfo = objEmailTemplateBal.GetEmailTemplate(EmailTemplateNames.ImportResultsEmail);
                if (objEmailTemplateInfo == null || objEmailTemplateInfo.Id <= 0)
                {
                    CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_EmailTemplateInfo objNewEmailTemplate = new CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_EmailTemplateInfo();
                    // The creation day's short date is fixed into the stored subject; later
                    // imports reuse the same text unless the template is recreated.
                    objNewEmailTemplate.Subject = string.Format("Resumen de la importación {0}", DateTime.Now.ToShortDateString());
                    objNewEmailTemplate.Name = EmailTemplateNames.ImportResultsEmail;
                    objNewEmailTemplate.EmailSender = "notificaciones@mailer.example";
                    objNewEmailTemplate.DisplayName = "ContaNET Importación Automática";

                    // The body has three parts: a head block defining the style1 class, then an
                    // outer bordered table with a greeting row and a row reserved for results.
                    StringBuilder BodyEmail = new StringBuilder();

                    //Estilos del correo.
                    BodyEmail.AppendLine("<head>");
                    BodyEmail.AppendLine("<style type=\"text / css\">");
                    BodyEmail.AppendLine(".style1");
                    BodyEmail.AppendLine("{");
                    BodyEmail.AppendLine("width: 200;");
                    BodyEmail.AppendLine("height: 25px;");
                    BodyEmail.AppendLine("}");
                    BodyEmail.AppendLine("</style>");
                    BodyEmail.AppendLine("</head>");

                    //Titulos del correo.
                    BodyEmail.AppendLine("<table cellspacing=\"0\" cellpadding=\"0\" border=\"0\" align=\"center\" style=\"border-right: 1px solid #0B3567; border-left: 1px solid #0B3567;\">");
                    BodyEmail.AppendLine("<tr>");
                    BodyEmail.AppendLine("<td>");
                    BodyEmail.AppendLine("<p style=\"font-family: Arial, Helvetica, sans-serif; font-size: small\">");
                    BodyEmail.AppendFormat("Estimado administrador: <br><br>&nbsp;&nbsp;&nbsp;Se completó el proceso de importación de informacion de la contabilidad electronica y se ha obtenido el siguiente resultado:<br><br>&nbsp;", EmailVariables.CompanyRFC);
                    BodyEmail.AppendLine("</p>");
                    BodyEmail.AppendLine("</td>");
                    BodyEmail.AppendLine("</tr>");

                    //Tabla de los resultados.
                    BodyEmail.AppendLine("<tr>");
                    BodyEmail.AppendLine("<td style=\"font-family: Arial, Helvetica, sans-serif; font-size: small\">");
                    // The literal token {@ResultTable} is stored in the template rather than any
                    // data, marking where a results table is meant to be substituted.
                    BodyEmail.AppendLine(EmailVariables.ResultTable);
                    BodyEmail.AppendLine("</td>");
                    BodyEmail.AppendLine("</tr>");

                    //Cierre del correo.
                    BodyEmail.AppendLine("</table>");

                    objNewEmailTemplate.Body = BodyEmail.ToString();

                    // Save runs only on the creation path, inside the missing-template branch.
                    objEmailTemplateBal.Save(objNewEmailTemplate);
                }
            }
            catch (Exception ex)
            {
                // Any failure, whether from the lookup or from Save, is rethrown with the method
                // name prefixed to the original message.
                throw new Exception(string.Format("VerifyMailTemplate: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Genera la tabla para los reportes en HTML con estilos para Email
        /// </summary>
        public string BuildTableResultsHTMLCN(DataTable dt)
        {
            try
            {
                // A null table, or one with zero rows, returns an empty string even when columns
                // are defined.
                StringBuilder lstr_TableResults = new StringBuilder();
                if (dt != null && dt.Rows.Count > 0)
                {
                    // The outer borderless table has three rows. The first two hold only spacing
                    // and formatting markup, and the third row contains the bordered grid built
                    // below.
                    lstr_TableResults.AppendLine(@"<table border=0 cellspacing=0 cellpadding=0");
                    lstr_TableResults.AppendLine(@"style='border-collapse:collapse;border:none;mso-yfti-tbllook:1184;mso-padding-alt:");
                    lstr_TableResults.AppendLine(@"0cm 5.4pt 0cm 5.4pt;mso-border-insideh:none;mso-border-insidev:none'>");
                    lstr_TableResults.AppendLine(@"<tr style='mso-yfti-irow:0;mso-yfti-firstrow:yes'>");
                    lstr_TableResults.AppendLine(@"<td width=589 valign=top style='padding:0cm 5.4pt 0cm 5.4pt' class=""style1"">");
                    lstr_TableResults.AppendLine(@"</td>");
                    lstr_TableResults.AppendLine(@"</tr>");
                    lstr_TableResults.AppendLine(@"<tr style='mso-yfti-irow:1'>");
                    lstr_TableResults.AppendLine(@"<td width=589 valign=top style='width:441.4pt;padding:0cm 5.4pt 0cm 5.4pt'>");
                    lstr_TableResults.AppendLine(@"<span");
                    lstr_TableResults.AppendLine(@"class=SpellE><b style='mso-bidi-font-weight:normal'></b></span><b");
                    lstr_TableResults.AppendLine(@"style='mso-bidi-font-weight:normal'></b><o:p></o:p></span></p>");
                    lstr_TableResults.AppendLine(@"</td>");
                    lstr_TableResults.AppendLine(@"</tr>");
                    lstr_TableResults.AppendLine(@"<tr style='mso-yfti-irow:2;mso-yfti-lastrow:yes'>");
                    lstr_TableResults.AppendLine(@"<td width=589 valign=top style='width:441.4pt;padding:0cm 5pt'>");
                    lstr_TableResults.AppendLine(@"<br/>");

                    lstr_TableResults.AppendLine(@"<table class=MsoTableGrid border=1 cellspacing=0 cellpadding=0");
                    lstr_TableResults.AppendLine(@"style='margin-left:1.35pt;border-collapse:collapse;mso-yfti-tbllook:");
                    lstr_TableResults.AppendLine(@"1184;mso-padding-alt:0cm 5.4pt 0cm 5.4pt;mso-border-insideh:none;mso-border-insidev:");
                    lstr_TableResults.AppendLine(@"none'>");

                    lstr_TableResults.AppendLine(@"<tr style='mso-yfti-irow:0;mso-yfti-firstrow:yes;height:17.0pt'>");
                    // The header row has one cell per DataColumn and shows the column name, except
                    // that "Anio" is displayed as "Año".
                    foreach (DataColumn dtColumn in dt.Columns)
                    {
                        lstr_TableResults.AppendLine(@"<td width=142 style='width:106.2pt;padding:0cm 5.4pt 0cm 5.4pt;height:17.0pt'>");
                        lstr_TableResults.AppendLine(@"<p class=MsoNormal><span class=SpellE><b style='mso-bidi-font-weight:normal'><span");
                        lstr_TableResults.AppendLine(@"lang=EN-US style='font-size:10.0pt;font-family:""Arial"",sans-serif;");
                        // AppendFormat adds no line break, so the next AppendLine's "style=..."
                        // text continues the same opening <b tag that this line leaves unfinished.
                        lstr_TableResults.AppendFormat(@"mso-ansi-language:EN-US;mso-fareast-language:EN-US'>{0}</span></b></span><b", (dtColumn.ColumnName.Equals("Anio") ? "Año" : dtColumn.ColumnName));
                        lstr_TableResults.AppendLine(@"style='mso-bidi-font-weight:normal'></b></p>");
                        lstr_TableResults.AppendLine(@"</td>");
                    }
                    lstr_TableResults.AppendLine(@"</tr> ");

                    // Each DataRow becomes one grid row. Cell text comes from the row indexer
                    // formatted with the default ToString, so a DBNull value renders as an empty
                    // cell.
                    foreach (DataRow dtRow in dt.Rows)
                    {
                        lstr_TableResults.AppendLine(@"<tr style='mso-yfti-irow:0;mso-yfti-firstrow:yes;height:17.0pt'>");
                        foreach (DataColumn dtColumn in dt.Columns)
                        {
                            // A column named "Resultado" gets a 650.2pt cell instead of the
                            // 106.2pt used for every other column, because it holds longer text.
                            if (dtColumn.ColumnName.Equals("Resultado"))
                            {
                                lstr_TableResults.AppendLine(@"<td width=142 style='width:650.2pt;padding:0cm 5.4pt 0cm 5.4pt;height:17.0pt'>");
                            }
                            else
                            {
                                lstr_TableResults.AppendLine(@"<td width=142 style='width:106.2pt;padding:0cm 5.4pt 0cm 5.4pt;height:17.0pt'>");
                            }
                            lstr_TableResults.AppendLine(@"<p class=MsoNormal><span class=SpellE><b style='mso-bidi-font-weight:normal'><span");
                            lstr_TableResults.AppendLine(@"lang=EN-US style='font-size:10.0pt;font-family:""Arial"",sans-serif;");
                            lstr_TableResults.AppendFormat(@"mso-ansi-language:EN-US;mso-fareast-language:EN-US'>{0}</span></b></span><b", dtRow[dtColumn.ColumnName]);
                            lstr_TableResults.AppendLine(@"style='mso-bidi-font-weight:normal'></b></p>");
                            lstr_TableResults.AppendLine(@"</td>");
                        }
                        lstr_TableResults.AppendLine(@"</tr> ");
                    }
                    lstr_TableResults.AppendLine(@"</td>");
                    lstr_TableResults.AppendLine(@"</tr>");
                    lstr_TableResults.AppendLine(@"</table>");
                }

                return lstr_TableResults.ToString();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// This is the single name used both for the lookup and for the saved template, so both
        /// paths always refer to the same stored record.
        /// </summary>
        public struct EmailTemplateNames
        {
            public const string ImportResultsEmail = "ImportResultsEmail";
        }

        /// <summary>
        /// These are the token strings: ResultTable is written into the template body, and
        /// CompanyRFC is passed as the argument to the greeting's AppendFormat call.
        /// </summary>
        public class EmailVariables
        {
            public const string ResultTable = "{@ResultTable}";
            public const string CompanyRFC = "{@CompanyRFC}";
        }
    }
}

/*
 * Holds the shared settings, label lists, data shapes and helpers for PDF templates. A template is
 * a named list of Field entries, each with a FieldType, a format string and a horizontal span, and
 * TemplatesPDFInfo groups the templates for XML storage. GetFieldType and GetDefaultFormat choose
 * a field's type and starting format from a .NET type. GetFormat then turns a raw string into
 * display text, sending numbers to GetNumberToFormat and dates to GetDateToFormat. LoadConfig and
 * SaveConfig read and write any of these shapes as XML, and every path here is relative to the
 * process working directory.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml.Serialization;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility
{
    public  class CLS_PDFUtility
    {
        #region Propiedades de Información

        /// <summary>
        /// Relative folder for PDF settings, resolved against the working directory;
        /// TemplatePDFInfo creates it when it is missing.
        /// </summary>
        public static string DirectoryName = "Config\\PDF";
        /// <summary>
        /// Built once when the class is first used, so assigning a new DirectoryName later does not
        /// change this path.
        /// </summary>
        public static string FileNameConfigTemplate = DirectoryName + "\\TemplatePDF.xml";

        /// <summary>
        /// Each label's index equals the value of the PDFTypeMark member with the same meaning,
        /// e.g. index 2 'Resaltar' is PDFTypeMark.Resaltar.
        /// </summary>
        public static string[] TypeMarkPDF = new string[] { "No aplica", "Subrayado", "Resaltar", "Tachado" };
        /// <summary>
        /// Same order as the Posicion enum, so index 4 is PosicionPDF.
        /// </summary>
        public static string[] Positions = new string[] { "Arriba", "Izquierda", "Derecha", "Abajo", "Posición en PDF" };
        /// <summary>
        /// The first two entries line up with PDFBrandPlace.Columna and Fila; the third has no
        /// matching member in that enum.
        /// </summary>
        public static string[] BrandPlace = new string[] { "Columna", "Fila", "Posición en PDF" };
        /// <summary>
        /// Same order as the FieldType enum, so a label can be picked with (int)fieldType.
        /// </summary>
        public static string[] FieldTypeData = new string[] { "Texto", "Numero", "Fecha", "SINO" };
        /// <summary>
        /// Three labels, in the same order as the three PDFTypeMarking members.
        /// </summary>
        public static string[] TypeMarking = new string[] { "Columna Marca", "Orden de Búsqueda", "Ordenar Valor Por Orden de Búsqueda" };
        /// <summary>
        /// Date patterns for GetDateToFormat: only the tokens DD, MMM, MM, YYYY and YY are
        /// replaced, and every other character (space, '-' or '/') is copied as it is.
        /// </summary>
        public static List<string> FormatosFecha = new List<string>() { "DD MM YY", "DD-MM-YY", "DD/MM/YY",
            "DD MM YYYY", "DD-MM-YYYY", "DD/MM/YYYY",
            "DD MMM YYYY", "DD-MMM-YYYY", "DD/MMM/YYYY",
            "DD MMM YY", "DD-MMM-YY", "DD/MMM/YY",
            "DD MM", "DD-MM", "DD/MM",
            "DD MMM", "DD-MMM", "DD/MMM",
            "MMM DD", "MMM/DD", "MMM-DD",
            "MM DD", "MM-DD", "MM/DD",
            "YYYY MM DD", "YYYY-MM-DD", "YYYY/MM/DD",
            "YY MM DD", "YY-MM-DD", "YY/MM/DD"};

        /// <summary>
        /// Standard .NET numeric format strings; the two whose second character is '0' make
        /// GetNumberToFormat drop the decimal part before formatting.
        /// </summary>
        public static List<string> FormatosMoneda = new List<string>() { "N", "N0", "N2", "C", "C0", "C2" };

        /// <summary>
        /// Root object of the templates file; its list starts empty so callers can add templates
        /// without a null check.
        /// </summary>
        public class TemplatesPDFInfo
        {
            public TemplatesPDFInfo()
            {
                Templates = new List<TemplatePDFInfo>();
            }
            public List<TemplatePDFInfo> Templates { get; set; }
        }

        public class TemplatePDFInfo
        {
            public TemplatePDFInfo()
            {
                // Runs on every construction, including each one XmlSerializer performs while
                // reading templates, so loading templates also creates the DirectoryName folder.
                if (!Directory.Exists(DirectoryName))
                {
                    Directory.CreateDirectory(DirectoryName);
                }
                Fields = new List<Field>();
            }
            public string TemplateName { get; set; }
            public List<Field> Fields { get; set; }
        }

        /// <summary>
        /// One value in a template; StartPositionX and EndPositionX mark its horizontal span.
        /// </summary>
        public class Field
        {
            public string Name { get; set; }
            public FieldType Type { get; set; }
            public string Format { get; set; }
            public string Preview { get; set; }
            public bool Selected { get; set; }
            public float StartPositionX { get; set; }
            public float EndPositionX { get; set; }

            /// <summary>
            /// Constants equal to the property names, for code that addresses a field by name.
            /// </summary>
            public class FieldNames
            {
                public const string Name = "Name";
                public const string Type = "Type";
                public const string Format = "Format";
                public const string Preview = "Preview";
                public const string Selected = "Selected";
                public const string StartPositionX = "StartPositionX";
                public const string EndPositionX = "EndPositionX";
            }
        }

        /// <summary>
        /// A value found for a named field, with its page and bounding box in double precision;
        /// Position carries the same box as float, without a page or value.
        /// </summary>
        public class Result
        {
            public string FieldName { get; set; }
            public string Value { get; set; }
            public double Top { get; set; }
            public double Left { get; set; }
            public double Width { get; set; }
            public double Height { get; set; }
            public int Page { get; set; }
        }

        public class Position
        {
            public float Top { get; set; }
            public float Left { get; set; }
            public float Width { get; set; }
            public float Height { get; set; }
        }


        /// <summary>
        /// Same order as FieldTypeData; GetFormat converts only Numero and Fecha values.
        /// </summary>
        public enum FieldType
        {
            Texto, Numero, Fecha, SINO
        }

        public enum PDFBrandPlace
        {
            Columna, Fila
        }

        public enum PDFTypeMark
        {
            NoAplica, Subrayado, Resaltar, Tachado
        }
        public enum PDFTypeMarking
        {
            MarcaDefault, NumeracionPorOrdenBusqueda, NumeracionPorValor
        }

        public enum Posicion
        {
            Arriba, Izquierda, Derecha, Abajo, PosicionPDF
        }

        #endregion

        public static FieldType GetFieldType(Type type)
        {
            // Matches on the short type name in upper case, so the namespace is ignored:
            // typeof(double) gives 'DOUBLE' and Numero, typeof(string) gives Texto, and any name
            // not listed throws.
            switch (type.Name.ToUpper())
            {
                case "FLOAT":
                case "DOUBLE":
                case "DECIMAL":
                case "INT32":
                case "INT":
                    return FieldType.Numero;
                case "STRING":
                    return FieldType.Texto;
                case "BOOL":
                case "BOOLEAN":
                    return FieldType.SINO;
                case "DATETIME":
                    return FieldType.Fecha;
                default:
                    throw new Exception("Tipo de dato no encontrado");
            }
        }

        public static string GetDefaultFormat(Type type)
        {
            // Uses the same name cases as GetFieldType. Numbers get 'N' from FormatosMoneda and
            // dates get 'DD-MM-YYYY' from FormatosFecha. The empty string for STRING makes
            // GetFormat throw if it is passed back as the format, because GetFormat checks for a
            // blank format before it looks at the type.
            switch (type.Name.ToUpper())
            {
                case "FLOAT":
                case "DOUBLE":
                case "DECIMAL":
                case "INT32":
                case "INT":
                    return "N";
                case "STRING":
                    return "";
                case "BOOL":
                case "BOOLEAN":
                    return "false";
                case "DATETIME":
                    return "DD-MM-YYYY";
                default:
                    throw new Exception("Tipo de dato no encontrado");
            }
        }

        /// <summary>
        /// Text and SINO values are returned unchanged. An empty value or empty format throws.
        /// </summary>
        public static string GetFormat(string oldValue, string strFormat, FieldType Type)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(oldValue))
                {
                    throw new Exception("Valor no especificado para la conversión");
                }
                if (string.IsNullOrWhiteSpace(strFormat))
                {
                    throw new Exception("Formato no especificado para la conversión");
                }
                // Types other than Numero and Fecha fall through, and the input comes back as it
                // was.
                switch (Type)
                {
                    case FieldType.Numero:
                        oldValue = GetNumberToFormat(oldValue, strFormat);
                        break;
                    case FieldType.Fecha:
                        oldValue = GetDateToFormat(oldValue, strFormat);
                        break;
                }
                return oldValue;
            }
            catch (Exception ex)
            {
                // The inner helpers add their own prefix as well, so a bad number surfaces as
                // 'GetFormat: GetNumberToFormat: ...'.
                throw new Exception("GetFormat: " + ex.Message);
            }
        }

        public static string GetDateToFormat(string strDate, string strFormat)
        {
            try
            {
                //Valida fecha
                DateTime date;
                // Parses with the current culture first. If that throws, it tries again with en-US
                // rules, and an error from the second parse goes to the outer catch.
                try
                {
                    date = Convert.ToDateTime(strDate);
                }
                catch (Exception)
                {
                    date = DateTime.Parse(strDate, new CultureInfo("en-US", true));
                }

                //Convierte
                if (strFormat.Contains("DD"))
                {
                    // Tokens are replaced in a fixed order. MMM comes before MM, so the
                    // three-letter token is not consumed as MM plus a stray M. YYYY comes before
                    // YY, so a four-digit year is not split into two YY pairs.
                    strFormat = strFormat.Replace("DD", date.ToString("dd"));
                }
                if (strFormat.Contains("MMM"))
                {
                    // Takes the first three letters of the full month name in the current culture
                    // and upper-cases the first letter, e.g. 'march' becomes 'Mar'.
                    string mmm = date.ToString("MMMM").Substring(0, 3);
                    mmm = mmm[0].ToString().ToUpper() + mmm.Substring(1, 2);
                    strFormat = strFormat.Replace("MMM", mmm);
                }
                if (strFormat.Contains("MM"))
                {
                    strFormat = strFormat.Replace("MM", date.ToString("MM"));
                }
                if (strFormat.Contains("YYYY"))
                {
                    strFormat = strFormat.Replace("YYYY", date.ToString("yyyy"));
                }
                if (strFormat.Contains("YY"))
                {
                    strFormat = strFormat.Replace("YY", date.ToString("yy"));
                }

                // Example: 'DD/MM/YY' with day 9, month 4 and a year ending in 23 becomes
                // '09/04/23'. Under an English culture, 'DD-MMM-YY' for the same day gives
                // '09-Apr-23'.
                return strFormat;
            }
            catch (Exception ex)
            {
                throw new Exception("GetDateToFormat: " + ex.Message);
            }
        }

        public static string GetNumberToFormat(string strNumber, string strFormat)
        {
            try
            {
                // The whole string is parsed first with the current culture, so text that is not a
                // number throws before any trimming.
                double num = Convert.ToDouble(strNumber);
                // For formats whose second character is '0' (N0, C0), everything from the last '.'
                // onward is cut off, so decimals are truncated, not rounded: '1234.99' with 'N0'
                // is parsed again as 1234 and prints as '1,234' under an English culture.
                if (strFormat.Length > 1 && Convert.ToString(strFormat[1]) == "0" && strNumber.Contains(".")) {
                    num = Convert.ToDouble(strNumber.Remove(strNumber.LastIndexOf("."), strNumber.Length - strNumber.LastIndexOf(".")));
                }
                // Other formats, such as 'N2' or 'C', are applied to the full value and round the
                // way .NET number formatting does.
                return num.ToString(strFormat);
            }
            catch (Exception ex)
            {
                throw new Exception("GetNumberToFormat: " + ex.Message);
            }
        }

        #region Funciones Generales

        /// <summary>
        /// Deserializes an XML file into T. A missing file is not an error and gives default(T),
        /// which is null for the class types here, so callers must check the result.
        /// </summary>
        public static T LoadConfig<T>(string FilePath)
        {
            try
            {
                if (System.IO.File.Exists(FilePath))
                {
                    var ser = new System.Xml.Serialization.XmlSerializer(typeof(T));
                    System.IO.StreamReader reader = new System.IO.StreamReader(FilePath);
                    var rtn = (T)ser.Deserialize(reader);
                    reader.Close();
                    return rtn;
                }
                else
                {
                    return default(T);
                }
            }
            catch (Exception ex)
            {
                // Errors come back as a plain Exception whose message carries the method name in
                // front of the original message.
                throw new Exception("LoadConfig: " + ex.Message);
            }
        }

        public static void SaveConfig<T>(string FilePath, T dataToSerialize)
        {
            try
            {
                var ser = new System.Xml.Serialization.XmlSerializer(typeof(T));
                // File.Create replaces any existing file, and the target folder must already
                // exist; ResultsInfo.SaveConfig creates its folder first, but this method does
                // not.
                System.IO.FileStream file = System.IO.File.Create(FilePath);
                ser.Serialize(file, dataToSerialize);
                file.Close();
            }
            catch (Exception ex)
            {
                throw new Exception("SaveConfig: " + ex.Message);
            }
        }

        #endregion
    }

}

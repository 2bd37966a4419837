/*
 * Holds the types, option lists and helpers for templates that describe fields to read from PDF
 * documents, and stores those templates as XML. TemplatesPDFInfo groups TemplatePDFInfo objects,
 * each with two reference positions and a list of Field definitions, while Result carries a field
 * value with its position, size and page. GetFieldType and GetDefaultFormat pick a FieldType and a
 * Format for a CLR type, and GetFormat then rewrites a text value in that format through
 * GetNumberToFormat or GetDateToFormat. LoadConfig and SaveConfig read and write any of these
 * objects through XmlSerializer; the path constants point into DirectoryName.
 */
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml.Serialization;
namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility
{
    public class CLS_PDFUtility
    {
        #region [ENUM]
        public enum FieldType { Texto, Numero, Fecha, SINO }
        public enum PDFTypeMark { NoAplica, Subrayado, Resaltar, Tachado }
        public enum PDFTypeMarking { MarcaDefault, NumeracionPorOrdenBusqueda, NumeracionPorValor, Manual }
        public enum PDFSortType { Consecutivo, ReiniciarNumeracionPorArchivo, CompletarNumeracion }
        public enum PDFBrandPlace { Columna, Fila }
        public enum Posicion { Arriba, Izquierda, Derecha, Abajo, PosicionPDF }
        #endregion
        #region [CONSTANT]
        /// <summary>
        /// Relative path, resolved against the process's current directory; constructing a
        /// TemplatePDFInfo creates it.
        /// </summary>
        public static string DirectoryName = "ContaNetConfig\\Templates";
        public static string FileNameConfigTemplate = DirectoryName + "\\TemplateConfiguration.xml";
        public static string FileNameConfigTemplateExcel = DirectoryName + "\\TemplatePDFExcel.xml";
        /// <summary>
        /// Display texts in the order of Posicion, so an index into this array matches the enum
        /// value.
        /// </summary>
        public static string[] Positions = { "Arriba", "Izquierda", "Derecha", "Abajo", "Posición en PDF" };
        /// <summary>
        /// Same order as FieldType, so an index maps to the matching enum value.
        /// </summary>
        public static string[] FieldTypeData = { "Texto", "Numero", "Fecha", "SINO" };
        public static string[] TypeMarking = { "Columna Marca", "Orden de Búsqueda", "Ordenar Valor Por Orden de Búsqueda" };
        /// <summary>
        /// Patterns built from the DD, MMM, MM, YYYY and YY tokens that GetDateToFormat replaces.
        /// </summary>
        public static List<string> FormatosFecha = new List<string>() { "DD MM YY", "DD-MM-YY", "DD/MM/YY", "DD MM YYYY", "DD-MM-YYYY", "DD/MM/YYYY", "DD MMM YYYY", "DD-MMM-YYYY", "DD/MMM/YYYY", "DD MMM YY", "DD-MMM-YY", "DD/MMM/YY", "DD MM", "DD-MM", "DD/MM", "DD MMM", "DD-MMM", "DD/MMM", "MMM DD", "MMM/DD", "MMM-DD", "MM DD", "MM-DD", "MM/DD", "YYYY MM DD", "YYYY-MM-DD", "YYYY/MM/DD", "YY MM DD", "YY-MM-DD", "YY/MM/DD" };
        /// <summary>
        /// Standard .NET numeric format strings: N for number and C for currency, with 0 or 2
        /// decimals, while the bare letters use the culture's default precision.
        /// </summary>
        public static List<string> FormatosMoneda = new List<string>() { "N", "N0", "N2", "C", "C0", "C2" };
        #endregion
        #region [OBJETOS/CLASES]
        /// <summary>
        /// Root object of the template XML; Templates starts as an empty list rather than null.
        /// </summary>
        public class TemplatesPDFInfo
        {
            public TemplatesPDFInfo()
            {
                this.Templates = new List<TemplatePDFInfo>();
            }

            public List<TemplatePDFInfo> Templates { get; set; }
        }
        public class TemplatePDFInfo
        {
            /// <summary>
            /// XmlSerializer calls this constructor for every template it reads, so loading
            /// templates also creates DirectoryName when it is missing.
            /// </summary>
            public TemplatePDFInfo()
            {
                if (!Directory.Exists(CLS_PDFUtility.DirectoryName))
                {
                    Directory.CreateDirectory(CLS_PDFUtility.DirectoryName);
                }
                this.Fields = new List<Field>();
            }
            /// <summary>
            /// Id unico del template, este campo es obligatorio
            /// </summary>
            public int Id { get; set; }
            /// <summary>
            /// Nombre descriptivo para identificar el template, este campo deberá ser unico
            /// </summary>
            public string TemplateName { get; set; }
            /// <summary>
            /// Encoding del documento PDF
            /// </summary>
            public string Encoding { get; set; }
            /// <summary>
            /// Posicion de referencia uno del PDF en donde inicia a extraer el contenido
            /// </summary>
            public float LeftPositionPDF { get; set; }
            /// <summary>
            /// Posicion de referencia dos del PDF en donde inicia a extraer el contenido
            /// </summary>
            public float TopPositionPDF { get; set; }
            /// <summary>
            /// Campos que se extraeran del documento PDF
            /// </summary>
            public List<Field> Fields { get; set; }

            /// <summary>
            /// Property names as string constants, equal to the names of the properties above.
            /// </summary>
            public class FieldNames
            {
                public const string Id = "Id";
                public const string TemplateName = "TemplateName";
                public const string Encoding = "Encoding";
                public const string LeftPositionPDF = "LeftPositionPDF";
                public const string TopPositionPDF = "TopPositionPDF";
            }
        }
        public class Field
        {
            public string Name { get; set; }
            public FieldType Type { get; set; }
            public string Format { get; set; }
            public string Preview { get; set; }
            public bool Selected { get; set; }
            public float StartPositionX { get; set; }
            public float EndPositionX { get; set; }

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
        #endregion
        /// <summary>
        /// Maps a CLR type to a FieldType by its short name, upper-cased. Type.Name gives "Int32",
        /// "Boolean" or "Single", so "INT", "BOOL" and "FLOAT" never match a real type; a float or
        /// a long is matched by "SINGLE" or "INT64".
        /// </summary>
        public static FieldType GetFieldType(Type type)
        {
            switch (type.Name.ToUpper())
            {
                case "FLOAT":
                case "SINGLE":
                case "INT64":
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
        /// <summary>
        /// Uses the same type-name cases as GetFieldType and returns a starting Format for each: N
        /// for numbers, an empty string for text, "false" for booleans and DD-MM-YYYY for dates.
        /// Other types throw.
        /// </summary>
        public static string GetDefaultFormat(Type type)
        {
            switch (type.Name.ToUpper())
            {
                case "FLOAT":
                case "SINGLE":
                case "INT64":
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
        /// Both arguments must be non-blank or this throws. Texto, SINO and any other type return
        /// the value unchanged.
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
                // Example: "1234.5" with N2 as Numero gives 1,234.50 under an en-US culture.
                // Errors from the helpers gain a second prefix, such as "GetFormat:
                // GetNumberToFormat: ...".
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
                throw new Exception("GetFormat: " + ex.Message);
            }
        }
        public static string GetDateToFormat(string strDate, string strFormat)
        {
            try
            {
                DateTime Date;
                // Parses with the current culture first, and only text that culture rejects, such
                // as a month-first date with a day above 12, gets a second try as en-US; if both
                // fail, the exception propagates.
                try
                {
                    Date = Convert.ToDateTime(strDate);
                }
                catch (Exception)
                {
                    Date = DateTime.Parse(strDate, new CultureInfo("en-US", true));
                }
                // Longer tokens are replaced before shorter ones, MMM before MM and YYYY before
                // YY, so that "DD-MMM-YYYY" is not broken up by the shorter tokens. A day of 5
                // gives 05.
                if (strFormat.Contains("DD"))
                {
                    strFormat = strFormat.Replace("DD", Date.ToString("dd"));
                }
                if (strFormat.Contains("MMM"))
                {
                    // Takes the first three letters of the full month name in the current culture
                    // and upper-cases the first letter; this needs a month name of at least three
                    // characters.
                    string MMM = Date.ToString("MMMM").Substring(0, 3);
                    MMM = MMM[0].ToString().ToUpper() + MMM.Substring(1, 2);
                    strFormat = strFormat.Replace("MMM", MMM);
                }
                if (strFormat.Contains("MM"))
                {
                    strFormat = strFormat.Replace("MM", Date.ToString("MM"));
                }
                if (strFormat.Contains("YYYY"))
                {
                    strFormat = strFormat.Replace("YYYY", Date.ToString("yyyy"));
                }
                if (strFormat.Contains("YY"))
                {
                    strFormat = strFormat.Replace("YY", Date.ToString("yy"));
                }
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
                Double Number = Convert.ToDouble(strNumber);
                // For formats whose second character is 0, such as N0 and C0, the digits after the
                // last '.' are cut off before formatting, so "12.99" with N0 gives 12 rather than
                // a rounded 13. The full string is converted first, so invalid input throws before
                // this step.
                if (strFormat.Length > 1 && Convert.ToString(strFormat[1]) == "0" && strNumber.Contains("."))
                {
                    Number = Convert.ToDouble(strNumber.Remove(strNumber.LastIndexOf("."), strNumber.Length - strNumber.LastIndexOf(".")));
                }
                // Group separators, decimal separator and currency symbol come from the current
                // culture.
                return Number.ToString(strFormat);
            }
            catch (Exception ex)
            {
                throw new Exception("GetNumberToFormat: " + ex.Message);
            }
        }
        /// <summary>
        /// Returns default(T), which is null for reference types, when the file does not exist;
        /// otherwise deserializes the whole file into T, and a malformed file throws with a
        /// LoadConfig prefix.
        /// </summary>
        public static T LoadConfig<T>(string FilePath)
        {
            try
            {
                if (File.Exists(FilePath))
                {
                    XmlSerializer Serializer = new XmlSerializer(typeof(T));
                    StreamReader r = new StreamReader(FilePath);
                    T srConfig = (T)Serializer.Deserialize(r);
                    r.Close();
                    return srConfig;
                }
                return default(T);
            }
            catch (Exception ex)
            {
                throw new Exception("LoadConfig: " + ex.Message);
            }
        }
        /// <summary>
        /// File.Create replaces an existing file, and the folder must already exist; for paths
        /// under DirectoryName, constructing a TemplatePDFInfo creates that folder.
        /// </summary>
        public static void SaveConfig<T>(string FilePath, T dataToSerialize)
        {
            try
            {
                XmlSerializer Serializer = new XmlSerializer(typeof(T));
                FileStream file = File.Create(FilePath);
                Serializer.Serialize(file, dataToSerialize);
                file.Close();
            }
            catch (Exception ex)
            {
                throw new Exception("SaveConfig: " + ex.Message);
            }
        }
    }
}

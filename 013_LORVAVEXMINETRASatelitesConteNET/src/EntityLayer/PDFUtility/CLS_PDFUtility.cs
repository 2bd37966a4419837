/*
 * Describes PDF data extraction templates as serializable classes, with helpers that format
 * extracted text and store configuration as XML. A TemplatesPDFInfo holds TemplatePDFInfo entries,
 * each with a list of Field settings, and Result carries one extracted value with its page and
 * box. GetFieldType and GetDefaultFormat map a CLR type to a FieldType and a starting format, and
 * GetFormat sends a raw string to the number or date formatter according to that FieldType.
 * LoadConfig and SaveConfig read and write such objects with XmlSerializer, and the static paths
 * point into the relative ContaNetConfig\Templates folder.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml.Serialization;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility
{
    public class CLS_PDFUtility
    {
        #region Tipos

        /// <summary>
        /// The list starts empty rather than null, both for new objects and under XmlSerializer,
        /// which runs this constructor before filling properties.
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
            /// <summary>
            /// Property names as string constants, matching the properties below letter for letter.
            /// </summary>
            public class FieldNames
            {
                public const string Id = "Id";
                public const string TemplateName = "TemplateName";
                public const string Encoding = "Encoding";
                public const string LeftPositionPDF = "LeftPositionPDF";
                public const string TopPositionPDF = "TopPositionPDF";
            }
            /// <summary>
            /// Side effect: the template folder is created relative to the current working
            /// directory whenever an instance is built, including each instance XmlSerializer
            /// creates while loading.
            /// </summary>
            public TemplatePDFInfo()
            {
                if (Directory.Exists(DirectoryName) == false) Directory.CreateDirectory(DirectoryName);
                Fields = new List<Field>();
            }
            public int Id { get; set; }
            public string TemplateName { get; set; }
            public string Encoding { get; set; }
            public float LeftPositionPDF { get; set; }
            public float TopPositionPDF { get; set; }
            public List<Field> Fields { get; set; }
        }
        public class Field
        {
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
            public string Name { get; set; }
            /// <summary>
            /// XmlSerializer writes this as the enum member name, such as Numero.
            /// </summary>
            public FieldType Type { get; set; }
            public string Format { get; set; }
            public string Preview { get; set; }
            public bool Selected { get; set; }
            public float StartPositionX { get; set; }
            public float EndPositionX { get; set; }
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

        #endregion Tipos

        #region Variables

        /// <summary>
        /// The two path initializers below read DirectoryName once, in textual order, so assigning
        /// it later does not change FileNameConfigTemplate or FileNameConfigTemplateExcel.
        /// </summary>
        public static string DirectoryName = "ContaNetConfig\\Templates";
        public static string FileNameConfigTemplate = DirectoryName + "\\TemplateConfiguration.xml";
        public static string FileNameConfigTemplateExcel = DirectoryName + "\\TemplatePDFExcel.xml";
        /// <summary>
        /// The five labels follow the order of the Posicion enum, and FieldTypeData follows
        /// FieldType, so a label's index equals the enum member's integer value.
        /// </summary>
        public static string[] Positions = { "Arriba", "Izquierda", "Derecha", "Abajo", "Posición en PDF" };
        public static string[] FieldTypeData = { "Texto", "Numero", "Fecha", "SINO" };
        public static string[] TypeMarking = { "Columna Marca", "Orden de Búsqueda", "Ordenar Valor Por Orden de Búsqueda" };


        /// <summary>
        /// GetDateToFormat replaces the tokens DD, MMM, MM, YYYY and YY in these patterns;
        /// separators and spaces are kept as written.
        /// </summary>
        public static List<String> FormatosFecha = new List<String>()
        {
             "DD MM YY"
            ,"DD-MM-YY"
            ,"DD/MM/YY"
            ,"DD MM YYYY"
            ,"DD-MM-YYYY"
            ,"DD/MM/YYYY"
            ,"DD MMM YYYY"
            ,"DD-MMM-YYYY"
            ,"DD/MMM/YYYY"
            ,"DD MMM YY"
            ,"DD-MMM-YY"
            ,"DD/MMM/YY"
            ,"DD MM"
            ,"DD-MM"
            ,"DD/MM"
            ,"DD MMM"
            ,"DD-MMM"
            ,"DD/MMM"
            ,"MMM DD"
            ,"MMM/DD"
            ,"MMM-DD"
            ,"MM DD"
            ,"MM-DD"
            ,"MM/DD"
            ,"YYYY MM DD"
            ,"YYYY-MM-DD"
            ,"YYYY/MM/DD"
            ,"YY MM DD"
            ,"YY-MM-DD"
            ,"YY/MM/DD"
        };

        /// <summary>
        /// Standard .NET numeric format strings passed to double.ToString: N adds group separators,
        /// C adds the current culture's currency symbol, and a trailing digit fixes the number of
        /// decimals.
        /// </summary>
        public static List<String> FormatosMoneda = new List<String>()
        {
             "N"
            ,"N0"
            ,"N2"
            ,"C"
            ,"C0"
            ,"C2"
        };
        #endregion

        #region Enums

        /// <summary>
        /// Member order matches the FieldTypeData labels.
        /// </summary>
        public enum FieldType
        {
            Texto,
            Numero,
            Fecha,
            SINO
        };

        public enum PDFBrandPlace
        {
            Columna,
            Fila
        }

        public enum PDFSortType
        {
            Consecutivo,
            ReiniciarNumeracionPorArchivo
        }

        public enum PDFTypeMark
        {
            NoAplica,
            Subrayado,
            Resaltar,
            Tachado
        }

        public enum PDFTypeMarking
        {
            MarcaDefault,
            NumeracionPorOrdenBusqueda,
            NumeracionPorValor
        }

        public enum Posicion
        {
            Arriba,
            Izquierda,
            Derecha,
            Abajo,
            PosicionPDF
        };

        #endregion Enums

        #region Validaciones

        /// <summary>
        /// Matches on the CLR short type name in upper case; aliases such as "INT" and "BOOL" never
        /// equal a Type.Name, so only Int32, Boolean, Double, Single, Decimal, String and
        /// DateTime really match. Any other type throws.
        /// </summary>
        public static FieldType GetFieldType(Type type)
        {
            switch (type.Name.ToUpper())
            {
                case "FLOAT":
                case "SINGLE":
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
        /// Uses the same type-name matching as GetFieldType and throws for the same types. The date
        /// default DD-MM-YYYY is one of the FormatosFecha patterns.
        /// </summary>
        public static string GetDefaultFormat(Type type)
        {
            switch (type.Name.ToUpper())
            {
                case "FLOAT":
                case "SINGLE":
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
        /// Empty value or format throws rather than passing through. Texto and SINO are returned
        /// unchanged.
        /// </summary>
        public static string GetFormat(string oldValue, string strFormat, FieldType Type)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(oldValue)) throw new Exception("Valor no especificado para la conversión");
                if (string.IsNullOrWhiteSpace(strFormat)) throw new Exception("Formato no especificado para la conversión");
                switch (Type)
                {
                    case FieldType.Numero:
                        oldValue = GetNumberToFormat(oldValue, strFormat);
                        break;

                    case FieldType.Fecha:
                        oldValue = GetDateToFormat(oldValue, strFormat);
                        break;

                    default:
                        break;
                }
                return oldValue;
            }
            catch (Exception ex)
            {
                throw new Exception("GetFormat: " + ex.Message);
            }
        }

        /// <summary>
        /// Parses with the current culture and, if that throws, again with en-US, then replaces the
        /// format tokens with parts of the date. The month abbreviation is the first three letters
        /// of the current culture's full month name with the first letter in upper case, so an
        /// English culture turns March into Mar.
        /// </summary>
        public static string GetDateToFormat(string strDate, string strFormat)
        {
            try
            {
                DateTime dtmDate;

                try
                {
                    dtmDate = Convert.ToDateTime(strDate);
                }
                catch (Exception)
                {
                    dtmDate = DateTime.Parse(strDate, new CultureInfo("en-US", true));
                }

                // Order matters: MMM is replaced before MM, and YYYY before YY. If MM went first,
                // DD/MMM for the 5th of March would become 05/03M instead of 05/Mar.
                if (strFormat.Contains("DD")) strFormat = strFormat.Replace("DD", dtmDate.ToString("dd"));
                if (strFormat.Contains("MMM"))
                {
                    string str = dtmDate.ToString("MMMM").Substring(0, 3);
                    str = str[0].ToString().ToUpper() + str.Substring(1, 2);
                    strFormat = strFormat.Replace("MMM", str);
                }
                if (strFormat.Contains("MM")) strFormat = strFormat.Replace("MM", dtmDate.ToString("MM"));
                if (strFormat.Contains("YYYY")) strFormat = strFormat.Replace("YYYY", dtmDate.ToString("yyyy"));
                if (strFormat.Contains("YY")) strFormat = strFormat.Replace("YY", dtmDate.ToString("yy"));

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
                double douNumber = Convert.ToDouble(strNumber);
                if (strFormat.Length > 1 && Convert.ToString(strFormat[1]) == "0" && strNumber.Contains(".")) douNumber = Convert.ToDouble(strNumber.Remove(strNumber.LastIndexOf("."), strNumber.Length - strNumber.LastIndexOf(".")));
                return douNumber.ToString(strFormat);
            }
            catch (Exception ex)
            {
                throw new Exception("GetNumberToFormat: " + ex.Message);
            }
        }

        #endregion Validaciones

        #region Serialización

        /// <summary>
        /// A missing file returns default(T), which is null for these classes, instead of throwing.
        /// Any read or XML error is rethrown with a LoadConfig: prefix.
        /// </summary>
        public static T LoadConfig<T>(string FilePath)
        {
            try
            {
                if (File.Exists(FilePath))
                {
                    var serializer = new XmlSerializer(typeof(T));
                    var reader = new StreamReader(FilePath);
                    T dataToSerialize = (T)serializer.Deserialize(reader);
                    reader.Close();
                    return dataToSerialize;
                }
                return default(T);
            }
            catch (Exception ex)
            {
                throw new Exception("LoadConfig: " + ex.Message);
            }
        }

        /// <summary>
        /// File.Create overwrites an existing file. The folder must already exist, or the call
        /// throws and the error comes back with a SaveConfig: prefix.
        /// </summary>
        public static void SaveConfig<T>(string FilePath, T dataToSerialize)
        {
            try
            {
                var serializer = new XmlSerializer(typeof(T));
                var stream = File.Create(FilePath);
                serializer.Serialize(stream, dataToSerialize);
                stream.Close();
            }
            catch (Exception ex)
            {
                throw new Exception("SaveConfig: " + ex.Message);
            }
        }

        #endregion
    }
}

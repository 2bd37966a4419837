/*
 * Describes Excel import templates and stores them as XML in a Config folder. The root holds a
 * list of configurations, each with an Id and a list of column definitions, whose target column,
 * type, required flag, Excel column and default value are all kept as strings. LoadConfig and
 * SaveConfig both create the Config directory if it is absent and run XmlSerializer on the root
 * type. LoadConfig returns an empty instance when no file exists. Any failure in either method is
 * rethrown as a new Exception that carries only the method name and the original message.
 */
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer
{
    public class CLS_ConfguracionExcel_Info
    { 
        /// <summary>
        /// The path is relative, so it resolves against the process's current working directory,
        /// not the executable's folder.
        /// </summary>
        const string PathFileNameConfig = "Config\\ConfigTemplateImportExcel.xml";

        /// <summary>
        /// This is a public field rather than a property, and XmlSerializer writes it all the same.
        /// </summary>
        public List<CLS_Configuraciones_Info> Configuraciones;

        public CLS_ConfguracionExcel_Info()
        {
            // Initialized here so a fresh or missing-file instance has an empty list, not null.
            Configuraciones = new List<CLS_Configuraciones_Info>();
        }

        public class CLS_Configuraciones_Info
        {
            public int Id { get; set; }
            public List<CLS_ColumnasExcel_Info> Columns;

            public CLS_Configuraciones_Info()
            {
                Columns = new List<CLS_ColumnasExcel_Info>();
            }
        }

        public class CLS_ColumnasExcel_Info
        {
            public string Columna { get; set; }
            public string Tipo { get; set; }
            public string Obligatorio { get; set; }
            public string ColumnaExcel { get; set; }
            public string ValorDefault { get; set; }

            #region DataBaseFieldName

            /// <summary>
            /// Each constant equals its property name.
            /// </summary>
            public class FieldName
            {
                public const string Columna = "Columna";
                public const string Tipo = "Tipo";
                public const string Obligatorio = "Obligatorio";
                public const string ColumnaExcel = "ColumnaExcel";
                public const string ValorDefault = "ValorDefault";
            }
          

            #endregion
        }

        public static CLS_ConfguracionExcel_Info LoadConfig()
        {
            try
            {
                if (!Directory.Exists("Config"))
                {
                    Directory.CreateDirectory("Config");
                }

                if (File.Exists(PathFileNameConfig))
                {
                    XmlSerializer serializer = new XmlSerializer(typeof(CLS_ConfguracionExcel_Info));
                    StreamReader reader = new StreamReader(PathFileNameConfig);
                    CLS_ConfguracionExcel_Info config = (CLS_ConfguracionExcel_Info)serializer.Deserialize(reader);
                    reader.Close();
                    return config;
                }
                else
                {
                    // A missing file gives an instance with an empty Configuraciones list, and
                    // nothing is written to disk.
                    return new CLS_ConfguracionExcel_Info()
                    {
                    };
                }                
            }
            catch (System.Exception ex)
            {
                // Malformed XML and I/O errors both reach callers as a plain Exception whose
                // message begins with LoadConfig:.
                throw new System.Exception("LoadConfig: " + ex.Message);
            }
        }

        public static void SaveConfig(CLS_ConfguracionExcel_Info config)
        {
            try
            {
                if (!Directory.Exists("Config"))
                {
                    Directory.CreateDirectory("Config");
                }

                XmlSerializer serializer = new XmlSerializer(typeof(CLS_ConfguracionExcel_Info));
                // File.Create truncates any existing file, so each save replaces the whole
                // configuration.
                FileStream stream = File.Create(PathFileNameConfig);

                serializer.Serialize(stream, config);

                stream.Close();
            }
            catch (System.Exception ex)
            {
                throw new System.Exception("SaveConfig: " + ex.Message);
            }
        }
    }
}

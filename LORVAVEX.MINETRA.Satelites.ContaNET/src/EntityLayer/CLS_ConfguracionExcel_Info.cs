/*
 * Holds the column-mapping setups used to import Excel templates and reads or writes them as one
 * XML file in a Config folder. LoadConfig returns the stored setups, or an empty instance when the
 * file is absent; SaveConfig overwrites the file with whatever instance it is given. Each setup is
 * a numbered list of columns with a target name, type, required flag, Excel column and default
 * value, all kept as strings.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using System.Collections.Generic;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_ConfguracionExcel_Info
    {
        /// <summary>
        /// Relative path, so it is resolved against the process working directory at the moment
        /// LoadConfig or SaveConfig runs.
        /// </summary>
        const string PathFileNameConfig = "Config\\ConfigTemplateImportExcel.xml";
        //Properties
        public List<CLS_Configuraciones_Info> Configuraciones;

        //Constructor
        public CLS_ConfguracionExcel_Info()
        {
            // Starts with an empty list so that a missing config file still gives callers a list
            // they can add to.
            this.Configuraciones = new List<CLS_Configuraciones_Info>();
        }



        public static CLS_ConfguracionExcel_Info LoadConfig()
        {
            try
            {
                // The folder is created even when only loading, so a first run leaves an empty
                // Config directory behind.
                if (!Directory.Exists("Config"))
                    Directory.CreateDirectory("Config");

                if (File.Exists(PathFileNameConfig))
                {
                    XmlSerializer deserializer = new XmlSerializer(typeof(CLS_ConfguracionExcel_Info));
                    StreamReader reader = new StreamReader(PathFileNameConfig);
                    CLS_ConfguracionExcel_Info report = (CLS_ConfguracionExcel_Info)deserializer.Deserialize(reader);
                    reader.Close();

                    return report;
                }
                else
                    return new CLS_ConfguracionExcel_Info();


            }
            catch (Exception ex)
            {
                // Any failure, including malformed XML, is rethrown as a new Exception with the
                // method name prefixed and only the original message kept.
                throw new Exception("LoadConfig: " + ex.Message);
            }
        }

        public static void SaveConfig(CLS_ConfguracionExcel_Info config)
        {
            try
            {
                if (!Directory.Exists("Config"))
                    Directory.CreateDirectory("Config");

                XmlSerializer mySerializer = new XmlSerializer(typeof(CLS_ConfguracionExcel_Info));

                // File.Create truncates an existing file, so every save replaces the whole
                // configuration rather than merging with it.
                FileStream fs = File.Create(PathFileNameConfig);

                mySerializer.Serialize(fs, config);

                fs.Close();
            }
            catch (Exception ex)
            {
                throw new Exception("SaveConfig: " + ex.Message);
            }
        }


        #region Nested types

        public class CLS_Configuraciones_Info
        {
            public CLS_Configuraciones_Info()
            {
                this.Columns = new List<CLS_ColumnasExcel_Info>();
            }
            /// <summary>
            /// NÚMERO DE CONFIGURACIÓN
            /// </summary>
            public int Id { get; set; }
          
            public List<CLS_ColumnasExcel_Info> Columns;
        }

        public class CLS_ColumnasExcel_Info
        {
            public class FieldName
            {
                public const string Columna = "Columna";
                public const string Tipo = "Tipo";
                public const string Obligatorio = "Obligatorio";
                public const string ColumnaExcel = "ColumnaExcel";
                public const string ValorDefault = "ValorDefault";
            }


            //Properties DataBase
            public string Columna { get; set; }
            public string Tipo { get; set; }
            public string Obligatorio { get; set; }
            public string ColumnaExcel { get; set; }
            public string ValorDefault { get; set; }
        }


        #endregion
    }
}

/*
 * Holds the general settings record: client RFC, folder of XML files, import process, a project
 * id, document version and import path, with the column name each value is stored under.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_GeneralConfigEntity
    {
        public class FieldNames
        {
            /// <summary>
            /// Unlike the other entities here, the key column name is written in lowercase as
            /// num_doc.
            /// </summary>
            public const string Id = "num_doc";
            public const string RFCcliente = "RFCcliente";
            /// <summary>
            /// Path de archivos XML
            /// </summary>
            public const string PathArchivosXML="PathArchivosXML";

            public const string ImportProcess= "ImportProcess";
            public const string IdProyectoEspirit= "IdProyectoEspirit";
            public const string Version= "Version";
            public const string PathImport = "PathImport";

        }

        //Propertie
        public int Id { get; set; }
        public string RFCcliente { get; set; }
        public string PathArchivosXML { get; set; }
        public ENUM_ImportProcess ImportProcess { get; set; }
        public int IdProyectoEspirit { get; set; }
        public ENUM_Version Version { get; set; }
        public string PathImport { get; set; }

        //Constructor
        public CLS_GeneralConfigEntity()
        {
            // A new instance starts with Id 0, empty RFC and XML path, the Default import process,
            // project id 0 and Version_1_1; PathImport receives no value here and stays null.
            this.Id = 0;
            this.RFCcliente = string.Empty;
            this.PathArchivosXML = string.Empty;
            this.ImportProcess = ENUM_ImportProcess.Default;
            this.IdProyectoEspirit = 0;
            this.Version = ENUM_Version.Version_1_1;
            this.PathArchivosXML = string.Empty;

        }
    }
}

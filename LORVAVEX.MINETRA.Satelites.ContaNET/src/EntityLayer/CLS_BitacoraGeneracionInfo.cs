/*
 * Describes one log entry for a generated file: which kind of file it is, the month and year it
 * covers, when it was made and the file itself, with the column names used to store each value.
 */
using System;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_BitacoraGeneracionInfo
    {
        public enum eTipoArchivo
        {
            Catalogo,
            Balanza,
            Polizas
        }

        //Propertie DataBase
        public class FieldName
        {
            /// <summary>
            /// The Id property is stored under the column NUM_DOC, not under a column named Id.
            /// </summary>
            public const string Id = "NUM_DOC";
            public const string TipoArchivo = "TipoArchivo";
            public const string Mes = "Mes";
            public const string Anio = "Anio";
            public const string Fecha = "Fecha";
            public const string Archivo= "Archivo";
            

        }

        //Properties
        public int Id { get; set; }
        public eTipoArchivo TipoArchivo { get; set; }
        public int Mes { get; set; }
        public int Anio { get; set; }
        public DateTime Fecha { get; set; }
        public string Archivo { get; set; }
    }


}

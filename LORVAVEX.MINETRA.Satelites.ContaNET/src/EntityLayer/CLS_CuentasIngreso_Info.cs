/*
 * Represents one account entry with a number and a description, plus the column names used to
 * store it.
 */
using System.Xml.Serialization;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_CuentasIngreso_Info
    {
        public class FieldNames
        {
            /// <summary>
            /// Id is stored under the column NUM_DOC.
            /// </summary>
            public const string Id = "NUM_DOC";
            public const string NumeroCuenta = "NumeroCuenta";
            public const string Descripcion = "Descripcion";
        }

        //Propertie
        public int Id { get; set; }
        public string NumeroCuenta { get; set; }
        public string Descripcion { get; set; }
    }
}

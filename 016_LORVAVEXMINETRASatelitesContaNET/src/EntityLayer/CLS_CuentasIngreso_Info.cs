/*
 * Holds an account's Id, number and description. FieldNames maps them to database columns, and Id
 * is read from the column NUM_DOC rather than one named Id.
 */
namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer
{
    public class CLS_CuentasIngreso_Info
    {
        public int Id { get; set; }
        public string NumeroCuenta { get; set; }
        public string Descripcion { get; set; }

        #region Nested Enums, Structs, and Classes
        /// <summary>
        /// Contains the names of the columns in database
        /// </summary>
        public class FieldNames
        {
            public const string Id = "NUM_DOC";
            public const string NumeroCuenta = "NumeroCuenta";
            public const string Descripcion = "Descripcion";
        }
        #endregion
    }
}

/*
 * Holds a field's name, data type and format as three text properties.
 */
namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta
{
    public class CLS_FieldType
    {
        public string Name { get; set; }
        public string DataType { get; set; }
        public string Format { get; set; }

    }
}

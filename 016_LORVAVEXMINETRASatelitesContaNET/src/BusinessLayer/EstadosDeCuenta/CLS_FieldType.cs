/*
 * Plain holder for a field's name, data type text and format text.
 */
namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.EstadosDeCuenta
{
    public class CLS_FieldType
    {
        public string Name { get; set; }
        public string DataType { get; set; }
        public string Format { get; set; }
    }
}

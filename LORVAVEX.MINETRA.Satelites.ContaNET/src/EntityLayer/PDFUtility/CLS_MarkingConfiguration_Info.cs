/*
 * Describes a named mark with its text, image, prefix and two styles: MarkStyle for the mark
 * itself and RowStyle for its row. Both styles inherit a background color, a line color and a
 * System.Drawing FontStyle from Style.
 */
using System.Drawing;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility
{
    public class CLS_MarkingConfiguration_Info
    {
        /// <summary>
        /// Both styles are created up front, so callers can set Mark and Row members without a null
        /// check.
        /// </summary>
        public CLS_MarkingConfiguration_Info()
        {
            Mark = new MarkStyle();
            Row = new RowStyle();
        }
        public int Id { get; set; }
        public string Text { get; set; }        
        public string Name { get; set; } public string Imagen { get; set; } public string Prefix { get; set; }
        public MarkStyle Mark { get; set; }
        public RowStyle Row { get; set; }
    }

    public class Style
    {
        /// <summary>
        /// Colors are stored as int values, not as Color.
        /// </summary>
        public int BackgroundColor { get; set; }
        public FontStyle TextStyle { get; set; }
        public int ColorLine { get; set; }
    }

    public class MarkStyle : Style
    {
        public int TextColor { get; set; }
        public string TextFont { get; set; }
        public int TextSize { get; set; }
        public float LeftPositionPDF { get; set; }
        public float TopPositionPDF { get; set; }
        /// <summary>
        /// MarkType and Position take their values from the CLS_PDFUtility enums.
        /// </summary>
        public CLS_PDFUtility.PDFTypeMarking MarkType { get; set; }
        public CLS_PDFUtility.Posicion Position { get; set; }
        public bool isRow { get; set; }
        public string PositionField { get; set; }
    }
    /// <summary>
    /// Adds no members, so a row has only the base colors and font style.
    /// </summary>
    public class RowStyle : Style
    {
    }

}

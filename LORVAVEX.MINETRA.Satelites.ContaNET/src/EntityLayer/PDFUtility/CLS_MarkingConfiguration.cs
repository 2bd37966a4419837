// The list of marking styles that CLS_MarkingPDF loads from ContaNetConfig\Templates\MarkingConfiguration.xml.
using System.Collections.Generic;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility
{
    public class CLS_MarkingConfiguration
    {
        public static string FileNameConfig = CLS_PDFUtility.DirectoryName + "\\MarkingConfiguration.xml";
        public List<CLS_MarkingConfiguration_Info> Configurations { get; set; } = new List<CLS_MarkingConfiguration_Info>();
    }
}

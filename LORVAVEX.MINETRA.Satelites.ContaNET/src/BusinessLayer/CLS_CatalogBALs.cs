// Book definitions and default records of ContaNET's configuration and SAT catalogue books,
// for the installers (SinfCore's CLS_ChkSINFbal, CLS_ContaNET) and Sinf's ContaNET screens.
using System;
using System.Data;
using System.IO;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA.BusinessLayer;
using static LORVAVEX.PROCNASA.GLOBAL;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer
{
    static class BookTemplate
    {
        /// <summary>Book structure from (name, type, length, description) tuples; the first field is the key.</summary>
        public static CLS_BookStructure Build(string AssemblyName, string BookName, string Description, string Version,
                                              params (string Name, string Type, int Length, string Description)[] Fields)
        {
            // Each tuple becomes one field, in tuple order. For the third tuple (i = 2) the field
            // gets BaseField 3, TabIndex 2 and Coord_Y 45, so the fields stack 20 units apart in
            // one column at X 5.
            var fields = new CLS_Template_Field_Collection();
            for (int i = 0; i < Fields.Length; i++)
                fields.Add(new CLS_Template_Fields()
                {
                    BaseField = i + 1, Coord_X = 5, Coord_Y = 5 + 20 * i, Description = Fields[i].Description,
                    Documentation = Fields[i].Description, FieldName = Fields[i].Name, FieldType = Fields[i].Type,
                    isMandatory = i == 0, Length = Fields[i].Length, Letter = "", Read_Only = false, TabIndex = i
                });
            // A new book starts at folio 1 and records the login of the current gUsuario as its
            // last user.
            var info = new CLS_BookInfo()
            {
                ActualFolio = 1, InitialFolio = 1, LastUser = gUsuario.Login, Name = BookName,
                Description = Description, Status = CLS_BookInfo.eStatus.Active
            };
            // The template's description is the book name. The Description argument goes to the
            // book info and to the structure instead.
            var template = new CLS_Template() { Description = BookName, Fields = fields, Version = Version };
            return new CLS_BookStructure(AssemblyName, info, Description, template);
        }

        /// <summary>Fills an empty book with the first two columns of a spreadsheet resource.</summary>
        public static void Seed(string BookName, byte[] Sheet, string FileName, string Field1, string Field2)
        {
            // The dataset is opened with the filter num_doc > 0, and its header rows decide
            // whether any seeding is done.
            var book = new CLS_BookDataset(BookName, "num_doc > 0");
            // Any existing row stops the method, so calling it again after a successful run adds
            // no duplicates.
            if (book.HeaderTable.Rows.Count > 0) return;
            // The resource bytes are written to a file in a Temp folder under the current
            // directory, because CLS_Excel.GetExcelData reads from a path.
            string folder = Path.Combine(Environment.CurrentDirectory, "Temp");
            Directory.CreateDirectory(folder);
            string file = Path.Combine(folder, FileName);
            CLS_FileAccess.WriteFile(file, Sheet);
            // The temporary file is removed whether reading succeeds or fails. A failed delete is
            // swallowed so that it cannot replace an exception thrown while reading.
            try
            {
                // Only the first table of the spreadsheet is read, and only its first two columns
                // are used. Column 0 goes to Field1 and column 1 to Field2, both trimmed.
                foreach (DataRow dr in CLS_Excel.GetExcelData(file).Tables[0].Rows)
                {
                    // Rows whose first column is blank, such as trailing empty lines, are skipped.
                    // A row with a key but an empty second column is still added.
                    if (string.IsNullOrWhiteSpace(dr[0].ToString())) continue;
                    DataRow row = book.HeaderTable.NewRow();
                    row[Field1] = dr[0].ToString().Trim();
                    row[Field2] = dr[1].ToString().Trim();
                    book.HeaderTable.Rows.Add(row);
                }
                // All rows are saved by one Update after the loop. If reading fails partway,
                // nothing is saved and the next call seeds again.
                book.Update();
            }
            finally { try { File.Delete(file); } catch (Exception) { } }
        }
    }

    public class CLS_GeneralConfigBAL
    {
        public const string TemplateVersion = "1.0.0.0";

        public CLS_GeneralConfigEntity GetEntityObject() => new CLS_GeneralConfigDAL().GetEntityObject();

        /// <summary>
        /// RFCcliente comes first, which makes it the only mandatory field of this book.
        /// </summary>
        public CLS_BookStructure GetBookStructure(string AssemblyName) =>
            BookTemplate.Build(AssemblyName, CLS_GeneralConfigDAL.BookName, "Configuración General de ContaNET", TemplateVersion,
                (CLS_GeneralConfigEntity.FieldNames.RFCcliente, "TEXTO", 13, "RFC del cliente"),
                (CLS_GeneralConfigEntity.FieldNames.PathArchivosXML, "TEXTO", 250, "Carpeta de archivos XML"),
                (CLS_GeneralConfigEntity.FieldNames.ImportProcess, "NUMERO", 2, "Proceso de importación"),
                (CLS_GeneralConfigEntity.FieldNames.IdProyectoEspirit, "NUMERO", 10, "Proyecto"),
                (CLS_GeneralConfigEntity.FieldNames.Version, "NUMERO", 2, "Versión del XML"),
                (CLS_GeneralConfigEntity.FieldNames.PathImport, "TEXTO", 250, "Carpeta de importación"));
    }

    public class CLS_CodAgrupadorCuentasSAT_BAL
    {
        public const string TemplateVersion = "1.0.0.0";

        public CLS_BookStructure GetBookStructure(string AssemblyName) =>
            BookTemplate.Build(AssemblyName, CLS_CodAgrupadorCuntasDAl.BookName, "Código agrupador de cuentas del SAT", TemplateVersion,
                ("CodigoAgrupadorSAT", "CLAVE", 20, "Código agrupador"), ("NombreCuentaSAT", "TEXTO", 250, "Nombre de la cuenta"));

        /// <summary>
        /// The field names passed here match those in GetBookStructure, so the two spreadsheet
        /// columns land in the book's two fields.
        /// </summary>
        public void InsertaRegistrosDefault() =>
            BookTemplate.Seed(CLS_CodAgrupadorCuntasDAl.BookName, Resources.CodigoAgrupadorV1, "CodigoAgrupador.xlsx", "CodigoAgrupadorSAT", "NombreCuentaSAT");
    }

    public class CLS_MetodoPago_BAL
    {
        public const string TemplateVersion = "1.0.0.0";

        public CLS_BookStructure GetBookStructure(string AssemblyName) =>
            BookTemplate.Build(AssemblyName, CLS_MetodoPago_DAL.BookName, "Métodos de pago", TemplateVersion,
                (CLS_MetodoPago_Info.FIeldNames.Clave, "CLAVE", 4, "Clave"), (CLS_MetodoPago_Info.FIeldNames.Concepto, "TEXTO", 100, "Concepto"));

        public void InsertarRegistrosDefault() =>
            BookTemplate.Seed(CLS_MetodoPago_DAL.BookName, Resources.MetodoPago, "MetodoPago.xlsx", CLS_MetodoPago_Info.FIeldNames.Clave, CLS_MetodoPago_Info.FIeldNames.Concepto);
    }

    public class CLS_BitacoraGeneracionBAL
    {
        public const string TemplateVersion = "1.0.0.0";

        /// <summary>
        /// TipoArchivo comes first and is therefore the mandatory field. The date and file fields
        /// are given length 0.
        /// </summary>
        public CLS_BookStructure GetBookStructure(string AssemblyName) =>
            BookTemplate.Build(AssemblyName, CLS_BitacoraGeneracionDAL.BookName, "Bitácora de generación de archivos XML", TemplateVersion,
                (CLS_BitacoraGeneracionInfo.FieldName.TipoArchivo, "NUMERO", 2, "Tipo de archivo"),
                (CLS_BitacoraGeneracionInfo.FieldName.Mes, "NUMERO", 2, "Mes"),
                (CLS_BitacoraGeneracionInfo.FieldName.Anio, "NUMERO", 4, "Año"),
                (CLS_BitacoraGeneracionInfo.FieldName.Fecha, "FECHA", 0, "Fecha de generación"),
                (CLS_BitacoraGeneracionInfo.FieldName.Archivo, "ARCHIVO", 0, "Archivo"));
    }
}

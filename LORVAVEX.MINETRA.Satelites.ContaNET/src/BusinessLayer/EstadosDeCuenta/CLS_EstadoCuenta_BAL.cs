/*
 * Defines a bank-statement movement "book" and loads rows into it. GetBookStructure wraps the
 * field list from GetTemplateFields with book metadata. ImportData maps a caller's DataTable onto
 * columns with the same names as those fields and streams the rows through BulkBAL in a fixed
 * sequence: Insert, GetStructure, one _AddRow per row, then Commit. ExistData and the two
 * GetAccount overloads hand their arguments to the data-layer object built in the constructor,
 * which is the only per-instance state these methods use. Every method with a try block rethrows
 * any failure as a new plain Exception carrying only the method name and the original message.
 */
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.Bulk;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta;
using System;
using System.Data;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta
{
    /// <summary>
    /// Business-layer entry point for the bank statement book; each instance owns its own
    /// data-layer object, so instances share nothing with each other.
    /// </summary>
    public class CLS_EstadoCuenta_BAL
    {
        /// <summary>
        /// Stamped into the template's Version by GetBookStructure.
        /// </summary>
        public const string TemplateVersion = "1.0.0.0";
        /// <summary>
        /// Used as the book name, as the template description and as the key passed to every
        /// BulkBAL call in ImportData, so changing it changes which book imports write into.
        /// </summary>
        public const string BookName = "EstadosCuentaBanco";
        /// <summary>
        /// Created once in the constructor and never replaced; ExistData and both GetAccount
        /// overloads depend on it being non-null.
        /// </summary>
        private CLS_EstadoCuenta_DAL EstadosCuentaDAL;

        public string ConnectionString { get; set; }

        /// <summary>
        /// Builds the data-layer object eagerly so the query methods can be called straight after
        /// construction.
        /// </summary>
        public CLS_EstadoCuenta_BAL()
        {
            EstadosCuentaDAL = new CLS_EstadoCuenta_DAL();
        }

        /// <summary>
        /// Assembles the book definition from fixed metadata plus a freshly built field list;
        /// AssemblyName is passed through unchanged to the CLS_BookStructure constructor.
        /// </summary>
        public CLS_BookStructure GetBookStructure(string AssemblyName)
        {
            try
            {
                //Inicializa objeto CLS_BookInfo con sus propiedades
                LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo eBookInfo = new CLS_BookInfo();
                // The book is marked as belonging to a module and already in Ready status, so
                // nothing in this method moves it through any other status.
                eBookInfo.Name = BookName;
                eBookInfo.Description = "Almacena los movimientos de los estados de cuenta del Banco";
                eBookInfo.IsForModule = true;
                eBookInfo.Status = CLS_BookInfo.eStatus.Ready;

                //inicializa CLS_Template con sus propiedades
                CLS_Template clsTemplate = new CLS_Template();
                clsTemplate.Version = TemplateVersion;
                clsTemplate.Description = BookName;
                // GetTemplateFields builds a new collection on every call, so each returned
                // structure has its own field objects.
                clsTemplate.Fields = GetTemplateFields();

                return new CLS_BookStructure(AssemblyName, eBookInfo, "Book para Movimientos de Estados de Cuenta del banco", clsTemplate);
            }
            catch (Exception ex)
            {
                // Callers get only the message text prefixed with the method name; the original
                // exception object is not attached to the new one.
                throw new Exception(string.Format("GetBookStructure: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Returns 26 field definitions in a fixed order, all in section 'E'. The FieldName values
        /// are the same column names that ImportData writes, so renaming a field here without
        /// renaming it there would make the row assignments fail.
        /// </summary>
        public CLS_Template_Field_Collection GetTemplateFields()
        {
            CLS_Template_Field_Collection clsTemplateFieldCollection = new CLS_Template_Field_Collection();
            // Each block below starts from a new instance, so a property set for one field, such
            // as Length or BaseField, does not carry over to the next one.
            CLS_Template_Fields clsTemplateFields = new CLS_Template_Fields();

            // char.Parse of a one-character string yields that character, here 'E'.
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "NUMERO";
            clsTemplateFields.FieldName = "IdMovimientoERP";
            clsTemplateFields.Description = "Id Movimiento EC ERP";
            // Layout values: Coord_X stays at 5 while Coord_Y mostly rises by 25 per field and
            // TabIndex by 4, for example Importe at Y 55 and tab 8, then Moneda at Y 80 and tab
            // 12.
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 5;
            clsTemplateFields.isMandatory = true;
            // BaseField is set to 1, 2, 3 or 4 on the fields up to ReferenciaTesoreria; the later
            // fields do not set it at all.
            clsTemplateFields.BaseField = 1;
            // Every field in this list uses the same Width of 112.
            clsTemplateFields.Width = 112;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFields.TabIndex = 0;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            clsTemplateFields.FieldName = "BancoOrigen";
            clsTemplateFields.Description = "Banco Origen";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 30;
            // The first seven fields, plus FechaMovimientoBanco, Texto and ReferenciaTesoreria,
            // are the ones marked mandatory.
            clsTemplateFields.isMandatory = true;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFields.BaseField = 2;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 4;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            clsTemplateFields.FieldName = "CuentaOrigen";
            clsTemplateFields.Description = "Cuenta Origen";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 30;
            clsTemplateFields.isMandatory = true;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFields.BaseField = 2;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 4;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "NUMERO";
            clsTemplateFields.FieldName = "Importe";
            clsTemplateFields.Description = "Importe";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 55;
            clsTemplateFields.isMandatory = true;
            clsTemplateFields.BaseField = 3;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 8;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            clsTemplateFields.FieldName = "Moneda";
            clsTemplateFields.Description = "Moneda";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 80;
            // Length is only set from Moneda onward; the first four fields leave it unset.
            clsTemplateFields.Length = 30;
            clsTemplateFields.isMandatory = true;
            clsTemplateFields.BaseField = 4;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 12;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            clsTemplateFields.FieldName = "Signo";
            clsTemplateFields.Description = "Signo";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 105;
            clsTemplateFields.Length = 30;
            clsTemplateFields.isMandatory = true;
            clsTemplateFields.BaseField = 4;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 16;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "NUMERO";
            clsTemplateFields.FieldName = "NumeroCheque";
            clsTemplateFields.Description = "Numero de Cheque";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 130;
            clsTemplateFields.Length = 15000;
            clsTemplateFields.isMandatory = true;
            clsTemplateFields.BaseField = 4;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 20;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            // First field with isMandatory false; ImportData still copies it unconditionally from
            // the source table.
            clsTemplateFields.FieldName = "ReferenciaBancaria";
            clsTemplateFields.Description = "Referencia Bancaria";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 155;
            clsTemplateFields.Length = 50;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.BaseField = 4;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 24;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            clsTemplateFields.FieldName = "CCI";
            clsTemplateFields.Description = "CCI";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 180;
            clsTemplateFields.Length = 30;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.BaseField = 4;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 28;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            clsTemplateFields.FieldName = "DescripcionCCI";
            clsTemplateFields.Description = "Descripción CCI";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 205;
            clsTemplateFields.Length = 200;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.BaseField = 4;
            clsTemplateFields.Width = 112;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFields.TabIndex = 32;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            // The only field in the list with the FECHA type.
            clsTemplateFields.FieldType = "FECHA";
            clsTemplateFields.FieldName = "FechaMovimientoBanco";
            clsTemplateFields.Description = "Fecha Movimiento del Banco";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 230;
            clsTemplateFields.isMandatory = true;
            clsTemplateFields.BaseField = 4;
            clsTemplateFields.Width = 112;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFields.TabIndex = 36;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            clsTemplateFields.FieldName = "Texto";
            clsTemplateFields.Description = "Texto";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 255;
            clsTemplateFields.Length = 15000;
            clsTemplateFields.isMandatory = true;
            clsTemplateFields.BaseField = 4;
            clsTemplateFields.Width = 112;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFields.TabIndex = 40;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            // ImportData fills this field from the source column ReferenciaDalnolio, not from a
            // column with the same name.
            clsTemplateFields.FieldName = "ReferenciaTesoreria";
            clsTemplateFields.Description = "Referencia Tesoreria";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 280;
            clsTemplateFields.Length = 200;
            clsTemplateFields.isMandatory = true;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFields.BaseField = 4;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 44;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            // From this field on the definitions match the source columns that ImportData copies
            // only when they exist, and none of these blocks sets BaseField.
            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            clsTemplateFields.FieldName = "ReferenciaERP";
            clsTemplateFields.Description = "Referencia ERP";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 305;
            clsTemplateFields.Length = 200;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.Width = 112;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFields.TabIndex = 48;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "NUMERO";
            // Filled by ImportData from the optional source column IdCuentaOrigen.
            clsTemplateFields.FieldName = "IdCuentaERP";
            clsTemplateFields.Description = "Id Cuenta ERP";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 330;
            clsTemplateFields.Length = 15000;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 52;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            // Filled by ImportData from the optional source column LLaveUnicaERP.
            clsTemplateFields.FieldName = "ClaveUnicaERP";
            clsTemplateFields.Description = "Clave Unica ERP";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 355;
            clsTemplateFields.Length = 200;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 56;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            clsTemplateFields.FieldName = "Agrupado";
            clsTemplateFields.Description = "Agrupado";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 380;
            clsTemplateFields.Length = 200;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 60;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            // Filled by ImportData from the optional source column RFCProveedor.
            clsTemplateFields.FieldName = "RFC";
            clsTemplateFields.Description = "RFC";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 405;
            clsTemplateFields.Length = 200;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 64;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            // Length 8000 gives room for the concatenated references that ImportData copies from
            // ReferenciasERPConcat.
            clsTemplateFields.FieldName = "ReferenciasERPAgrupados";
            clsTemplateFields.Description = "ReferenciasERPAgrupados";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 430;
            clsTemplateFields.Length = 8000;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 68;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "NUMERO";
            // Filled by ImportData from the optional source column IdMovimientoGrupo.
            clsTemplateFields.FieldName = "IdMovimientoAgrupado";
            clsTemplateFields.Description = "IdMovimientoAgrupado";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 455;
            clsTemplateFields.Length = 50;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 72;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            clsTemplateFields.FieldName = "MonedaPasivo";
            clsTemplateFields.Description = "Moneda Pasivo";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 480;
            clsTemplateFields.Length = 50;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 76;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "NUMERO";
            clsTemplateFields.FieldName = "ImportePasivo";
            clsTemplateFields.Description = "Importe Pasivo";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 505;
            clsTemplateFields.Length = 50;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 80;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "NUMERO";
            clsTemplateFields.FieldName = "TipoCambioPrevio";
            clsTemplateFields.Description = "Tipo Cambio Previo";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 530;
            clsTemplateFields.Length = 50;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 84;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "NUMERO";
            clsTemplateFields.FieldName = "TipoCambioFinal";
            clsTemplateFields.Description = "Tipo Cambio Final";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 555;
            clsTemplateFields.Length = 50;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 88;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            clsTemplateFields.FieldName = "ReferenciaProveedor";
            clsTemplateFields.Description = "Referencia Proveedor";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 575;
            clsTemplateFields.Length = 50;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 92;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            clsTemplateFields = new CLS_Template_Fields();
            clsTemplateFields.SectionType = char.Parse("E");
            clsTemplateFields.FieldType = "TEXTO";
            // Last field; ImportData fills it from ReferenciaProveedorConcat, and its Length of
            // 8000 matches the other concatenated-reference field.
            clsTemplateFields.FieldName = "ReferenciasERPProveedor";
            clsTemplateFields.Description = "Referencias ERP Proveedores";
            clsTemplateFields.Coord_X = 5;
            clsTemplateFields.Coord_Y = 605;
            clsTemplateFields.Length = 8000;
            clsTemplateFields.isMandatory = false;
            clsTemplateFields.Width = 112;
            clsTemplateFields.TabIndex = 96;
            clsTemplateFields.ActualizaChecka = true;
            clsTemplateFieldCollection.Add(clsTemplateFields);

            return clsTemplateFieldCollection;
        }

        /// <summary>
        /// Reduces the data-layer count to a yes/no answer: a count of 3 gives true, and a count of
        /// 0 (or anything below 1) gives false.
        /// </summary>
        public bool ExistData(string AccountNumber, DateTime starDate, DateTime endDate)
        {
            try
            {
                return EstadosCuentaDAL.GetAccount(AccountNumber, starDate, endDate) > 0;
            }
            catch (Exception ex)
            {
                throw new Exception("ExistData: " + ex.Message);
            }
        }

        /// <summary>
        /// String-keyed overload; returns the data-layer result as is, without the
        /// greater-than-zero test that ExistData applies.
        /// </summary>
        public int GetAccount(string AccountNumber, DateTime starDate, DateTime endDate)
        {
            try
            {
                return EstadosCuentaDAL.GetAccount(AccountNumber, starDate, endDate);
            }
            catch (Exception ex)
            {
                throw new Exception("GetAccount: " + ex.Message);
            }
        }
        /// <summary>
        /// Integer-keyed overload; it differs from the string version only in which data-layer
        /// overload it calls.
        /// </summary>
        public int GetAccount(int AccountNumber, DateTime starDate, DateTime endDate)
        {
            try
            {
                return EstadosCuentaDAL.GetAccount(AccountNumber, starDate, endDate);
            }
            catch (Exception ex)
            {
                throw new Exception("GetAccount: " + ex.Message);
            }
        }

        /// <summary>
        /// Maps each row of dt onto the book's column layout and submits it in bulk. Banco fills
        /// BancoOrigen on every row. Source columns are read by their own names, several of which
        /// differ from the target names (IdMovimientoEC goes to IdMovimientoERP, for example).
        /// </summary>
        public void ImportData(DataTable dt, string Banco)
        {
            try
            {
                // A null or empty table returns before BulkBAL is created, so no Insert or Commit
                // happens and nothing is written.
                if (dt == null || dt.Rows.Count <= 0)
                    return;
                BulkBAL oBulkBAL = new BulkBAL();
                // Insert and GetStructure receive the same book name and the same value 1, and
                // every row added later is built from the structure returned here, so these two
                // calls must come before the loop.
                oBulkBAL.Insert(BookName, 1);
                DataTable dtTemp = oBulkBAL.GetStructure(BookName, 1);

                foreach (DataRow Item in dt.Rows)
                {
                    // NewRow only gives the row dtTemp's column layout; the row is not added to
                    // dtTemp and is handed to _AddRow instead.
                    DataRow drNew = dtTemp.NewRow();
                    // These unconditional reads expect every one of these source columns in dt; if
                    // one is missing, the DataRow indexer throws, and the error is rethrown below
                    // as an ImportData failure.
                    drNew["IdMovimientoERP"] = Item["IdMovimientoEC"];
                    drNew["BancoOrigen"] = Banco;
                    drNew["CuentaOrigen"] = Item["CuentaOrigen"];
                    drNew["Importe"] = Item["Importe"];
                    drNew["Moneda"] = Item["Moneda"];
                    drNew["Signo"] = Item["Signo"];
                    // The DataRow indexer returns DBNull.Value rather than null for empty cells,
                    // and DBNull converts to an empty string, so blank, whitespace-only and DBNull
                    // cheque numbers all leave the target cell untouched. A value like "1045" is
                    // copied.
                    if (Item["NumeroCheque"] != null && !string.IsNullOrWhiteSpace(Item["NumeroCheque"].ToString()))
                        drNew["NumeroCheque"] = Item["NumeroCheque"];
                    drNew["ReferenciaBancaria"] = Item["ReferenciaBancaria"];
                    drNew["CCI"] = Item["CCI"];
                    drNew["DescripcionCCI"] = Item["DescripcionCCI"];
                    drNew["FechaMovimientoBanco"] = Item["FechaMovimientoBanco"];
                    drNew["Texto"] = Item["Texto"];
                    // The target field ReferenciaTesoreria is filled from a source column with a
                    // different name.
                    drNew["ReferenciaTesoreria"] = Item["ReferenciaDalnolio"];
                    //nuevos
                    if (dt.Columns.IndexOf("IdCuentaOrigen") >= 0)
                        drNew["IdCuentaERP"] = Item["IdCuentaOrigen"];
                    if (dt.Columns.IndexOf("ReferenciaERP") >= 0)
                        drNew["ReferenciaERP"] = Item["ReferenciaERP"];
                    // Source spelling LLaveUnicaERP must match exactly for this value to be picked
                    // up.
                    if (dt.Columns.IndexOf("LLaveUnicaERP") >= 0)
                        drNew["ClaveUnicaERP"] = Item["LLaveUnicaERP"];
                    if (dt.Columns.IndexOf("RFCProveedor") >= 0)
                        drNew["RFC"] = Item["RFCProveedor"];
                    if (dt.Columns.IndexOf("Agrupado") >= 0)
                        drNew["Agrupado"] = Item["Agrupado"];
                    // Both concatenated sources, here and ReferenciaProveedorConcat below, land in
                    // the 8000-length fields.
                    if (dt.Columns.IndexOf("ReferenciasERPConcat") >= 0)
                        drNew["ReferenciasERPAgrupados"] = Item["ReferenciasERPConcat"];
                    if (dt.Columns.IndexOf("IdMovimientoGrupo") >= 0)
                        drNew["IdMovimientoAgrupado"] = Item["IdMovimientoGrupo"];
                    if (dt.Columns.IndexOf("MonedaPasivo") >= 0)
                        drNew["MonedaPasivo"] = Item["MonedaPasivo"];
                    if (dt.Columns.IndexOf("ImportePasivo") >= 0)
                        drNew["ImportePasivo"] = Item["ImportePasivo"];
                    if (dt.Columns.IndexOf("TipoCambioFinal") >= 0)
                        drNew["TipoCambioFinal"] = Item["TipoCambioFinal"];
                    if (dt.Columns.IndexOf("TipoCambioPrevio") >= 0)
                        drNew["TipoCambioPrevio"] = Item["TipoCambioPrevio"];
                    if (dt.Columns.IndexOf("ReferenciaProveedor") >= 0)
                        drNew["ReferenciaProveedor"] = Item["ReferenciaProveedor"];
                    if (dt.Columns.IndexOf("ReferenciaProveedorConcat") >= 0)
                        drNew["ReferenciasERPProveedor"] = Item["ReferenciaProveedorConcat"];
                    // Rows are submitted one at a time under the book name; nothing is written as
                    // final until Commit.
                    oBulkBAL._AddRow(drNew, BookName);
                }
                // Commit runs once, after the last row; if any row throws during the loop, control
                // jumps to the catch and Commit is never called.
                oBulkBAL.Commit();
            }
            catch (Exception ex)
            {
                // Failures from BulkBAL, from column lookups and from type conversion all arrive
                // here and lose their original type, so callers can tell them apart only by the
                // message text.
                throw new Exception("ImportData: " + ex.Message);
            }
        }
    }
}

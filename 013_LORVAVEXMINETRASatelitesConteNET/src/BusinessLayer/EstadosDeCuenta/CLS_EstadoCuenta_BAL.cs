/*
 * Describes a book of bank statement movements named by BookName, and loads rows into it.
 * GetBookStructure pairs the book's metadata with the field template that GetTemplateFields
 * builds. ImportData copies a caller's DataTable into a destination table that
 * BulkBAL.GetStructure returns. It renames source columns to the template's field names and hands
 * each row to BulkBAL, calling Insert first and Commit last. ExistData and the two GetAccount
 * overloads pass straight through to the data-layer object that the constructor creates.
 */
using System;
using System.Data;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.Bulk;


namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta
{
    /// <summary>
    /// Business layer for the bank statement book. Each failure in its public methods is rethrown
    /// as a plain Exception whose message starts with the method name; only the message of the
    /// caught exception is carried over.
    /// </summary>
    public class CLS_EstadoCuenta_BAL
    {
        public string ConnectionString { get; set; }
        /// <summary>
        /// Copied into Template.Version by GetBookStructure, so every template built here reports
        /// the same version.
        /// </summary>
        public const string TemplateVersion = "1.0.0.0";
        /// <summary>
        /// Serves as the book name, the template description and the key passed to every BulkBAL
        /// call in ImportData, so these places always agree.
        /// </summary>
        public const string BookName = "EstadosCuentaBanco";

        /// <summary>
        /// Created once per instance in the constructor and shared by ExistData and both GetAccount
        /// overloads.
        /// </summary>
        CLS_EstadoCuenta_DAL EstadosCuentaDAL;

        public CLS_EstadoCuenta_BAL()
        {
            EstadosCuentaDAL = new CLS_EstadoCuenta_DAL();
        }

        /// <summary>
        /// Builds the book metadata and a template, then wraps them with the caller's assembly name
        /// and a fixed description. The book is marked active and for a module. Each call builds
        /// new objects, including a new field collection from GetTemplateFields.
        /// </summary>
        public CLS_BookStructure GetBookStructure(string AssemblyName)
        {
            try
            {
                CLS_BookInfo BookInfo = new CLS_BookInfo();
                BookInfo.Name = BookName;
                BookInfo.Description = "Almacena los movimientos de los estados de cuenta del Banco";
                BookInfo.IsForModule = true;
                BookInfo.Status = CLS_BookInfo.eStatus.Active;

                CLS_Template Template = new CLS_Template();
                Template.Version = TemplateVersion;
                Template.Description = BookName;
                // The template's description is BookName itself, not the longer text given for the
                // book below.
                Template.Fields = GetTemplateFields();

                return new CLS_BookStructure(AssemblyName, BookInfo, "Book para Movimientos de Estados de Cuenta del banco", Template);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("GetBookStructure: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Returns 26 field definitions in a fixed order. Ten of them are mandatory:
        /// IdMovimientoERP, BancoOrigen, CuentaOrigen, Importe, Moneda, Signo, NumeroCheque,
        /// FechaMovimientoBanco, Texto and ReferenciaTesoreria. ImportData writes to destination
        /// columns with these same FieldName values, so renaming a field here means changing that
        /// mapping too. Every field has section 'E', X coordinate 5, width 112 and ActualizaChecka
        /// set.
        /// </summary>
        public CLS_Template_Field_Collection GetTemplateFields()
        {
            CLS_Template_Field_Collection Fields = new CLS_Template_Field_Collection();

            //OBLIGATORIOS
            CLS_Template_Fields F = new CLS_Template_Fields();
            // char.Parse of a one-character string gives that character, here 'E'. The same call
            // is used for every field below.
            F.SectionType = char.Parse("E");
            F.FieldType = "NUMERO";
            F.FieldName = "IdMovimientoERP";
            F.Description = "Id Movimiento EC ERP";
            // Vertical positions grow by 25 for most fields, from Y=5 here through 555 for
            // TipoCambioFinal. Tab indexes mostly grow by 4 from 0.
            F.Coord_X = 5;
            F.Coord_Y = 5;
            F.isMandatory = true;
            F.BaseField = 1;
            F.Width = 112;
            F.ActualizaChecka = true;
            F.TabIndex = 0;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "BancoOrigen";
            F.Description = "Banco Origen";
            F.Coord_X = 5;
            F.Coord_Y = 30;
            F.isMandatory = true;
            F.ActualizaChecka = true;
            F.BaseField = 2;
            F.Width = 112;
            F.TabIndex = 4;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "CuentaOrigen";
            F.Description = "Cuenta Origen";
            F.Coord_X = 5;
            F.Coord_Y = 30;
            F.isMandatory = true;
            F.ActualizaChecka = true;
            F.BaseField = 2;
            F.Width = 112;
            F.TabIndex = 4;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "NUMERO";
            F.FieldName = "Importe";
            F.Description = "Importe";
            F.Coord_X = 5;
            F.Coord_Y = 55;
            F.isMandatory = true;
            F.BaseField = 3;
            F.Width = 112;
            F.TabIndex = 8;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "Moneda";
            F.Description = "Moneda";
            F.Coord_X = 5;
            F.Coord_Y = 80;
            F.Length = 30;
            F.isMandatory = true;
            F.BaseField = 4;
            F.Width = 112;
            F.TabIndex = 12;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "Signo";
            F.Description = "Signo";
            F.Coord_X = 5;
            F.Coord_Y = 105;
            F.Length = 30;
            F.isMandatory = true;
            F.BaseField = 4;
            F.Width = 112;
            F.TabIndex = 16;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "NUMERO";
            F.FieldName = "NumeroCheque";
            F.Description = "Numero de Cheque";
            F.Coord_X = 5;
            F.Coord_Y = 130;
            // NumeroCheque is a NUMERO field with a Length of 15000, the same as the Texto field.
            F.Length = 15000;
            F.isMandatory = true;
            F.BaseField = 4;
            F.Width = 112;
            F.TabIndex = 20;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "ReferenciaBancaria";
            F.Description = "Referencia Bancaria";
            F.Coord_X = 5;
            F.Coord_Y = 155;
            F.Length = 50;
            F.isMandatory = false;
            F.BaseField = 4;
            F.Width = 112;
            F.TabIndex = 24;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "CCI";
            F.Description = "CCI";
            F.Coord_X = 5;
            F.Coord_Y = 180;
            F.Length = 30;
            F.isMandatory = false;
            F.BaseField = 4;
            F.ActualizaChecka = true;
            F.Width = 112;
            F.TabIndex = 28;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "DescripcionCCI";
            F.Description = "Descripción CCI";
            F.Coord_X = 5;
            F.Coord_Y = 205;
            F.Length = 200;
            F.isMandatory = false;
            F.BaseField = 4;
            F.Width = 112;
            F.ActualizaChecka = true;
            F.TabIndex = 32;
            Fields.Add(F);

            // The only FECHA field. Like the first four fields, it sets no Length.
            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "FECHA";
            F.FieldName = "FechaMovimientoBanco";
            F.Description = "Fecha Movimiento del Banco";
            F.Coord_X = 5;
            F.Coord_Y = 230;
            F.isMandatory = true;
            F.BaseField = 4;
            F.Width = 112;
            F.ActualizaChecka = true;
            F.TabIndex = 36;

            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "Texto";
            F.Description = "Texto";
            F.Coord_X = 5;
            F.Coord_Y = 255;
            F.Length = 15000;
            F.isMandatory = true;
            F.BaseField = 4;
            F.Width = 112;
            F.ActualizaChecka = true;
            F.TabIndex = 40;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "ReferenciaTesoreria";
            F.Description = "Referencia Tesoreria";
            F.Coord_X = 5;
            F.Coord_Y = 280;
            F.Length = 200;
            F.isMandatory = true;
            F.ActualizaChecka = true;
            F.BaseField = 4;
            F.Width = 112;
            F.TabIndex = 44;
            Fields.Add(F);

            // From this field on, BaseField is not assigned, so these fields keep whatever default
            // the field class gives.
            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "ReferenciaERP";
            F.Description = "Referencia ERP";
            F.Coord_X = 5;
            F.Coord_Y = 305;
            F.Length = 200;
            F.isMandatory = false;
            F.Width = 112;
            F.ActualizaChecka = true;
            F.TabIndex = 48;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "NUMERO";
            F.FieldName = "IdCuentaERP";
            F.Description = "Id Cuenta ERP";
            F.Coord_X = 5;
            F.Coord_Y = 330;
            F.Length = 15000;
            F.isMandatory = false;
            F.Width = 112;
            F.TabIndex = 52;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "ClaveUnicaERP";
            F.Description = "Clave Unica ERP";
            F.Coord_X = 5;
            F.Coord_Y = 355;
            F.Length = 200;
            F.isMandatory = false;
            F.Width = 112;
            F.TabIndex = 56;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "Agrupado";
            F.Description = "Agrupado";
            F.Coord_X = 5;
            F.Coord_Y = 380;
            F.Length = 200;
            F.isMandatory = false;
            F.Width = 112;
            F.TabIndex = 60;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "RFC";
            F.Description = "RFC";
            F.Coord_X = 5;
            F.Coord_Y = 405;
            F.Length = 200;
            F.isMandatory = false;
            F.Width = 112;
            F.TabIndex = 64;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "ReferenciasERPAgrupados";
            F.Description = "ReferenciasERPAgrupados";
            F.Coord_X = 5;
            F.Coord_Y = 430;
            F.Length = 8000;
            F.isMandatory = false;
            F.Width = 112;
            F.TabIndex = 68;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "NUMERO";
            F.FieldName = "IdMovimientoAgrupado";
            F.Description = "IdMovimientoAgrupado";
            F.Coord_X = 5;
            F.Coord_Y = 455;
            F.Length = 50;
            F.isMandatory = false;
            F.Width = 112;
            F.TabIndex = 72;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "MonedaPasivo";
            F.Description = "Moneda Pasivo";
            F.Coord_X = 5;
            F.Coord_Y = 480;
            F.Length = 50;
            F.isMandatory = false;
            F.Width = 112;
            F.TabIndex = 76;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "NUMERO";
            F.FieldName = "ImportePasivo";
            F.Description = "Importe Pasivo";
            F.Coord_X = 5;
            F.Coord_Y = 505;
            F.Length = 50;
            F.isMandatory = false;
            F.Width = 112;
            F.TabIndex = 80;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "NUMERO";
            F.FieldName = "TipoCambioPrevio";
            F.Description = "Tipo Cambio Previo";
            F.Coord_X = 5;
            F.Coord_Y = 530;
            F.Length = 50;
            F.isMandatory = false;
            F.Width = 112;
            F.TabIndex = 84;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "NUMERO";
            F.FieldName = "TipoCambioFinal";
            F.Description = "Tipo Cambio Final";
            F.Coord_X = 5;
            F.Coord_Y = 555;
            F.Length = 50;
            F.isMandatory = false;
            F.Width = 112;
            F.TabIndex = 88;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "ReferenciaProveedor";
            F.Description = "Referencia Proveedor";
            F.Coord_X = 5;
            F.Coord_Y = 575;
            F.Length = 50;
            F.isMandatory = false;
            F.Width = 112;
            F.TabIndex = 92;
            F.ActualizaChecka = true;
            Fields.Add(F);

            F = new CLS_Template_Fields();
            F.SectionType = char.Parse("E");
            F.FieldType = "TEXTO";
            F.FieldName = "ReferenciasERPProveedor";
            F.Description = "Referencias ERP Proveedores";
            F.Coord_X = 5;
            F.Coord_Y = 605;
            F.Length = 8000;
            F.isMandatory = false;
            F.Width = 112;
            F.TabIndex = 96;
            F.ActualizaChecka = true;
            Fields.Add(F);

            return Fields;


        }

        /// <summary>
        /// Returns true only when the DAL's GetAccount result for the account and date range is
        /// greater than zero. A result of zero or a negative value gives false.
        /// </summary>
        public bool ExistData(string AccountNumber, DateTime starDate, DateTime endDate)
        {
            try
            {
                return (EstadosCuentaDAL.GetAccount(AccountNumber, starDate, endDate) > 0);
            }
            catch (Exception ex)
            {
                throw new Exception("ExistData: " + ex.Message);
            }

        }

        /// <summary>
        /// Returns the DAL result unchanged for a text account number over the given date range.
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
        /// Overload for a numeric account number. It forwards to the matching DAL overload with the
        /// same date range.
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
        /// Maps each source row onto a new row of the bulk destination table and adds it under
        /// BookName. All rows are then committed once. A null table or a table with no rows returns
        /// without any BulkBAL call. The source must contain IdMovimientoEC, CuentaOrigen, Importe,
        /// Moneda, Signo, NumeroCheque, ReferenciaBancaria, CCI, DescripcionCCI,
        /// FechaMovimientoBanco, Texto and ReferenciaDalnolio. A missing one makes the DataRow
        /// indexer throw, which surfaces as an "ImportData:" exception.
        /// </summary>
        public void ImportData(DataTable dt, string Banco)
        {
            try
            {
                if (dt != null)
                {
                    if (dt.Rows.Count > 0)
                    {
                        // A new BulkBAL is created for each import, so Insert, GetStructure,
                        // _AddRow and Commit below all act on the same instance.
                        BulkBAL BulkBAL = new BulkBAL();
                        // Called before GetStructure with the book name and 1. The same pair is
                        // passed to GetStructure on the next step.
                        BulkBAL.Insert(BookName, 1);

                        // The destination table's columns are addressed by the template's field
                        // names below, such as IdMovimientoERP and ReferenciaTesoreria.
                        DataTable dtDestino = BulkBAL.GetStructure(BookName, 1);

                        foreach (DataRow drOrigen in dt.Rows)
                        {
                            DataRow drDestino;
                            drDestino = dtDestino.NewRow();
                            // Source column IdMovimientoEC is stored under the template name
                            // IdMovimientoERP.
                            drDestino["IdMovimientoERP"] = drOrigen["IdMovimientoEC"];
                            // BancoOrigen comes from the Banco parameter, not from the data, so
                            // every row of one import gets the same bank.
                            drDestino["BancoOrigen"] = Banco;
                            drDestino["CuentaOrigen"] = drOrigen["CuentaOrigen"];
                            drDestino["Importe"] = drOrigen["Importe"];
                            drDestino["Moneda"] = drOrigen["Moneda"];
                            drDestino["Signo"] = drOrigen["Signo"];
                            // A cheque number is copied only when its text form is not blank.
                            // DBNull.Value.ToString() returns an empty string, so a DBNull or
                            // whitespace-only cheque number leaves the destination column at its
                            // new-row default. For example, "  " is skipped and "1234" is copied.
                            if (drOrigen["NumeroCheque"] != null)
                            {
                                if (!string.IsNullOrWhiteSpace(drOrigen["NumeroCheque"].ToString()))
                                {
                                    drDestino["NumeroCheque"] = drOrigen["NumeroCheque"];
                                }
                            }
                            drDestino["ReferenciaBancaria"] = drOrigen["ReferenciaBancaria"];
                            drDestino["CCI"] = drOrigen["CCI"];
                            drDestino["DescripcionCCI"] = drOrigen["DescripcionCCI"];
                            drDestino["FechaMovimientoBanco"] = drOrigen["FechaMovimientoBanco"];
                            drDestino["Texto"] = drOrigen["Texto"];
                            // ReferenciaTesoreria is filled from the source column
                            // ReferenciaDalnolio.
                            drDestino["ReferenciaTesoreria"] = drOrigen["ReferenciaDalnolio"];
                            // Each optional column is copied only when
                            // DataColumnCollection.IndexOf returns a value greater than 0. IndexOf
                            // returns -1 for an absent column, so older source layouts without
                            // these columns still import. A column found at ordinal 0 is also
                            // skipped. Source IdCuentaOrigen maps to IdCuentaERP.
                            if (dt.Columns.IndexOf("IdCuentaOrigen") > 0) drDestino["IdCuentaERP"] = drOrigen["IdCuentaOrigen"];
                            if (dt.Columns.IndexOf("ReferenciaERP") > 0) drDestino["ReferenciaERP"] = drOrigen["ReferenciaERP"];
                            // The source spelling LLaveUnicaERP maps to the template field
                            // ClaveUnicaERP.
                            if (dt.Columns.IndexOf("LLaveUnicaERP") > 0) drDestino["ClaveUnicaERP"] = drOrigen["LLaveUnicaERP"];
                            // RFCProveedor in the source becomes the template field RFC.
                            if (dt.Columns.IndexOf("RFCProveedor") > 0) drDestino["RFC"] = drOrigen["RFCProveedor"];
                            if (dt.Columns.IndexOf("Agrupado") > 0) drDestino["Agrupado"] = drOrigen["Agrupado"];
                            // The concatenated ERP references (ReferenciasERPConcat) go to
                            // ReferenciasERPAgrupados, which the template allows up to 8000 in
                            // length.
                            if (dt.Columns.IndexOf("ReferenciasERPConcat") > 0) drDestino["ReferenciasERPAgrupados"] = drOrigen["ReferenciasERPConcat"];
                            // IdMovimientoGrupo in the source becomes IdMovimientoAgrupado.
                            if (dt.Columns.IndexOf("IdMovimientoGrupo") > 0) drDestino["IdMovimientoAgrupado"] = drOrigen["IdMovimientoGrupo"];
                            if (dt.Columns.IndexOf("MonedaPasivo") > 0) drDestino["MonedaPasivo"] = drOrigen["MonedaPasivo"];
                            if (dt.Columns.IndexOf("ImportePasivo") > 0) drDestino["ImportePasivo"] = drOrigen["ImportePasivo"];
                            if (dt.Columns.IndexOf("TipoCambioFinal") > 0) drDestino["TipoCambioFinal"] = drOrigen["TipoCambioFinal"];
                            if (dt.Columns.IndexOf("TipoCambioPrevio") > 0) drDestino["TipoCambioPrevio"] = drOrigen["TipoCambioPrevio"];
                            if (dt.Columns.IndexOf("ReferenciaProveedor") > 0) drDestino["ReferenciaProveedor"] = drOrigen["ReferenciaProveedor"];
                            // ReferenciaProveedorConcat maps to ReferenciasERPProveedor.
                            // ReferenciaProveedor on the line above keeps its name.
                            if (dt.Columns.IndexOf("ReferenciaProveedorConcat") > 0) drDestino["ReferenciasERPProveedor"] = drOrigen["ReferenciaProveedorConcat"];
                            // Each mapped row is passed to BulkBAL under BookName, one call per
                            // source row.
                            BulkBAL._AddRow(drDestino, BookName);
                        }
                        // Commit runs once, after every row has been added. If any row throws
                        // while it is being mapped or added, the catch below is reached and Commit
                        // is not called for this import.
                        BulkBAL.Commit();
                    }
                }
            }
            catch (Exception ex)
            {
                // The message keeps the "ImportData:" prefix followed by the caught exception's
                // message. This includes failures from BulkBAL and from missing required source
                // columns.
                throw new Exception("ImportData: " + ex.Message);
            }



        }
    }
}

/*
 * Describes a tax book of auxiliary folios and turns table rows into the report entity tree.
 * GetTemplateFieldCollection lists the book's fields, and GetBookStructure wraps them with
 * BookName and the template version. The field names are the same column names AuxFoliosEntity
 * reads back: the header comes from the first row and each row adds one detail. A second path
 * reads closed-period folio rows from another project's database in GetAuxFoliosEspirit, and
 * AuxFoliosEspiritEntity and AuxFoliosEspiritEntity_det read the columns it selects. The remaining
 * methods pass a month and year to the data access object created in the constructor.
 */
using System;
using System.Collections.Generic;
using System.Data;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer;
using LORVAVEX.PROCNASA.DataAccess;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer
{
        /// <summary>
        /// Implements the business layer for the auxiliary folios report.
        /// </summary>
    public class CLS_AuxiliarDeFoliosBAL
    {

        #region Constants
        /// <summary>
        /// GetBookStructure uses this value both as the book name and as the template description,
        /// so changing it changes both.
        /// </summary>
        public const string BookName = "ContaNET_AuxFolios";
        // Version
        private const string m_TemplateVersion = "4.1.7.1";

        #endregion
        #region Members

        // m_AuxiliarDeFoliosDAL is the DAL object used by this class for data access.
        private CLS_AuxiliarDeFoliosDAL m_AuxiliarDeFoliosDAL;

        #endregion
        #region Properties
        /// <summary>
        /// Gets or sets the connection string to the data base.
        /// </summary>
        public string ConnectionString
        {
            // Reads and writes go straight through to the data access object. The constructor
            // always creates that object, so the property works on a new instance. Only calls that
            // go to that object use this value; GetAuxFoliosEspirit builds its own connection
            // string.
            get { return m_AuxiliarDeFoliosDAL.ConnectionString; }
            set { m_AuxiliarDeFoliosDAL.ConnectionString = value; }
        }

        #endregion
        #region Methods

        /// <summary>
        /// Default class constructor.
        /// </summary>
        public CLS_AuxiliarDeFoliosBAL()
        {
            // Created here so that ConnectionString and the pass-through methods never meet a null
            // data access object.
            m_AuxiliarDeFoliosDAL = new CLS_AuxiliarDeFoliosDAL();
        }

        /// <summary>
        /// Gets the auxiliar folios fields info.
        /// </summary>
        public LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection  GetTemplateFieldCollection()
        {

            // Template fields
            LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection templateFields = new LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection();
            // Each field below is a new object that is filled in and then added, so the collection
            // never holds the same field object twice. The order of the blocks is the order of the
            // fields in the collection.
            CLS_Template_Fields field = new CLS_Template_Fields();

            //*******************************//
            //Header
            //*******************************//
            
            field = new CLS_Template_Fields();
            // Every field in this method has X coordinate 5, tab index 1, width 112, section 'E',
            // and Hide, Read_Only and Unique set to false. Only the Y coordinate, name, type,
            // length and mandatory flag vary, and this first field is the only one with a default
            // value.
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "VersionDocumentoSAT";
            field.FieldName = "VersionDocumentoSAT";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = true;
            field.Length = 50;
            field.Letter = "";
            field.DefaultValue = "1.2";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            // The fields from RFCcontribuyente through Certificado make up the report header.
            // AuxFoliosEntity reads them from the first row only. isMandatory is not set on them,
            // so they keep whatever default the field class gives.
            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "RFCcontribuyente";
            field.FieldName = "RFCcontribuyente";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.Length = 50;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "MesPeriodo";
            field.FieldName = "MesPeriodo";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.Length = 50;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);


            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "AnioPeriodo";
            field.FieldName = "AnioPeriodo";
            // AnioPeriodo is the only NUMERO field in the header group. AuxFoliosEntity turns an
            // empty cell into year 0 and converts any other value to an integer.
            field.FieldType = "NUMERO";
            field.Hide = false;
            field.Length = 50;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);


            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "TipoSolicitud";
            field.FieldName = "TipoSolicitud";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.Length = 50;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);


            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "NumOrden";
            field.FieldName = "NumOrden";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.Length = 50;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);


            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "NumTramite";
            field.FieldName = "NumTramite";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.Length = 50;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);


            // Sello, noCertificado and Certificado allow 4000 characters, while the other header
            // fields allow 50.
            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "Sello";
            field.FieldName = "Sello";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.Length = 4000;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);


            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "noCertificado";
            field.FieldName = "noCertificado";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.Length = 4000;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "Certificado";
            field.FieldName = "Certificado";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.Length = 4000;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            // NumUnIdenPol and Fecha are mandatory and are read from every row. NumUnIdenPol
            // becomes the detail number, and Fecha is converted to a date with no fallback for an
            // empty cell.
            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "NumUnIdenPol";
            field.FieldName = "NumUnIdenPol";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = true;
            field.Length = 50;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "Fecha";
            field.FieldName = "Fecha";
            field.FieldType = "FECHA";
            field.Hide = false;
            field.isMandatory = true;
            field.Length = 50;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            // UUID_CFDI and the CompNal fields down to CompNalTipoCambio form the first optional
            // group. AuxFoliosEntity builds a CompNal entry only when UUID_CFDI is not empty. A
            // length of 36 fits a UUID written with hyphens.
            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "UUID_CFDI";
            field.FieldName = "UUID_CFDI";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 36;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "CompNalMontoTotal";
            field.FieldName = "CompNalMontoTotal";
            field.FieldType = "NUMERO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 13;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "CompNalRFC";
            field.FieldName = "CompNalRFC";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 13;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "CompNalMetPagoAux";
            field.FieldName = "CompNalMetPagoAux";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 150;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "CompNalMoneda";
            field.FieldName = "CompNalMoneda";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 130;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 25;
            field.Description = "CompNalTipoCambio";
            field.FieldName = "CompNalTipoCambio";
            field.FieldType = "NUMERO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 13;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            // From here on the Y coordinate is 30 instead of 25. AuxFoliosEntity reads
            // CFD_CBB_Serie through CompNalOtrTipoCambio only when CFD_CBB_NumFol is not empty
            // after trimming.
            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 30;
            field.Description = "CFD_CBB_Serie";
            field.FieldName = "CFD_CBB_Serie";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 36;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 30;
            field.Description = "CFD_CBB_NumFol";
            field.FieldName = "CFD_CBB_NumFol";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 36;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 30;
            field.Description = "CompNalOtrMontoTotal";
            field.FieldName = "CompNalOtrMontoTotal";
            field.FieldType = "NUMERO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 36;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 30;
            field.Description = "CompNalOtrRFC";
            field.FieldName = "CompNalOtrRFC";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 36;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 30;
            field.Description = "CompNalOtrMetPagoAux";
            field.FieldName = "CompNalOtrMetPagoAux";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 150;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 30;
            field.Description = "CompNalOtrMoneda";
            field.FieldName = "CompNalOtrMoneda";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 150;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            // This field is declared as TEXTO, but AuxFoliosEntity converts any non-empty value
            // with Convert.ToDecimal. A value stored here must therefore be numeric text if the
            // row is later turned into an entity.
            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 30;
            field.Description = "CompNalOtrTipoCambio";
            field.FieldName = "CompNalOtrTipoCambio";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 150;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            // NumFactExt starts the foreign group, which AuxFoliosEntity reads into CompExt only
            // when NumFactExt is not empty. This group has no RFC field and carries TaxID instead.
            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 30;
            field.Description = "NumFactExt";
            field.FieldName = "NumFactExt";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 36;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 30;
            field.Description = "TaxID";
            field.FieldName = "TaxID";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 36;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 30;
            field.Description = "CompExtMontoTotal";
            field.FieldName = "CompExtMontoTotal";
            field.FieldType = "NUMERO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 36;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 30;
            field.Description = "CompExtMetPagoAux";
            field.FieldName = "CompExtMetPagoAux";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 150;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 30;
            field.Description = "CompExtMoneda";
            field.FieldName = "CompExtMoneda";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 150;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);

            field = new CLS_Template_Fields();
            field.Coord_X = 5;
            field.Coord_Y = 30;
            field.Description = "CompExtTipoCambio";
            field.FieldName = "CompExtTipoCambio";
            field.FieldType = "TEXTO";
            field.Hide = false;
            field.isMandatory = false;
            field.Length = 150;
            field.Letter = "";
            field.Read_Only = false;
            field.SectionType = Convert.ToChar("E");
            field.TabIndex = 1;
            field.Unique = false;
            field.Width = 112;
            templateFields.Add(field);




            // Every call builds a new collection of 31 new field objects, so a caller that changes
            // the result does not affect later calls.
            return templateFields;
        }
        /// <summary>
        /// Gets the structure of the book, used to expedit the book
        /// </summary>
        /// <param name="AssemblyName">Name of the executing assembly.</param>        
        /// <returns>An object of type CLS_BookStructure.</returns>
        public LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure GetBookStructure(string AssemblyName)
        {
            // The method name is captured first so that the catch block can put it in front of the
            // error message.
            string __METHOD_NAME = System.Reflection.MethodInfo.GetCurrentMethod().Name;
            // Any failure while building the book info, the field list or the structure is
            // rethrown below with the method name added.
            try
            {
                // Book info
                LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo book = new LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo()
                {
                    Name = BookName,
                    IsForModule = true
                };
                // Template
                LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template template = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template()
                {
                    Description = BookName,
                    Fields = GetTemplateFieldCollection(),
                    Version = m_TemplateVersion,
                };

                // The caller's assembly name, the book info, a fixed description text and the
                // template are passed to CLS_BookStructure in that order.
                return new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, book, "Book par el auxiliar de folios", template);
            }
            catch (Exception exc)
            {
                // The exception is wrapped rather than rethrown. The message becomes
                // "GetBookStructure: " followed by the original message, and the original
                // exception is kept as InnerException along with its stack trace.
                throw new Exception(string.Format("{0}: {1}", __METHOD_NAME, exc.Message), exc);
            }
        }



        /// <summary>
        /// Obtiene la tabla de ayuda del auxiliar de folios del periodo
        /// </summary>
        public DataTable GetSimpleHelpTable(string Mes, int Anio)
        {
            // Passes the month and year to the data access object and returns its table as is.
            return m_AuxiliarDeFoliosDAL.GetSimpleHelpTable(Mes, Anio);
        }
        /// <summary>
        /// Takes the same inputs as GetSimpleHelpTable and sends them to the report variant in the
        /// data access layer.
        /// </summary>
        public DataTable GetSimpleHelpTable4Report(string Mes, int Anio)
        {
            return m_AuxiliarDeFoliosDAL.GetSimpleHelpTable4Report( Mes,  Anio);
        }
        /// <summary>
        /// Returns the data access layer's result for the period unchanged; this class adds no
        /// checks or error wrapping.
        /// </summary>
        public bool UpdateAuxFolNumPolDate(string Mes, int Anio)
        {
            return m_AuxiliarDeFoliosDAL.UpdateAuxFolNumPolDate(Mes, Anio);
        }
        /// <summary>
        /// Builds the report from a table whose columns have the template field names. The header
        /// comes from the first row only, so the table needs at least one row or Rows[0] throws.
        /// Every row, the first one included, then adds one detail with up to three single-entry
        /// lists.
        /// </summary>
        public CLS_RepAux_RepAuxFol AuxFoliosEntity(DataTable Dt)
        {
            CLS_RepAux_RepAuxFol Auxfol = new CLS_RepAux_RepAuxFol();
            // This header version is "1.2", as AuxFoliosEspiritEntity sets and the template
            // defaults VersionDocumentoSAT to.
            Auxfol.Version = "1.2";
            // Header text values are trimmed. A DBNull cell becomes an empty string through
            // ToString.
            Auxfol.RFC = Dt.Rows[0]["RFCcontribuyente"].ToString().Trim();
            Auxfol.Mes = Dt.Rows[0]["MesPeriodo"].ToString().Trim();
            // The year falls back to 0 when the cell is empty or DBNull; for example, "2015"
            // becomes 2015.
            Auxfol.Anio = string.IsNullOrEmpty(Dt.Rows[0]["AnioPeriodo"].ToString()) ? 0 : Convert.ToInt32(Dt.Rows[0]["AnioPeriodo"]);
            Auxfol.TipoSolicitud = Dt.Rows[0]["TipoSolicitud"].ToString().Trim();
            Auxfol.NumOrden = Dt.Rows[0]["NumOrden"].ToString().Trim();
            Auxfol.NumTramite = Dt.Rows[0]["NumTramite"].ToString().Trim();
            Auxfol.Sello = Dt.Rows[0]["Sello"].ToString().Trim();
            Auxfol.noCertificado = Dt.Rows[0]["noCertificado"].ToString().Trim();
            Auxfol.Certificado = Dt.Rows[0]["Certificado"].ToString().Trim();
            // The detail list always exists, even when the loop adds nothing.
            Auxfol.DetAuxFol = new List<CLS_RepAux_DetAuxFol>();

            //Llenado de los detalles
            foreach (DataRow item in Dt.Rows)
            {
                // Each row gets its own detail, and rows that share NumUnIdenPol are not merged.
                // AuxFoliosEspiritEntity, by contrast, merges rows by numero_poliza.
                CLS_RepAux_DetAuxFol detAux=new CLS_RepAux_DetAuxFol();
                detAux.NumUnIdenPol = item["NumUnIdenPol"].ToString().Trim();
                // There is no empty check here, so the Fecha cell must convert to a date. The
                // amount cells below fall back to 0 instead.
                detAux.Fecha = Convert.ToDateTime(item["Fecha"]);

                // CompNal is created only for a row with a UUID; otherwise the detail's CompNal
                // stays null rather than becoming an empty list. This test does not trim, so a
                // cell holding only spaces still creates an entry, with an empty UUID after
                // trimming.
                if (!string.IsNullOrEmpty(item["UUID_CFDI"].ToString()))
                {
                    // The detail was created new for this row, so CompNal is always null at this
                    // point and ends up with exactly one entry.
                    if (detAux.CompNal == null)
                    {
                        detAux.CompNal = new List<CLS_RepAux_CompNal>();
                    }
                    CLS_RepAux_CompNal compNal = new CLS_RepAux_CompNal();
                    // The same trimmed number goes into compNal.NumPoliza as well as into the
                    // detail's NumUnIdenPol.
                    compNal.NumPoliza = item["NumUnIdenPol"].ToString().Trim();
                    compNal.UUID_CFDI = item["UUID_CFDI"].ToString().Trim();
                    // An amount is 0 when the cell is empty. Otherwise Convert.ToDecimal converts
                    // the cell, so a value of 1160.00 stays 1160.00.
                    compNal.MontoTotal = string.IsNullOrEmpty(item["CompNalMontoTotal"].ToString()) ? 0m : Convert.ToDecimal(item["CompNalMontoTotal"]);
                    compNal.RFC = item["CompNalRFC"].ToString().Trim();
                    compNal.MetPagoAux = item["CompNalMetPagoAux"].ToString().Trim();
                    compNal.Moneda = item["CompNalMoneda"].ToString().Trim();
                    compNal.TipCambio = string.IsNullOrEmpty(item["CompNalTipoCambio"].ToString()) ? 0m : Convert.ToDecimal(item["CompNalTipoCambio"]);
                    detAux.CompNal.Add(compNal);
                }

                //Comprobante Nacional
                if (!string.IsNullOrEmpty(item["CFD_CBB_NumFol"].ToString().Trim()))
                {
                    // The test above trims CFD_CBB_NumFol, so a folio number of only spaces gives
                    // no entry, and ComprNalOtr stays null for that detail.
                    if (detAux.ComprNalOtr == null)
                    {
                        detAux.ComprNalOtr = new List<CLS_RepAux_ComprNalOtr>();
                    }
                    CLS_RepAux_ComprNalOtr comprNacOtr = new CLS_RepAux_ComprNalOtr();
                    comprNacOtr.CFD_CBB_Serie = item["CFD_CBB_Serie"].ToString().Trim();
                    comprNacOtr.CFD_CBB_NumFol = item["CFD_CBB_NumFol"].ToString().Trim();
                    // Uses the same 0 fallback as the CompNal amounts. The exchange-rate check on
                    // TipCamb trims the cell before testing whether it is empty.
                    comprNacOtr.MontoTotal = string.IsNullOrEmpty(item["CompNalOtrMontoTotal"].ToString()) ? 0m : Convert.ToDecimal(item["CompNalOtrMontoTotal"]);
                    comprNacOtr.RFC = item["CompNalOtrRFC"].ToString().Trim();
                    comprNacOtr.MetPagoAux = item["CompNalOtrMetPagoAux"].ToString().Trim();
                    comprNacOtr.Moneda = item["CompNalOtrMoneda"].ToString().Trim();
                    comprNacOtr.TipCamb = string.IsNullOrEmpty(item["CompNalOtrTipoCambio"].ToString().Trim()) ? 0m : Convert.ToDecimal(item["CompNalOtrTipoCambio"]);
                    detAux.ComprNalOtr.Add(comprNacOtr);
                }

                //Comprobante Extrangero
                if (!string.IsNullOrEmpty(item["NumFactExt"].ToString()))
                {
                    // CompExt is created only when NumFactExt is not empty. Like the other two
                    // groups, it holds at most one entry per row.
                    if (detAux.CompExt == null)
                    {
                        detAux.CompExt = new List<CLS_RepAux_CompExt>();
                    }
                    CLS_RepAux_CompExt compExt = new CLS_RepAux_CompExt();
                    compExt.NumFactExt = item["NumFactExt"].ToString().Trim();
                    compExt.TaxID = item["TaxID"].ToString().Trim();
                    compExt.MontoTotal = string.IsNullOrEmpty(item["CompExtMontoTotal"].ToString().Trim()) ? 0m : Convert.ToDecimal(item["CompExtMontoTotal"]);
                    compExt.MetPagoAux = item["CompExtMetPagoAux"].ToString().Trim();
                    compExt.Moneda = item["CompExtMoneda"].ToString().Trim();
                    // The template declares CompExtTipoCambio as TEXTO, yet any non-empty value
                    // must be numeric text for Convert.ToDecimal.
                    compExt.TipCamb = string.IsNullOrEmpty(item["CompExtTipoCambio"].ToString().Trim()) ? 0m : Convert.ToDecimal(item["CompExtTipoCambio"]);
                    detAux.CompExt.Add(compExt);
                }

                // The detail is added whether or not any of the three groups matched. A row with
                // only a number and a date still gives a detail, with all three lists null.
                Auxfol.DetAuxFol.Add(detAux);
            }

            return Auxfol;
        }
        /// <summary>
        /// Builds the header from caller values and the details from rows returned by
        /// GetAuxFoliosEspirit, keeping one detail per distinct numero_poliza in row order. No
        /// CompNal lists are filled here; AuxFoliosEspiritEntity_det builds those.
        /// </summary>
        public CLS_RepAux_RepAuxFol AuxFoliosEspiritEntity(DataTable Dt,string RFCcliente,string NumOrden,string NumTramite,string TipoSolicitud,string mes,int anio)
        {
            // Header values are used as given, without trimming, whereas AuxFoliosEntity trims
            // each value it reads from the table.
            CLS_RepAux_RepAuxFol Auxfol = new CLS_RepAux_RepAuxFol();
            Auxfol.Version = "1.2";
            Auxfol.RFC = RFCcliente;
            Auxfol.Mes = mes;
            Auxfol.Anio = anio;
            Auxfol.TipoSolicitud = TipoSolicitud;
            Auxfol.NumOrden = NumOrden;
            Auxfol.NumTramite = NumTramite;
            // Sello, noCertificado and Certificado are set to empty strings, whereas
            // AuxFoliosEntity copies them from the first row.
            Auxfol.Sello = "";
            Auxfol.noCertificado = "";
            Auxfol.Certificado = "";
            Auxfol.DetAuxFol = new List<CLS_RepAux_DetAuxFol>();

            //Llenado de los detalles
            bool agregado = false;
            // Each row is compared with every detail added so far. For numero_poliza values 101,
            // 101 and 102, the second row matches and is skipped, so two details result.
            foreach (DataRow item in Dt.Rows)
            {
                // A new detail is created for every row but added only when its number is not
                // already present.
                CLS_RepAux_DetAuxFol detAux=new CLS_RepAux_DetAuxFol();

                if (Auxfol.DetAuxFol != null)
                {
                    // The first row has nothing to compare against, so the else branch adds it
                    // directly.
                    if (Auxfol.DetAuxFol.Count > 0)
                    {
                        foreach (CLS_RepAux_DetAuxFol Det in Auxfol.DetAuxFol)
                        {
                            // Both sides are trimmed, so "101 " and "101" count as the same
                            // number. The loop stops at the first match; when nothing matches,
                            // agregado is false from the last comparison.
                            if (item["numero_poliza"].ToString().Trim() == Det.NumUnIdenPol.ToString().Trim())
                            {
                                agregado = true;
                                break;
                            }
                            else
                                agregado = false;
                        }

                        if (!agregado)
                        {
                            // A blank numero_poliza is stored as "0".
                            detAux.NumUnIdenPol = !string.IsNullOrEmpty(item["numero_poliza"].ToString().Trim()) ? item["numero_poliza"].ToString().Trim() : "0";
                            // An empty fecha_poliza falls back to today. The date is written with
                            // ToShortDateString and read back by Convert.ToDateTime in the same
                            // current culture, so the result is today at midnight.
                            detAux.Fecha = Convert.ToDateTime(string.IsNullOrEmpty(item["fecha_poliza"].ToString()) ? DateTime.Now.ToShortDateString() : item["fecha_poliza"]);
                            Auxfol.DetAuxFol.Add(detAux);
                        }
                    }
                    else
                    {
                        // Fills the detail the same way as the no-match branch, for the first row.
                        detAux.NumUnIdenPol = !string.IsNullOrEmpty(item["numero_poliza"].ToString().Trim()) ? item["numero_poliza"].ToString().Trim() : "0";
                        detAux.Fecha = Convert.ToDateTime(string.IsNullOrEmpty(item["fecha_poliza"].ToString()) ? DateTime.Now.ToShortDateString() : item["fecha_poliza"]);
                        Auxfol.DetAuxFol.Add(detAux);
                    }
                }
            }

            return Auxfol;
        }
        /// <summary>
        /// Collects into a single detail one CompNal entry for each row with a non-empty
        /// folio_uuid, whatever numero_poliza the row carries. The detail's own number and date are
        /// not set. Each entry's NumPoliza holds its row's numero_poliza, with the same "0"
        /// fallback that AuxFoliosEspiritEntity uses for NumUnIdenPol.
        /// </summary>
        public CLS_RepAux_DetAuxFol AuxFoliosEspiritEntity_det(DataTable Dt)
        {
            CLS_RepAux_RepAuxFol Auxfol = new CLS_RepAux_RepAuxFol();
            CLS_RepAux_DetAuxFol detAux=new CLS_RepAux_DetAuxFol();

            // CompNal is created before the loop, so it is an empty list, not null, when no row
            // has a UUID.
            detAux.CompNal = new List<CLS_RepAux_CompNal>();

            //Llenado de los detalles
            foreach (DataRow item in Dt.Rows)
            {
                if (!string.IsNullOrEmpty(item["folio_uuid"].ToString()))
                {
                    CLS_RepAux_CompNal compNal = new CLS_RepAux_CompNal();
                    compNal.UUID_CFDI = item["folio_uuid"].ToString().Trim();
                    // subtotal becomes the total amount, or 0 when empty. Payment method and
                    // currency stay empty, and the exchange rate is 0.
                    compNal.MontoTotal = string.IsNullOrEmpty(item["subtotal"].ToString()) ? 0m : Convert.ToDecimal(item["subtotal"]);
                    // RFCTrabajador is the alias the query in GetAuxFoliosEspirit gives to the RFC
                    // column of the joined table. It is empty when the outer join finds no match,
                    // because the DBNull becomes an empty string.
                    compNal.RFC = item["RFCTrabajador"].ToString().Trim();
                    compNal.MetPagoAux = "";
                    compNal.Moneda = "";
                    compNal.TipCambio = 0m;
                    compNal.NumPoliza = !string.IsNullOrEmpty(item["numero_poliza"].ToString().Trim()) ? item["numero_poliza"].ToString().Trim() : "0";
                    detAux.CompNal.Add(compNal);
                }
            }
            // Only the detail is returned, and its CompNal list holds one entry for every row with
            // a UUID.
            return detAux;
        }
        /// <summary>
        /// Obtiene el auxiliar electronico de la contabilidad de Espirit 
        /// </summary>
        /// <param name="mes">Mes contable, en numero.</param>
        /// <param name="anio">Ejercicio.</param>
        /// <returns>Folios de los periodos cerrados de la empresa.</returns>
        public DataTable GetAuxFoliosEspirit(string mes, int anio,string rfc, int IdProyectoEspirit)
        {
            // Any failure, including one in the license service calls, is rethrown with the class
            // and method name in front of the message.
            try
            {
                // A null RFC becomes an empty string. Each single quote is doubled so that the
                // value stays inside the SQL string literal it is placed in.
                string rfcSeguro = (rfc ?? string.Empty).Replace("'", "''");
                // The query joins folios to workers and to their RFC rows. It keeps only folios
                // whose period key appears in a subquery of periods marked CERRADO for the company
                // with this RFC, in year anio and in the month named by the CASE. A folio with an
                // empty folio_uuid makes the subquery return no rows, so that folio is left out.
                int mesNumero;
                // The result of TryParse is not checked. Text that is not a number, or a number
                // outside 1 to 12, matches no WHEN arm, so the CASE yields NULL and no period
                // matches. For "03", mesNumero is 3 and the CASE gives 'MARZO'.
                int.TryParse(mes, out mesNumero);
                // Folios of the closed periods of the company
                string sqlService = "select Folios.CLAVE_PERIODO," +
                                                   "Folios.numero_poliza," +
                                                   "Folios.Fecha_Aplicacion," +
                                                   "Folios.fecha_poliza," +
                                                   "Folios.folio_uuid," +
                                                   "Folios.subtotal," +
                                                   "RFCs.txt123 as RFCTrabajador " +
                                                   "from " +
                                                   "dbFolioUUID Folios " +
                                                   "left outer join dbenc77 Trabajadores on (Folios.CLAVE_TRABAJADOR = rtrim(Trabajadores.cve107)) " +
                                                   "left outer join dbenc73 RFCs on (RFCs.num_doc = Trabajadores.num75) " +
                                                   "where CLAVE_PERIODO in " +
                                                   "(" +
                                                   "select Periodos.cve64 " +
                                                   "from " +
                                                   "dbdet46 Periodos " +
                                                   "left outer join dbenc46 PeriodosEnc on (PeriodosEnc.num_doc = Periodos.num_doc) " +
                                                   "left outer join dbenc102 Empresas on (PeriodosEnc.clave_empresa = Empresas.cve153) " +
                                                   "left outer join dbenc45 Parametros on (Periodos.num49 = Parametros.num_doc) " +
                                                   "where " +
                                                   "PeriodosEnc.num_doc > 0  and " +
                                                   "rtrim(Periodos.txt388) = 'CERRADO' and " +
                                                   "rtrim(Empresas.txt205) = '" + rfcSeguro + "' and " +
                                                   "Folios.folio_uuid <>'' and " +
                                                   "Periodos.ejercicio = " + anio + " and " +
                                                   "Parametros.mes_contable = " +
                                                   "CASE (" + mesNumero + ") " +
                                                   "WHEN 01 THEN 'ENERO' " +
                                                   "WHEN 02 THEN 'FEBRERO' " +
                                                   "WHEN 03 THEN 'MARZO' " +
                                                   "WHEN 04 THEN 'ABRIL' " +
                                                   "WHEN 05 THEN 'MAYO' " +
                                                   "WHEN 06 THEN 'JUNIO' " +
                                                   "WHEN 07 THEN 'JULIO' " +
                                                   "WHEN 08 THEN 'AGOSTO' " +
                                                   "WHEN 09 THEN 'SEPTIEMBRE' " +
                                                   "WHEN 10 THEN 'OCTUBRE' " +
                                                   "WHEN 11 THEN 'NOVIEMBRE' " +
                                                   "WHEN 12 THEN 'DICIEMBRE' " +
                                                   "END" +
                                                   ")";
                // The connection string comes from the project that the license service returns
                // for IdProyectoEspirit, not from this class's ConnectionString.
                CLS_Project prjParametros = new CLS_Project();
                CLS_LicenseServiceProxy prxServiceProxy = new CLS_LicenseServiceProxy();

                // The license service is activated before the project lookup.
                prxServiceProxy.LicenseServiceActive();
                CLS_ProjectInfo prjInfo = prxServiceProxy.GetProject(IdProyectoEspirit);
                // The project's SystemConnectionString names the database the query runs on.
                string connectionString = prjParametros.GetConnectionStringsObject(prjInfo).SystemConnectionString;
                // The columns returned include numero_poliza, fecha_poliza, folio_uuid, subtotal
                // and RFCTrabajador, which are the ones AuxFoliosEspiritEntity and
                // AuxFoliosEspiritEntity_det read.
                return SqlHelper.ExecuteDatatable(sqlService, connectionString);
            }
            catch (Exception exc)
            {
                // The original exception is kept as InnerException.
                throw new Exception(string.Format("CLS_AuxiliarDeFoliosBAL.GetAuxFoliosEspirit: {0}", exc.Message), exc);
            }
        }
        #endregion
    }
}

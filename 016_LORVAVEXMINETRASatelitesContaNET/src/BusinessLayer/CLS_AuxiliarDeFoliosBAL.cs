/*
 * Describes a folio auxiliary report in two ways and fills it from tabular data. One part is a
 * fixed list of template fields, wrapped into a book structure. The other part maps DataTables
 * onto the report entity and its per-policy details. AuxFoliosEntity reads a table whose columns
 * are exactly those template field names, so the template and the mapper must change together. The
 * Espirit methods work as a pair with GetAuxFoliosEspirit: its query yields numero_poliza,
 * fecha_poliza, folio_uuid, subtotal and RFCTrabajador, which AuxFoliosEspiritEntity and
 * AuxFoliosEspiritEntity_det then read. The help-table and update calls pass straight through to
 * the data-access object created in the constructor.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer;
using LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer;
using LORVAVEX.PROCNASA.DataAccess;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer
{
    /// <summary>
    /// Holds no state besides the data-access object, so every method except the pass-throughs
    /// works only on its arguments and constants.
    /// </summary>
    public class CLS_AuxiliarDeFoliosBAL
    {
        #region Members

        /// <summary>
        /// Used both as the book's name and as the template's description in GetBookStructure.
        /// </summary>
        public const string BookName = "ContaNET_AuxFolios";
        /// <summary>
        /// Sent as the template version with every structure built by GetBookStructure.
        /// </summary>
        private const string m_TemplateVersion = "4.1.7.1";
        /// <summary>
        /// Created once per instance in the constructor; the three help and update methods and
        /// ConnectionString all go through this single object.
        /// </summary>
        private CLS_AuxiliarDeFoliosDAL m_AuxiliarDeFoliosDAL;

        /// <summary>
        /// Reads and writes the data-access object's property directly, so the class keeps no copy
        /// of its own. GetAuxFoliosEspirit does not use this value; it takes its connection from
        /// the licensed project instead.
        /// </summary>
        public string ConnectionString
        {
            get { return m_AuxiliarDeFoliosDAL.ConnectionString; }
            set { m_AuxiliarDeFoliosDAL.ConnectionString = value; }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Creating the data-access object here ensures ConnectionString never reaches a null
        /// field, even when it is set before any other call.
        /// </summary>
        public CLS_AuxiliarDeFoliosBAL()
        {
            m_AuxiliarDeFoliosDAL = new CLS_AuxiliarDeFoliosDAL();
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Builds a new collection on each call, so callers may change the result freely. Each
        /// entry's FieldName is also a column name that AuxFoliosEntity reads, so renaming one
        /// field means renaming the matching lookup there too. Every field uses SectionType 'E',
        /// TabIndex 1 and Width 112; only VersionDocumentoSAT, NumUnIdenPol and Fecha are marked
        /// mandatory.
        /// </summary>
        public CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection GetTemplateFieldCollection()
        {
            CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection result = new CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection();

            // This field defaults to "1.2", and AuxFoliosEntity always writes Version "1.2".
            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "VersionDocumentoSAT",
                FieldName = "VersionDocumentoSAT",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = true,
                Length = 50,
                Letter = "",
                DefaultValue = "1.2",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            // Header fields, from here through Certificado, are read by AuxFoliosEntity from the
            // first row of its table only.
            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "RFCcontribuyente",
                FieldName = "RFCcontribuyente",
                FieldType = "TEXTO",
                Hide = false,
                Length = 50,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "MesPeriodo",
                FieldName = "MesPeriodo",
                FieldType = "TEXTO",
                Hide = false,
                Length = 50,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            // Declared NUMERO; AuxFoliosEntity turns an empty value into 0 and passes anything
            // else to Convert.ToInt32.
            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "AnioPeriodo",
                FieldName = "AnioPeriodo",
                FieldType = "NUMERO",
                Hide = false,
                Length = 50,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "TipoSolicitud",
                FieldName = "TipoSolicitud",
                FieldType = "TEXTO",
                Hide = false,
                Length = 50,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "NumOrden",
                FieldName = "NumOrden",
                FieldType = "TEXTO",
                Hide = false,
                Length = 50,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "NumTramite",
                FieldName = "NumTramite",
                FieldType = "TEXTO",
                Hide = false,
                Length = 50,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            // Sello, noCertificado and Certificado allow 4000 characters, far more than the 50
            // given to the other header fields.
            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "Sello",
                FieldName = "Sello",
                FieldType = "TEXTO",
                Hide = false,
                Length = 4000,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "noCertificado",
                FieldName = "noCertificado",
                FieldType = "TEXTO",
                Hide = false,
                Length = 4000,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "Certificado",
                FieldName = "Certificado",
                FieldType = "TEXTO",
                Hide = false,
                Length = 4000,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            // The policy number is the key that AuxFoliosEntity groups rows by, so each distinct
            // value becomes one detail in the report.
            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "NumUnIdenPol",
                FieldName = "NumUnIdenPol",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = true,
                Length = 50,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            // AuxFoliosEntity converts this value with Convert.ToDateTime and has no fallback, so
            // every row needs a date it can parse.
            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "Fecha",
                FieldName = "Fecha",
                FieldType = "FECHA",
                Hide = false,
                isMandatory = true,
                Length = 50,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            // A non-blank value here marks a row as a national voucher; Length 36 fits a
            // hyphenated UUID.
            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "UUID_CFDI",
                FieldName = "UUID_CFDI",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 36,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "CompNalMontoTotal",
                FieldName = "CompNalMontoTotal",
                FieldType = "NUMERO",
                Hide = false,
                isMandatory = false,
                Length = 13,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "CompNalRFC",
                FieldName = "CompNalRFC",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 13,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "CompNalMetPagoAux",
                FieldName = "CompNalMetPagoAux",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 150,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "CompNalMoneda",
                FieldName = "CompNalMoneda",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 130,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 25,
                Description = "CompNalTipoCambio",
                FieldName = "CompNalTipoCambio",
                FieldType = "NUMERO",
                Hide = false,
                isMandatory = false,
                Length = 13,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            // Fields from here on sit at Coord_Y 30 instead of 25. They cover the other national
            // vouchers (keyed by CFD_CBB_NumFol) and the foreign ones (keyed by NumFactExt).
            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 30,
                Description = "CFD_CBB_Serie",
                FieldName = "CFD_CBB_Serie",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 36,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 30,
                Description = "CFD_CBB_NumFol",
                FieldName = "CFD_CBB_NumFol",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 36,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 30,
                Description = "CompNalOtrMontoTotal",
                FieldName = "CompNalOtrMontoTotal",
                FieldType = "NUMERO",
                Hide = false,
                isMandatory = false,
                Length = 36,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 30,
                Description = "CompNalOtrRFC",
                FieldName = "CompNalOtrRFC",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 36,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 30,
                Description = "CompNalOtrMetPagoAux",
                FieldName = "CompNalOtrMetPagoAux",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 150,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 30,
                Description = "CompNalOtrMoneda",
                FieldName = "CompNalOtrMoneda",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 150,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            // Although declared TEXTO, AuxFoliosEntity parses this value as a decimal, so stored
            // text must be numeric or blank.
            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 30,
                Description = "CompNalOtrTipoCambio",
                FieldName = "CompNalOtrTipoCambio",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 150,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 30,
                Description = "NumFactExt",
                FieldName = "NumFactExt",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 36,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 30,
                Description = "TaxID",
                FieldName = "TaxID",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 36,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 30,
                Description = "CompExtMontoTotal",
                FieldName = "CompExtMontoTotal",
                FieldType = "NUMERO",
                Hide = false,
                isMandatory = false,
                Length = 36,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 30,
                Description = "CompExtMetPagoAux",
                FieldName = "CompExtMetPagoAux",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 150,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 30,
                Description = "CompExtMoneda",
                FieldName = "CompExtMoneda",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 150,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            // Also TEXTO but read as a decimal; a trimmed empty value becomes 0.
            result.Add(new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            {
                Coord_X = 5,
                Coord_Y = 30,
                Description = "CompExtTipoCambio",
                FieldName = "CompExtTipoCambio",
                FieldType = "TEXTO",
                Hide = false,
                isMandatory = false,
                Length = 150,
                Letter = "",
                Read_Only = false,
                SectionType = Convert.ToChar("E"),
                TabIndex = 1,
                Unique = false,
                Width = 112
            });

            // Entries keep the order in which they were added above.
            return result;
        }

        /// <summary>
        /// AssemblyName is only passed on to the CLS_BookStructure constructor. Any failure is
        /// rethrown with a "GetBookStructure:" prefix, and the original exception is kept as the
        /// inner exception.
        /// </summary>
        public CLS_BookStructure GetBookStructure(string AssemblyName)
        {
            try
            {
                // Both objects are built fresh on each call, so callers never share book info or
                // template instances.
                CLS_BookInfo W_BookInfo = new CLS_BookInfo();
                CLS_Template W_Template = new CLS_Template();

                W_BookInfo.Name = BookName;
                W_BookInfo.IsForModule = true;

                W_Template.Description = BookName;
                // Calls the field builder again, so each structure carries its own field
                // collection.
                W_Template.Fields = GetTemplateFieldCollection();
                W_Template.Version = m_TemplateVersion;


                // The third argument is a fixed human-readable description of the book.
                return new CLS_BookStructure(AssemblyName, W_BookInfo, "Book par el auxiliar de folios", W_Template);
            }
            catch (Exception ex)
            {
                // Wrapping keeps the original stack in InnerException while putting the method
                // name in the message.
                throw new Exception(string.Format("GetBookStructure: {0}", ex.Message), ex);
            }
        }

        /// <summary>
        /// Pass-through to the data-access object; Mes is a string and Anio an int, with no checks
        /// at this layer.
        /// </summary>
        public DataTable GetSimpleHelpTable(string Mes, int Anio)
        {
            return m_AuxiliarDeFoliosDAL.GetSimpleHelpTable(Mes, Anio);
        }

        /// <summary>
        /// Same arguments as GetSimpleHelpTable, but calls the data-access method meant for the
        /// report.
        /// </summary>
        public DataTable GetSimpleHelpTable4Report(string Mes, int Anio)
        {
            return m_AuxiliarDeFoliosDAL.GetSimpleHelpTable4Report(Mes, Anio);
        }

        /// <summary>
        /// Returns whatever boolean the data-access object reports, with no checks at this layer.
        /// </summary>
        public bool UpdateAuxFolNumPolDate(string Mes, int Anio)
        {
            return m_AuxiliarDeFoliosDAL.UpdateAuxFolNumPolDate(Mes, Anio);
        }

        /// <summary>
        /// Dt must have at least one row, because header values come from Dt.Rows[0] and an empty
        /// table throws there. Details come from grouping all rows by NumUnIdenPol. For each
        /// policy, three separate queries pick national, other-national and foreign vouchers. Each
        /// query keeps only the first row per distinct key within that policy.
        /// </summary>
        public CLS_RepAux_RepAuxFol AuxFoliosEntity(DataTable Dt)
        {
            // Version is fixed here no matter what VersionDocumentoSAT holds in the table.
            CLS_RepAux_RepAuxFol rep = new CLS_RepAux_RepAuxFol();
            rep.Version = "1.2";
            rep.RFC = Dt.Rows[0]["RFCcontribuyente"].ToString().Trim();
            rep.Mes = Dt.Rows[0]["MesPeriodo"].ToString().Trim();
            // DBNull gives an empty string through ToString, so a missing year becomes 0 instead
            // of throwing.
            rep.Anio = string.IsNullOrEmpty(Dt.Rows[0]["AnioPeriodo"].ToString()) ? 0 : Convert.ToInt32(Dt.Rows[0]["AnioPeriodo"]);
            rep.TipoSolicitud = Dt.Rows[0]["TipoSolicitud"].ToString().Trim();
            rep.NumOrden = Dt.Rows[0]["NumOrden"].ToString().Trim();
            rep.NumTramite = Dt.Rows[0]["NumTramite"].ToString().Trim();
            rep.Sello = Dt.Rows[0]["Sello"].ToString().Trim();
            rep.noCertificado = Dt.Rows[0]["noCertificado"].ToString().Trim();
            rep.Certificado = Dt.Rows[0]["Certificado"].ToString().Trim();

            // Replaced with a new list on each call, so details from earlier calls never carry
            // over.
            rep.DetAuxFol = new List<CLS_RepAux_DetAuxFol>();
            // Grouping by the raw NumUnIdenPol and taking each group's first row gives one detail
            // per distinct policy. Example: rows for policies P1, P2 and P1 yield two details, P1
            // then P2, in order of first appearance. CopyToDataTable needs at least one row, which
            // the Rows[0] reads above already require.
            foreach (DataRow Row in Dt.AsEnumerable().GroupBy(fila => fila.Field<string>("NumUnIdenPol"))
                    .Select(grupo => grupo.First()).CopyToDataTable().Rows)
            {
                CLS_RepAux_DetAuxFol det = new CLS_RepAux_DetAuxFol();
                det.NumUnIdenPol = Row["NumUnIdenPol"].ToString().Trim();
                // Only the first row of each policy supplies its date; later rows for the same
                // policy may hold other dates, and those are ignored.
                det.Fecha = Convert.ToDateTime(Row["Fecha"]);

                // Keeps rows of the current policy that have a non-blank UUID_CFDI, then one row
                // per distinct UUID. Example: UUIDs A, A, B under policy P1 give two vouchers, A
                // and B, each read from its first row. The query is deferred, so it runs once for
                // Any and again for the foreach.
                var Result01 = from Rows in Dt.AsEnumerable()
                               where !string.IsNullOrWhiteSpace(Rows.Field<string>("UUID_CFDI"))
                               && Rows.Field<string>("NumUnIdenPol") == Row["NumUnIdenPol"].ToString().Trim()
                               group Rows by Rows.Field<string>("UUID_CFDI")
                               into UUID
                               select UUID
                               .FirstOrDefault();

                // The list is created only when at least one voucher matches, so a policy without
                // national vouchers leaves CompNal as the detail object initially has it.
                if (Result01.Any())
                {
                    if (det.CompNal == null)
                        det.CompNal = new List<CLS_RepAux_CompNal>();

                    // Each element is the first row of one UUID group, so all amount and currency
                    // columns come from that row.
                    foreach (DataRow CompNal in Result01)
                    {
                        CLS_RepAux_CompNal compN = new CLS_RepAux_CompNal();
                        compN.NumPoliza = CompNal["NumUnIdenPol"].ToString().Trim();
                        compN.UUID_CFDI = CompNal["UUID_CFDI"].ToString().Trim();
                        // Only an empty or DBNull value maps to 0m; any other text goes to
                        // Convert.ToDecimal under the current culture.
                        compN.MontoTotal = string.IsNullOrEmpty(CompNal["CompNalMontoTotal"].ToString()) ? 0m : Convert.ToDecimal(CompNal["CompNalMontoTotal"]);
                        compN.RFC = CompNal["CompNalRFC"].ToString().Trim();
                        compN.MetPagoAux = CompNal["CompNalMetPagoAux"].ToString().Trim();
                        compN.Moneda = CompNal["CompNalMoneda"].ToString().Trim();
                        compN.TipCambio = string.IsNullOrEmpty(CompNal["CompNalTipoCambio"].ToString()) ? 0m : Convert.ToDecimal(CompNal["CompNalTipoCambio"]);

                        det.CompNal.Add(compN);
                    }
                }

                // Same pattern as the UUID query, keyed by CFD_CBB_NumFol. Serie is not part of
                // the key, so two rows with the same folio number but different series collapse
                // into one.
                var Result02 = from Rows in Dt.AsEnumerable()
                               where !string.IsNullOrWhiteSpace(Rows.Field<string>("CFD_CBB_NumFol"))
                               && Rows.Field<string>("NumUnIdenPol") == Row["NumUnIdenPol"].ToString().Trim()
                               group Rows by Rows.Field<string>("CFD_CBB_NumFol")
                                   into NumFol
                               select NumFol
                                   .FirstOrDefault();

                if (Result02.Any())
                {
                    if (det.ComprNalOtr == null)
                        det.ComprNalOtr = new List<CLS_RepAux_ComprNalOtr>();

                    foreach (DataRow CompNalotr in Result02)
                    {
                        CLS_RepAux_ComprNalOtr compNotr = new CLS_RepAux_ComprNalOtr();
                        compNotr.CFD_CBB_Serie = CompNalotr["CFD_CBB_Serie"].ToString().Trim();
                        compNotr.CFD_CBB_NumFol = CompNalotr["CFD_CBB_NumFol"].ToString().Trim();
                        compNotr.MontoTotal = string.IsNullOrEmpty(CompNalotr["CompNalOtrMontoTotal"].ToString()) ? 0m : Convert.ToDecimal(CompNalotr["CompNalOtrMontoTotal"]);
                        compNotr.RFC = CompNalotr["CompNalOtrRFC"].ToString().Trim();
                        compNotr.MetPagoAux = CompNalotr["CompNalOtrMetPagoAux"].ToString().Trim();
                        compNotr.Moneda = CompNalotr["CompNalOtrMoneda"].ToString().Trim();
                        // Unlike the national amounts, this check trims first, so a value of only
                        // spaces also maps to 0m.
                        compNotr.TipCamb = string.IsNullOrEmpty(CompNalotr["CompNalOtrTipoCambio"].ToString().Trim()) ? 0m : Convert.ToDecimal(CompNalotr["CompNalOtrTipoCambio"]);

                        det.ComprNalOtr.Add(compNotr);
                    }
                }

                // Same pattern again, keyed by NumFactExt, for foreign invoices of the current
                // policy.
                var Result03 = from Rows in Dt.AsEnumerable()
                               where !string.IsNullOrWhiteSpace(Rows.Field<string>("NumFactExt"))
                               && Rows.Field<string>("NumUnIdenPol") == Row["NumUnIdenPol"].ToString().Trim()
                               group Rows by Rows.Field<string>("NumFactExt")
                                   into NumFol
                               select NumFol
                                   .FirstOrDefault();


                if (Result03.Any())
                {
                    if (det.CompExt == null)
                        det.CompExt = new List<CLS_RepAux_CompExt>();

                    foreach (DataRow CompExt in Result03)
                    {
                        CLS_RepAux_CompExt compExt = new CLS_RepAux_CompExt();
                        compExt.NumFactExt = CompExt["NumFactExt"].ToString().Trim();
                        compExt.TaxID = CompExt["TaxID"].ToString().Trim();
                        // Trimmed before the empty check, as with the other foreign-invoice
                        // decimals.
                        compExt.MontoTotal = string.IsNullOrEmpty(CompExt["CompExtMontoTotal"].ToString().Trim()) ? 0m : Convert.ToDecimal(CompExt["CompExtMontoTotal"]);
                        compExt.MetPagoAux = CompExt["CompExtMetPagoAux"].ToString().Trim();
                        compExt.Moneda = CompExt["CompExtMoneda"].ToString().Trim();
                        compExt.TipCamb = string.IsNullOrEmpty(CompExt["CompExtTipoCambio"].ToString().Trim()) ? 0m : Convert.ToDecimal(CompExt["CompExtTipoCambio"]);

                        det.CompExt.Add(compExt);
                    }
                }

                // The detail is added even when no voucher list was filled, so every distinct
                // policy appears in the report.
                rep.DetAuxFol.Add(det);
            }

            return rep;
        }

        /// <summary>
        /// Builds the header from the arguments instead of from the table. From Dt it reads only
        /// numero_poliza and fecha_poliza, adding one detail per distinct policy number without any
        /// vouchers. Vouchers come separately from AuxFoliosEspiritEntity_det.
        /// </summary>
        public CLS_RepAux_RepAuxFol AuxFoliosEspiritEntity(DataTable Dt, string RFCcliente, string NumOrden, string NumTramite, string TipoSolicitud, string mes, int anio)
        {
            CLS_RepAux_RepAuxFol rep = new CLS_RepAux_RepAuxFol();
            rep.Version = "1.2";
            rep.RFC = RFCcliente;
            rep.Mes = mes;
            rep.Anio = anio;
            rep.TipoSolicitud = TipoSolicitud;
            rep.NumOrden = NumOrden;
            rep.NumTramite = NumTramite;
            // Seal and certificate fields are left empty, since this path has no table columns to
            // take them from.
            rep.Sello = "";
            rep.noCertificado = "";
            rep.Certificado = "";
            rep.DetAuxFol = new List<CLS_RepAux_DetAuxFol>();
            // Declared outside the row loop, but every non-empty pass of the inner scan sets it
            // again before it is read.
            bool existe = false;
            // Rows keep their order, so details appear in order of each policy's first row.
            foreach (DataRow Row in Dt.Rows)
            {
                CLS_RepAux_DetAuxFol det = new CLS_RepAux_DetAuxFol();

                // The first row always takes the else branch, because the list starts empty.
                if (rep.DetAuxFol != null && rep.DetAuxFol.Count > 0)
                {
                    foreach (CLS_RepAux_DetAuxFol DetDispo in rep.DetAuxFol)
                    {
                        // A linear scan over the details gathered so far; it stops at the first
                        // equal policy number, so duplicates are skipped. Example: rows P1, P2, P1
                        // produce details P1 and P2. The lookup compares the raw trimmed value,
                        // before the "0" substitution made below.
                        if (Row["numero_poliza"].ToString().Trim() == DetDispo.NumUnIdenPol.ToString().Trim())
                        {
                            existe = true;
                            break;
                        }
                        else
                        {
                            existe = false;
                        }
                    }
                    // Only policy numbers not yet seen create a new detail; a repeated row adds
                    // nothing, not even its date.
                    if (!existe)
                    {
                        // A blank policy number is stored as "0".
                        det.NumUnIdenPol = !string.IsNullOrEmpty(Row["numero_poliza"].ToString().Trim()) ? Row["numero_poliza"].ToString().Trim() : "0";
                        // A missing date falls back to today: DateTime.Now is formatted as a short
                        // date and parsed back with the same culture, so it becomes today at
                        // midnight.
                        det.Fecha = Convert.ToDateTime(string.IsNullOrEmpty(Row["fecha_poliza"].ToString()) ? DateTime.Now.ToShortDateString() : Row["fecha_poliza"]);
                        rep.DetAuxFol.Add(det);
                    }
                }
                else
                {
                    // Same mapping as the not-found branch, used only for the first row.
                    det.NumUnIdenPol = !string.IsNullOrEmpty(Row["numero_poliza"].ToString().Trim()) ? Row["numero_poliza"].ToString().Trim() : "0";
                    det.Fecha = Convert.ToDateTime(string.IsNullOrEmpty(Row["fecha_poliza"].ToString()) ? DateTime.Now.ToShortDateString() : Row["fecha_poliza"]);
                    rep.DetAuxFol.Add(det);
                }
            }
            return rep;
        }

        /// <summary>
        /// Returns a single detail holding a national voucher for each row with a non-blank
        /// folio_uuid, with no removal of duplicates. It does not set the detail's NumUnIdenPol or
        /// Fecha. Each voucher keeps its own policy in NumPoliza, so the caller can match vouchers
        /// to the details from AuxFoliosEspiritEntity.
        /// </summary>
        public CLS_RepAux_DetAuxFol AuxFoliosEspiritEntity_det(DataTable Dt)
        {
            CLS_RepAux_DetAuxFol det = new CLS_RepAux_DetAuxFol();

            // Created even when no row qualifies, so callers get an empty list instead of null.
            det.CompNal = new List<CLS_RepAux_CompNal>();

            foreach (DataRow Row in Dt.Rows)
            {                
                // Unlike AuxFoliosEntity, this test does not trim, so a value of only spaces still
                // creates a voucher, and its stored UUID becomes empty.
                if (!string.IsNullOrEmpty(Row["folio_uuid"].ToString()))
                {
                    CLS_RepAux_CompNal compN = new CLS_RepAux_CompNal();
                    compN.UUID_CFDI = Row["folio_uuid"].ToString().Trim();                    
                    // The subtotal column supplies the voucher amount; an empty or DBNull value
                    // becomes 0m.
                    compN.MontoTotal = string.IsNullOrEmpty(Row["subtotal"].ToString()) ? 0m : Convert.ToDecimal(Row["subtotal"]);
                    // RFCTrabajador is the alias that GetAuxFoliosEspirit gives to RFCs.txt123.
                    compN.RFC = Row["RFCTrabajador"].ToString().Trim();
                    compN.MetPagoAux = "";
                    compN.Moneda = "";
                    compN.TipCambio = 0m;
                    // Uses the same "0" fallback as AuxFoliosEspiritEntity, so vouchers and
                    // details with blank policies still share the key "0".
                    compN.NumPoliza = !string.IsNullOrEmpty(Row["numero_poliza"].ToString().Trim()) ? Row["numero_poliza"].ToString().Trim() : "0";

                    det.CompNal.Add(compN);
                }
            }
            return det;
        }

        /// <summary>
        /// Returns folio rows whose period key lies in a closed period of the company matching rfc,
        /// for year anio and the accounting month given by mes. The SQL runs against the system
        /// connection of the licensed project IdProyectoEspirit, not this class's ConnectionString.
        /// Any failure is rethrown with the class and method name prefixed.
        /// </summary>
        public DataTable GetAuxFoliosEspirit(string mes, int anio, string rfc, int IdProyectoEspirit)
        {
            try
            {
                int mesNumero;
                // When mes is not numeric, TryParse leaves mesNumero at 0. No CASE branch matches
                // 0, so the expression is NULL and the query returns no rows. "3" and "03" both
                // parse to 3, which selects 'MARZO'.
                int.TryParse(mes, out mesNumero);
                // Doubling single quotes lets the RFC sit inside the quoted SQL literal below; a
                // null rfc becomes an empty string.
                string rfcSeguro = (rfc ?? "").Replace("'", "''");

                // The selected columns are exactly those that AuxFoliosEspiritEntity and
                // AuxFoliosEspiritEntity_det read, so renaming one here breaks those mappers.
                string sql = "select Folios.CLAVE_PERIODO,Folios.numero_poliza,Folios.Fecha_Aplicacion,Folios.fecha_poliza,Folios.folio_uuid,Folios.subtotal,RFCs.txt123 as RFCTrabajador ";
                sql = sql + "from dbFolioUUID Folios ";
                // Left joins keep folios whose worker or RFC record is missing; RFCTrabajador is
                // then NULL, and AuxFoliosEspiritEntity_det reads that as an empty string.
                sql = sql + "left outer join dbenc77 Trabajadores on (Folios.CLAVE_TRABAJADOR = rtrim(Trabajadores.cve107)) ";
                sql = sql + "left outer join dbenc73 RFCs on (RFCs.num_doc = Trabajadores.num75) ";
                // The subquery gathers the qualifying period keys; the outer query keeps only
                // folios whose CLAVE_PERIODO is among them.
                sql = sql + "where CLAVE_PERIODO in ";
                sql = sql + "(";
                sql = sql + "select Periodos.cve64 ";
                sql = sql + "from dbdet46 Periodos ";
                sql = sql + "left outer join dbenc46 PeriodosEnc on (PeriodosEnc.num_doc = Periodos.num_doc) ";
                sql = sql + "left outer join dbenc102 Empresas on (PeriodosEnc.clave_empresa = Empresas.cve153) ";
                sql = sql + "left outer join dbenc45 Parametros on (Periodos.num49 = Parametros.num_doc) ";
                // Only periods whose trimmed txt388 equals 'CERRADO' qualify, and only rows with
                // num_doc above 0.
                sql = sql + "where PeriodosEnc.num_doc > 0  and rtrim(Periodos.txt388) = 'CERRADO'";
                sql = sql + "and rtrim(Empresas.txt205) = '" + rfcSeguro + "' ";
                // The folio_uuid filter refers to the outer Folios table from inside the subquery,
                // so folios with an empty or NULL UUID are left out. anio and mesNumero are
                // integers, so they are written into the SQL as plain numbers.
                sql = sql + "and Folios.folio_uuid <>'' and Periodos.ejercicio = " + anio + " and Parametros.mes_contable = CASE (" + mesNumero + ") WHEN 01 THEN 'ENERO' ";
                sql = sql + "WHEN 02 THEN 'FEBRERO' WHEN 03 THEN 'MARZO' WHEN 04 THEN 'ABRIL' WHEN 05 THEN 'MAYO' WHEN 06 THEN 'JUNIO' ";
                sql = sql + "WHEN 07 THEN 'JULIO' WHEN 08 THEN 'AGOSTO' WHEN 09 THEN 'SEPTIEMBRE' WHEN 10 THEN 'OCTUBRE' ";
                sql = sql + "WHEN 11 THEN 'NOVIEMBRE' WHEN 12 THEN 'DICIEMBRE' END)";

                // The project is fetched through the license service after LicenseServiceActive
                // has been called; the connection string comes from that project object.
                CLS_Project projectproxy = new CLS_Project();
                CLS_LicenseServiceProxy proxylic = new CLS_LicenseServiceProxy();
                proxylic.LicenseServiceActive();
                var projectEspirit = proxylic.GetProject(IdProyectoEspirit);
                var cadConexion = projectproxy.GetConnectionStringsObject(projectEspirit);
                // Returns the DataTable produced by SqlHelper for this SQL text on the project's
                // system connection.
                return SqlHelper.ExecuteDatatable(sql, cadConexion.SystemConnectionString);

            }
            catch (Exception ex)
            {
                // The original exception stays as InnerException, and the message gains the class
                // and method name.
                throw new Exception(string.Format("CLS_AuxiliarDeFoliosBAL.GetAuxFoliosEspirit: {0}", ex.Message), ex);
            }
        }

        #endregion
    }
}

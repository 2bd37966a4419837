/*
 * Builds the electronic-accounting XML documents for an account catalog, a trial balance, a
 * period's journal entries and two auxiliary reports. Each document is returned as a byte array
 * that an XmlTextWriter writes into a MemoryStream. For the catalog, balance and journal, an entry
 * point loads the certificate active today and refuses it once its expiry date is reached. It then
 * copies the certificate's serial number and data onto the entity, validates mandatory fields,
 * cleans text fields, builds a pipe-delimited original chain and stores the seal returned for that
 * chain, before the matching XML builder runs. The chain builders share the _fields list: each
 * resets it, then appends values through AddToList. The two auxiliary-report builders only
 * serialize, writing whatever seal and certificate values the caller has already placed on the
 * entity.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Xml;

using Cryptography.Components;

using LORVAVEX.MINETRA.Satelites.Dalvatix;

using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer
{
    /// <summary>
    /// The class holds only two fields: the chain-field list and one helper instance. Apart from
    /// the shared _fields list, each public method depends only on its arguments. The three signing
    /// entry points call the other methods in a fixed order. The validation, cleaning, chain and
    /// XML methods are public too, so a caller can run any one of them directly, for example to
    /// serialize an entity that already carries its seal.
    /// </summary>
    public class CLS_ContabilidadHandlerBAL
    {
        #region Fields

        /// <summary>
        /// Ordered values of the chain currently being built. Each GeneraCadena method replaces it
        /// with a new list and AddToList appends to it, so one instance builds only one chain at a
        /// time. After a call, the list still holds the values of the last chain built, until the
        /// next chain builder resets it.
        /// </summary>
        List<string> _fields;
        /// <summary>
        /// Helper instance created together with this handler. Only its EliminaCaracteresEspeciales
        /// method is used here, by the three VerificaCaracteresEspeciales methods. Each of them
        /// stores that method's return value back into the field it passed in, so whatever the
        /// helper returns becomes the value that is chained, sealed and written.
        /// </summary>
        CLS_ContabilidadHandler13BAL ContabilidadElectronica13 = new CLS_ContabilidadHandler13BAL();

        #endregion

        #region Constructor

        /// <summary>
        /// Starts with an empty list so _fields is never null, even if AddToList were reached
        /// before any chain builder ran. Every chain builder replaces the list anyway, so values
        /// from an earlier chain never leak into a new one.
        /// </summary>
        public CLS_ContabilidadHandlerBAL() {
            _fields = new List<string>();
        }

        #endregion

        #region Métodos Catálogo

        /// <summary>
        /// Signs and serializes an account catalog, and the order of the steps matters. Certificate
        /// values are set first, so they also go through cleaning. Validation runs before cleaning,
        /// on the values as received. Cleaning runs before the chain, so the seal covers the same
        /// text that is later written. The XML is built last, so it can carry Sello. If no active
        /// certificate is returned, none of these steps run and the catalog is serialized exactly
        /// as received, without Sello.
        /// </summary>
        public byte[] GeneraContabilidadElectronicaCatalogo(CLS_CatalogoEntity Catalogo)
        {
            CLS_CertificadoBAL CertificadoBAL;
            CLS_CertificadoInfo CertificadoInfo;

            // Stays null unless an active certificate is found. It is assigned in the first block
            // and used only in the block guarded by bPartiallyPopulated, so it is never used while
            // still null.
            FirebirdCryptography FirebirdCryptography = null;


            // This local has the same name as the type. DateTime.Today below still resolves to the
            // static property of the type, and the expiry comparison spells out System.DateTime to
            // make that explicit.
            DateTime DateTime;
            // Set only after a certificate has been found, restored from storage and checked as
            // not expired. It gates validation, cleaning, chain building and sealing, so all four
            // either run together or not at all.
            bool bPartiallyPopulated = false;

            try
            {
                CertificadoBAL = new CLS_CertificadoBAL();
                // Asks for the certificate active on today's date. A null result leaves the flag
                // false, so the method goes straight to serialization without signing anything.
                CertificadoInfo = CertificadoBAL.GetCertificadoActivo(DateTime.Today);

                if (CertificadoInfo != null)
                {
                    // The cryptography object is given the stored private key length before it
                    // handles the restored key file, both for the expiry lookup and for the seal.
                    FirebirdCryptography = new FirebirdCryptography { PrivateKeySize = CertificadoInfo.PrivateKeyLength };
                    // The file returned by RestoreCertificadoFileFromDb is stored on
                    // ResultKeyFile. Both GetDateOfExpiry below and the later EncryptDataSHA1 call
                    // read it, so it must be restored before either of them.
                    CertificadoInfo.ResultKeyFile = CertificadoBAL.RestoreCertificadoFileFromDb(CertificadoInfo);

                    DateTime = FirebirdCryptography.GetDateOfExpiry(CertificadoInfo.ResultKeyFile);
                    // The comparison includes equality, so a certificate that expires today is
                    // already refused. With an expiry date equal to today the condition is true,
                    // the exception below is thrown, and nothing is validated or sealed.
                    if (System.DateTime.Today >= DateTime)
                    {
                        throw new Exception("Certificado Expiro");
                    }

                    // Reached only when the certificate exists, was restored and is still valid.
                    // Every later signing step depends on this flag.
                    bPartiallyPopulated = true;
                }
                
                if (bPartiallyPopulated == true)
                {
                    // The serial number and the certificate data are copied onto the catalog
                    // before cleaning, so both also pass through EliminaCaracteresEspeciales and
                    // are then written as the noCertificado and Certificado attributes.
                    Catalogo.noCertificado = CertificadoInfo.SerialNumber;
                    Catalogo.Certificado = CertificadoInfo.Data;

                    // Throws a single exception that lists every empty mandatory field. Nothing is
                    // sealed when it throws, and the exception leaves this method through the
                    // catch below.
                    VerificarCamposMandatoriosCatalogo(Catalogo);

                    // Cleaning changes the catalog's fields in place and returns the object it
                    // received, so the assignment keeps the same instance.
                    Catalogo = VerificaCaracteresEspecialesCatalogo(Catalogo);

                    // The chain is built from the cleaned values. Any change to cleaning therefore
                    // also changes the text that gets sealed.
                    Catalogo.CadenaOriginal = GeneraCadenaCatalogo(Catalogo);
                    // Sello holds whatever EncryptDataSHA1 returns for the chain and the restored
                    // key file. Because the XML is written after this step, the Sello attribute
                    // carries this value.
                    Catalogo.Sello = FirebirdCryptography.EncryptDataSHA1(Catalogo.CadenaOriginal, CertificadoInfo.ResultKeyFile);

                }
            }
            catch (Exception ex)
            {
                // Rethrows the caught exception, so callers receive the certificate, expiry or
                // missing-field message unchanged.
                throw ex;
            }
            // Serialization sits outside the try, so it also runs for a catalog that was not
            // signed because no certificate was active.
            return GeneraXMLCatalogo(Catalogo);
        }

        /// <summary>
        /// Writes the catalog as an indented XML document. The root carries the header attributes,
        /// and there is one Ctas child per account. Attribute order follows the sequence of writes,
        /// and any text field that is null or empty is simply not written. This method neither
        /// validates nor signs; it serializes whatever the entity holds at the time of the call.
        /// </summary>
        public byte[] GeneraXMLCatalogo(CLS_CatalogoEntity Catalogo)
        {
            byte[] bytes = null;

            try
            {
                // The writer targets an in-memory stream. The bytes are complete only after Close
                // flushes the writer, which is why ToArray is called after Close.
                MemoryStream memStream = new MemoryStream();
                // Encoding.UTF8 carries a byte-order-mark preamble, which the writer emits at the
                // start of the stream. The other builders use UTF8Encoding(false), which has none,
                // so only the catalog bytes begin with that mark.
                XmlTextWriter writer = new XmlTextWriter(memStream,Encoding.UTF8);                

                // The XML declaration is written first. Formatting is set right after it and still
                // applies to every element written from then on.
                writer.WriteStartDocument();
                writer.Formatting = Formatting.Indented;
                
                // The prefix is part of the literal element name, and its namespace is declared by
                // hand in the xmlns attribute that follows. The prefix text must stay identical in
                // both places, or the element loses its namespace binding.
                writer.WriteStartElement("catalogocuentas:Catalogo");
                writer.WriteStartAttribute("xmlns:catalogocuentas");
                writer.WriteString(@"www.sat.gob.mx/esquemas/ContabilidadE/1_1/CatalogoCuentas");
                writer.WriteEndAttribute();
                // Declares the xsi prefix so that the schemaLocation attribute written next is
                // bound to the schema-instance namespace.
                writer.WriteStartAttribute("xmlns:xsi");
                writer.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                writer.WriteEndAttribute();

                // schemaLocation pairs the namespace with its XSD location, separated by a space.
                // The literal starts with a space, which Trim removes before the value is written.
                string sXsdFileLocation = " www.sat.gob.mx/esquemas/ContabilidadE/1_1/CatalogoCuentas " + @"http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/CatalogoCuentas/CatalogoCuentas_1_1.xsd";
                writer.WriteStartAttribute("xsi:schemaLocation");
                writer.WriteString(sXsdFileLocation.Trim());
                writer.WriteEndAttribute();
                                
                // Header attributes are written in this order: Version, RFC, Mes, Anio, Sello,
                // noCertificado, Certificado. Each appears only when its value is not null or
                // empty.
                if(!string.IsNullOrEmpty(Catalogo.Version))
                {
                    writer.WriteStartAttribute("Version");
                    writer.WriteString(Catalogo.Version);
                    writer.WriteEndAttribute();
                }

                if (!string.IsNullOrEmpty(Catalogo.RFC))
                {
                    writer.WriteStartAttribute("RFC");
                    writer.WriteString(Catalogo.RFC);
                    writer.WriteEndAttribute();
                }

                // Mes is written exactly as stored. It is not cleaned earlier, so its text reaches
                // the document unchanged.
                if (!string.IsNullOrEmpty(Catalogo.Mes))
                {
                    writer.WriteStartAttribute("Mes");
                    writer.WriteValue(Catalogo.Mes);
                    writer.WriteEndAttribute();
                }

                // The year is written under the attribute name Anio, although the property is
                // called Ano. The test looks at its text form, so any value with text is written,
                // zero included.
                if (!string.IsNullOrEmpty(Catalogo.Ano.ToString()))
                {
                    writer.WriteStartAttribute("Anio");
                    writer.WriteValue(Catalogo.Ano);
                    writer.WriteEndAttribute();
                }

                // For a catalog that was not signed, Sello is empty or null, and then no Sello
                // attribute is written at all.
                if (!string.IsNullOrEmpty(Catalogo.Sello))
                {
                    writer.WriteStartAttribute("Sello");
                    writer.WriteValue(Catalogo.Sello);
                    writer.WriteEndAttribute();
                }

                // noCertificado and Certificado come from the active certificate when the entry
                // point signed the catalog. Otherwise they are whatever the caller set on the
                // entity.
                if (!string.IsNullOrEmpty(Catalogo.noCertificado))
                {
                    writer.WriteStartAttribute("noCertificado");
                    writer.WriteValue(Catalogo.noCertificado);
                    writer.WriteEndAttribute();
                }

                if (!string.IsNullOrEmpty(Catalogo.Certificado))
                {
                    writer.WriteStartAttribute("Certificado");
                    writer.WriteValue(Catalogo.Certificado);
                    writer.WriteEndAttribute();
                }

                #region Ctas
                // With a null or empty account list, no Ctas child is written and the root closes
                // with attributes only.
                if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                {
                    foreach (var item in Catalogo.Ctas)
                    {
                     
                        // Each account becomes its own Ctas element, which is closed at the end of
                        // the iteration. Its attributes follow the order CodAgrup, NumCta, Desc,
                        // SubCtaDe, Nivel, Natur, the same order the chain builder uses for
                        // accounts.
                        writer.WriteStartElement("catalogocuentas:Ctas");

                        if (!string.IsNullOrEmpty(item.CodAgrup))
                        {
                            writer.WriteStartAttribute("CodAgrup");
                            writer.WriteString(item.CodAgrup);
                            writer.WriteEndAttribute();
                        }


                        if (!string.IsNullOrEmpty(item.NumCta))
                        {
                            writer.WriteStartAttribute("NumCta");
                            writer.WriteString(item.NumCta);
                            writer.WriteEndAttribute();
                        }

                        if (!string.IsNullOrEmpty(item.Desc))
                        {
                            writer.WriteStartAttribute("Desc");
                            writer.WriteString(item.Desc);
                            writer.WriteEndAttribute();
                        }

                        if (!string.IsNullOrEmpty(item.SubCtaDe))
                        {
                            writer.WriteStartAttribute("SubCtaDe");
                            writer.WriteString(item.SubCtaDe);
                            writer.WriteEndAttribute();
                        }

                        // Nivel is tested through its text form and written with WriteValue, which
                        // converts the value to XML text.
                        if (!string.IsNullOrEmpty(item.Nivel.ToString()))
                        {
                            writer.WriteStartAttribute("Nivel");
                            writer.WriteValue(item.Nivel);
                            writer.WriteEndAttribute();
                        }

                        if (!string.IsNullOrEmpty(item.Natur))
                        {
                            writer.WriteStartAttribute("Natur");
                            writer.WriteString(item.Natur);
                            writer.WriteEndAttribute();
                        }


                        // Closes this account's Ctas element, so the next account starts as a
                        // sibling rather than being nested inside it.
                        writer.WriteEndElement();
                    }
                }
                #endregion                
                
                // Closes the root element. Close then finishes the document and flushes the writer
                // into memStream.
                writer.WriteEndElement();

                writer.Close();

                // ToArray copies everything written to the stream, whatever the current position.
                // That is why the bytes are taken only after Close has flushed.
                bytes = memStream.ToArray();
            }
            catch (Exception ex)
            {
                // Any writer failure propagates to the caller, so the method never returns a
                // partially written document.
                throw ex;
            }
            return bytes;
        }

        /// <summary>
        /// Replaces text fields with the value returned by
        /// ContabilidadElectronica13.EliminaCaracteresEspeciales and returns the same catalog.
        /// Version, noCertificado, Certificado and RFC are passed unconditionally. Account fields
        /// are passed only when not null or empty, so an empty account field stays as it was. Mes
        /// and Nivel are never touched. A null catalog is returned as null without any calls.
        /// </summary>
        public CLS_CatalogoEntity VerificaCaracteresEspecialesCatalogo(CLS_CatalogoEntity Catalogo)
        {
            if (Catalogo != null)
            {
                // The header fields are passed whatever their content, including null or empty
                // values, and the helper's return value replaces each one.
                Catalogo.Version = ContabilidadElectronica13.EliminaCaracteresEspeciales(Catalogo.Version);
                Catalogo.noCertificado = ContabilidadElectronica13.EliminaCaracteresEspeciales(Catalogo.noCertificado);
                Catalogo.Certificado = ContabilidadElectronica13.EliminaCaracteresEspeciales(Catalogo.Certificado);
                Catalogo.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(Catalogo.RFC);

                // Accounts are changed in place through the loop variable. This compiles only
                // because each element is a reference type, and no new list is created.
                if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                {
                    foreach (var item in Catalogo.Ctas)
                    {
                       
                        // Account fields are passed to the helper only when they have content, so
                        // the helper never receives an empty account field from here.
                        if(!string.IsNullOrEmpty(item.CodAgrup))
                        {
                            item.CodAgrup = ContabilidadElectronica13.EliminaCaracteresEspeciales(item.CodAgrup);
                        }
                        
                        if (!string.IsNullOrEmpty(item.NumCta))
                        {
                            item.NumCta = ContabilidadElectronica13.EliminaCaracteresEspeciales(item.NumCta);
                        }

                        if (!string.IsNullOrEmpty(item.Desc))
                        {
                            item.Desc = ContabilidadElectronica13.EliminaCaracteresEspeciales(item.Desc);
                        }

                        if (!string.IsNullOrEmpty(item.SubCtaDe))
                        {
                            item.SubCtaDe = ContabilidadElectronica13.EliminaCaracteresEspeciales(item.SubCtaDe);
                        }

                        if (!string.IsNullOrEmpty(item.Natur))
                        {
                            item.Natur = ContabilidadElectronica13.EliminaCaracteresEspeciales(item.Natur);
                        }

                    }
                }

            }
            // Returns the same reference it was given, now holding the cleaned values, or null
            // when the input was null.
            return Catalogo;
        }
        
        /// <summary>
        /// Builds the original chain that the catalog seal is computed from: Version, RFC, Mes and
        /// the year, then CodAgrup, NumCta, Desc, SubCtaDe, Nivel and Natur for each account.
        /// Values are joined with a pipe and wrapped in double pipes, and empty values are skipped
        /// instead of leaving empty slots. For example, Version 1.1, RFC R1, Mes 07, year text Y
        /// and one account with only NumCta 100, Desc Caja and Nivel 1 give
        /// ||1.1|R1|07|Y|100|Caja|1||.
        /// </summary>
        public string GeneraCadenaCatalogo(CLS_CatalogoEntity Catalogo)
        {
            string sCadenaOriginal;
            try
            {
                //specifies the order in which the fields are appended in building CadenaOriginal
                _fields = new List<string>();

                // Each value is checked here and again inside AddToList. Either check alone would
                // keep an empty value out of the chain.
                if (!string.IsNullOrEmpty(Catalogo.Version))
                {                    
                    AddToList(Catalogo.Version);
                }

                if (!string.IsNullOrEmpty(Catalogo.RFC))
                {                    
                    AddToList(Catalogo.RFC);
                }

                if (!string.IsNullOrEmpty(Catalogo.Mes))
                {
                    AddToList(Catalogo.Mes);
                }

                // The year is added through its text form. Sello, noCertificado and Certificado
                // are not part of the chain.
                if (!string.IsNullOrEmpty(Catalogo.Ano.ToString()))
                {                    
                    AddToList(Catalogo.Ano.ToString());
                }


                #region Ctas
                // A catalog without accounts still produces a chain made only of its header
                // values.
                if (Catalogo.Ctas!=null && Catalogo.Ctas.Count>0)
                {
                    foreach (var item in Catalogo.Ctas)
                    {
                        
                        // Per account, the values follow the same order as the Ctas attributes in
                        // the XML. Keeping the two orders aligned lets the chain and the written
                        // document describe the same data.
                        if (!string.IsNullOrEmpty(item.CodAgrup))
                        {
                            AddToList(item.CodAgrup);
                        }

                        if (!string.IsNullOrEmpty(item.NumCta))
                        {
                            AddToList(item.NumCta);
                        }

                        if (!string.IsNullOrEmpty(item.Desc))
                        {
                            AddToList(item.Desc);
                        }

                        if (!string.IsNullOrEmpty(item.SubCtaDe))
                        {
                            AddToList(item.SubCtaDe);
                        }

                        if (!string.IsNullOrEmpty(item.Nivel.ToString()))
                        {
                            AddToList(item.Nivel.ToString());
                        }

                        if (!string.IsNullOrEmpty(item.Natur))
                        {
                            AddToList(item.Natur);
                        }
                    }
                }
                #endregion
                // Join puts a single pipe between values, and the literals add double pipes at
                // both ends. With no values at all, the result is four pipes.
                sCadenaOriginal = "||" + String.Join("|", _fields.ToArray()) + "||";

            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Returns the chain so the entry point can store it as CadenaOriginal and seal it.
            return sCadenaOriginal;
        }

        /// <summary>
        /// Collects the names of every missing mandatory field and throws one exception listing
        /// them, instead of stopping at the first. Header and account fields count as missing only
        /// when they equal string.Empty, so a null value is not reported here. A null catalog
        /// yields the single item Catalogo, and a null or empty account list yields Ctas.
        /// </summary>
        public void VerificarCamposMandatoriosCatalogo(CLS_CatalogoEntity Catalogo)
        {
            try
            {
                // Accumulates every message before anything is thrown, so one call reports all
                // problems at once.
                List<string> missingFields = new List<string>();

                if (Catalogo != null)
                {
                    // Version, Mes, the year and RFC are required. Mes and Version are compared
                    // against string.Empty exactly, so a value made only of spaces passes.
                    if (Catalogo.Version == string.Empty)
                        missingFields.Add("Version");
                    if (Catalogo.Mes == string.Empty)
                        missingFields.Add("Mes");
                    if (Catalogo.Ano.ToString() == string.Empty)
                        missingFields.Add("Año");
                    if (Catalogo.RFC == string.Empty)
                        missingFields.Add("RFC");

                    // The account checks run only when the list has at least one item. Otherwise
                    // the single message Ctas is added.
                    if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                    {
                        foreach (var item in Catalogo.Ctas)
                        {

                            // The first account with an empty NumCta adds one general message, and
                            // break stops the scan. Later accounts, including their other fields,
                            // are not checked.
                            if (item.NumCta == string.Empty)
                            {
                                missingFields.Add("Dentro de Ctas existen algunos sin NumCta");
                                break;
                            }

                            // Per-account messages name the account by its NumCta. For example, an
                            // empty Desc on account 100 adds La Descripción de la cuenta 100.
                            if (item.CodAgrup == string.Empty)
                                missingFields.Add(string.Format("CodAgrup de la cuenta {0}", item.NumCta));

                            if (item.Desc == string.Empty)
                                missingFields.Add(string.Format("La Descripción de la cuenta {0}", item.NumCta));

                            if (item.Nivel.ToString() == string.Empty)
                                missingFields.Add(string.Format("Nivel de la cuenta {0}", item.NumCta));
                            if (item.Natur.ToString() == string.Empty)
                                missingFields.Add(string.Format("Naturaleza de la cuenta {0}", item.NumCta));
                        }

                    }
                    else missingFields.Add("Ctas");

                }
                else missingFields.Add("Catalogo");


                // All messages are joined with a comma and a space after the fixed prefix. For
                // example, an empty Version and an empty Mes produce the prefix followed by
                // Version, Mes.
                if (missingFields.Count > 0)
                {
                    string emptyFields;
                    emptyFields = "Faltan Campos mandatorios para el Catálogo de cuentas: " + String.Join(", ", missingFields.ToArray());
                    throw (new Exception(emptyFields));
                }
            }
            catch (Exception ex)
            {
                // Rethrows the caught exception, so the caller receives the message built above.
                throw ex;
            }
        }

        #endregion

        #region Métodos Balanza

        /// <summary>
        /// Runs the same sequence as the catalog entry point, applied to a trial balance: active
        /// certificate, expiry check, certificate values onto the balance, validation, cleaning,
        /// chain, seal and then XML. Without an active certificate, the balance is serialized
        /// without being validated or signed.
        /// </summary>
        public byte[] GeneraContabilidadElectronicaBalanza(CLS_BalanzaEntity Balanza)
        {
            CLS_CertificadoBAL CertificadoBAL;
            CLS_CertificadoInfo CertificadoInfo;

            // Stays null unless a certificate is found, and is used only in the block guarded by
            // the flag.
            FirebirdCryptography FirebirdCryptography = null;


            DateTime DateTime;
            bool bPartiallyPopulated = false;

            try
            {
                CertificadoBAL = new CLS_CertificadoBAL();
                // Looks up the certificate active today. A null result leaves bPartiallyPopulated
                // false and skips straight to serialization.
                CertificadoInfo = CertificadoBAL.GetCertificadoActivo(DateTime.Today);

                if (CertificadoInfo != null)
                {
                    FirebirdCryptography = new FirebirdCryptography { PrivateKeySize = CertificadoInfo.PrivateKeyLength };
                    // The restored key file is stored on ResultKeyFile, where the expiry lookup
                    // and the seal both read it.
                    CertificadoInfo.ResultKeyFile = CertificadoBAL.RestoreCertificadoFileFromDb(CertificadoInfo);

                    DateTime = FirebirdCryptography.GetDateOfExpiry(CertificadoInfo.ResultKeyFile);
                    // Because the comparison includes equality, a certificate that expires today
                    // is refused with the same message as an expired one.
                    if (System.DateTime.Today >= DateTime)
                    {
                        throw new Exception("Certificado Expiro");
                    }

                    bPartiallyPopulated = true;
                }
                
                if (bPartiallyPopulated == true)
                {
                    // noCertificado and Certificado are set before cleaning, so both pass through
                    // the helper before they are written.
                    Balanza.noCertificado = CertificadoInfo.SerialNumber;
                    Balanza.Certificado = CertificadoInfo.Data;

                    // Validation runs before cleaning. It sees the certificate values just set and
                    // the balance fields as the caller supplied them.
                    VerificarCamposMandatoriosBalanza(Balanza);

                    Balanza = VerificaCaracteresEspecialesBalanza(Balanza);

                    // The chain includes TipoEnvio and, when TipoEnvio is C, FechaModBal.
                    // GeneraCadenaBalanza sets the full order.
                    Balanza.CadenaOriginal = GeneraCadenaBalanza(Balanza);
                    // Sello is the value EncryptDataSHA1 returns for the balance chain and the
                    // restored key file.
                    Balanza.Sello = FirebirdCryptography.EncryptDataSHA1(Balanza.CadenaOriginal, CertificadoInfo.ResultKeyFile);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Runs even when nothing was signed, producing XML without a Sello attribute.
            return GeneraXMLBalanza(Balanza);
        }

        /// <summary>
        /// Writes the balance as indented XML. The root carries, in order, Version, RFC, Mes, Anio,
        /// TipoEnvio, FechaModBal, Sello, noCertificado and Certificado, followed by one Ctas child
        /// per account. Values are written as they are on the entity; nothing is validated or
        /// signed here.
        /// </summary>
        public byte[] GeneraXMLBalanza(CLS_BalanzaEntity Balanza)
        {
            byte[] bytes = null;

            try
            {
                MemoryStream memStream = new MemoryStream();
                // UTF8Encoding(false) has no byte-order mark, so the bytes begin directly with the
                // XML declaration.
                XmlTextWriter writer = new XmlTextWriter(memStream,new UTF8Encoding(false));

                writer.WriteStartDocument();
                writer.Formatting = Formatting.Indented;
                
                // BCE is a literal prefix in the element names and is declared by hand just below.
                // Changing one without the other breaks the namespace binding.
                writer.WriteStartElement("BCE:Balanza");
                writer.WriteStartAttribute("xmlns:BCE");
                writer.WriteString(@"www.sat.gob.mx/esquemas/ContabilidadE/1_1/BalanzaComprobacion");
                writer.WriteEndAttribute();

                writer.WriteStartAttribute("xmlns:xsi");
                writer.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                writer.WriteEndAttribute();

                // As in the catalog, the namespace and the XSD location are joined by a space, and
                // the leading space of the literal is trimmed away.
                string sXsdFileLocation = " www.sat.gob.mx/esquemas/ContabilidadE/1_1/BalanzaComprobacion " + @"http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/BalanzaComprobacion/BalanzaComprobacion_1_1.xsd";
                writer.WriteStartAttribute("xsi:schemaLocation");
                writer.WriteString(sXsdFileLocation.Trim());
                writer.WriteEndAttribute();
                
                if(!string.IsNullOrEmpty(Balanza.Version))
                {
                    writer.WriteStartAttribute("Version");
                    writer.WriteString(Balanza.Version);
                    writer.WriteEndAttribute();
                }

                if (!string.IsNullOrEmpty(Balanza.RFC))
                {
                    writer.WriteStartAttribute("RFC");
                    writer.WriteString(Balanza.RFC);
                    writer.WriteEndAttribute();
                }

                if (!string.IsNullOrEmpty(Balanza.Mes))
                {
                    writer.WriteStartAttribute("Mes");
                    writer.WriteValue(Balanza.Mes);
                    writer.WriteEndAttribute();
                }

                if (!string.IsNullOrEmpty(Balanza.Ano.ToString()))
                {
                    writer.WriteStartAttribute("Anio");
                    writer.WriteValue(Balanza.Ano);
                    writer.WriteEndAttribute();
                }

                // TipoEnvio is written as given, and it also decides whether FechaModBal appears.
                if (!string.IsNullOrEmpty(Balanza.TipoEnvio))
                {
                    writer.WriteStartAttribute("TipoEnvio");
                    writer.WriteValue(Balanza.TipoEnvio);
                    writer.WriteEndAttribute();
                }

                // FechaModBal is written only when TipoEnvio equals C, compared ignoring case so
                // lowercase c also matches, and when the date is later than the DateTime built in
                // the condition. A default DateTime falls before that point and is left out. The
                // date is written in the yyyy-MM-dd form.
                if (string.Compare(Balanza.TipoEnvio, "C", true) == 0 && !string.IsNullOrEmpty(Balanza.FechaModBal.ToString()) && Balanza.FechaModBal > new DateTime(1900, 1, 1))
                {
                    writer.WriteStartAttribute("FechaModBal");
                    writer.WriteValue(Balanza.FechaModBal.ToString("yyyy-MM-dd"));
                    writer.WriteEndAttribute();
                }

                // Sello, noCertificado and Certificado are written only when set, which for this
                // flow means the entry point found a valid certificate.
                if (!string.IsNullOrEmpty(Balanza.Sello))
                {
                    writer.WriteStartAttribute("Sello");
                    writer.WriteValue(Balanza.Sello);
                    writer.WriteEndAttribute();
                }

                if (!string.IsNullOrEmpty(Balanza.noCertificado))
                {
                    writer.WriteStartAttribute("noCertificado");
                    writer.WriteValue(Balanza.noCertificado);
                    writer.WriteEndAttribute();
                }

                if (!string.IsNullOrEmpty(Balanza.Certificado))
                {
                    writer.WriteStartAttribute("Certificado");
                    writer.WriteValue(Balanza.Certificado);
                    writer.WriteEndAttribute();
                }


                #region BCECtas
                // No Ctas children are written when BCECtas is null or empty.
                if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                {
                    foreach (var item in Balanza.BCECtas)
                    {
                        
                        // Each balance account becomes one Ctas element with NumCta, SaldoIni,
                        // Debe, Haber and SaldoFin, in that order.
                        writer.WriteStartElement("BCE:Ctas");

                        if (!string.IsNullOrEmpty(item.NumCta))
                        {
                            writer.WriteStartAttribute("NumCta");
                            writer.WriteString(item.NumCta);
                            writer.WriteEndAttribute();
                        }

                        // The test looks at the text form of the amount. A zero still has text, so
                        // a zero amount is written rather than omitted.
                        if (!string.IsNullOrEmpty(item.SaldoIni.ToString()))
                        {
                            writer.WriteStartAttribute("SaldoIni");
                            writer.WriteValue(item.SaldoIni);
                            writer.WriteEndAttribute();
                        }

                        if (!string.IsNullOrEmpty(item.Debe.ToString()))
                        {
                            writer.WriteStartAttribute("Debe");
                            writer.WriteValue(item.Debe);
                            writer.WriteEndAttribute();
                        }

                        if (!string.IsNullOrEmpty(item.Haber.ToString()))
                        {
                            writer.WriteStartAttribute("Haber");
                            writer.WriteValue(item.Haber);
                            writer.WriteEndAttribute();
                        }

                        if (!string.IsNullOrEmpty(item.SaldoFin.ToString()))
                        {
                            writer.WriteStartAttribute("SaldoFin");
                            writer.WriteValue(item.SaldoFin);
                            writer.WriteEndAttribute();
                        }

                        // Closes this account's element before the next account begins.
                        writer.WriteEndElement();
                    }
                }
                #endregion                
                
                // Closes the root. The following Close flushes everything into memStream.
                writer.WriteEndElement();

                writer.Close();

                bytes = memStream.ToArray();
            }
            catch (Exception ex)
            {
                // Writer errors propagate, so a returned array always comes from a completed
                // document.
                throw ex;
            }
            return bytes;
        }

        /// <summary>
        /// Passes Version, noCertificado, Certificado and RFC through the helper unconditionally,
        /// and each account's NumCta only when it is not empty, writing the results back. Mes,
        /// TipoEnvio, FechaModBal and all amounts are left untouched. Returns the same balance, or
        /// null when given null.
        /// </summary>
        public CLS_BalanzaEntity VerificaCaracteresEspecialesBalanza(CLS_BalanzaEntity Balanza)
        {
            if (Balanza != null)
            {
                Balanza.Version = ContabilidadElectronica13.EliminaCaracteresEspeciales(Balanza.Version);
                Balanza.noCertificado = ContabilidadElectronica13.EliminaCaracteresEspeciales(Balanza.noCertificado);
                Balanza.Certificado = ContabilidadElectronica13.EliminaCaracteresEspeciales(Balanza.Certificado);
                Balanza.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(Balanza.RFC);

                // Accounts are changed in place. Only NumCta is cleaned because it is the only
                // text field on a balance account.
                if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                {
                    foreach (var item in Balanza.BCECtas)
                    {
                       
                        if (!string.IsNullOrEmpty(item.NumCta))
                        {
                            item.NumCta = ContabilidadElectronica13.EliminaCaracteresEspeciales(item.NumCta);
                        }
                    }
                }
                
            }
            return Balanza;
        }

        /// <summary>
        /// Builds the balance chain: Version, RFC, Mes, the year, TipoEnvio, then FechaModBal when
        /// the same condition as the XML holds, then NumCta, SaldoIni, Debe, Haber and SaldoFin for
        /// each account. For example, with a TipoEnvio other than C no date is added, and an
        /// account 100 whose amounts render as 10, 5, 3 and 12 contributes 100|10|5|3|12 before the
        /// closing pipes.
        /// </summary>
        public string GeneraCadenaBalanza(CLS_BalanzaEntity Balanza)
        {
            string sCadenaOriginal;
            try
            {
                //specifies the order in which the fields are appended in building CadenaOriginal
                _fields = new List<string>();

                // AddToList trims each value, so surrounding spaces never reach the chain, even
                // when they remain on the entity.
                if (!string.IsNullOrEmpty(Balanza.Version))
                {
                    AddToList(Balanza.Version);
                }

                if (!string.IsNullOrEmpty(Balanza.RFC))
                {
                    AddToList(Balanza.RFC);
                }

                if (!string.IsNullOrEmpty(Balanza.Mes))
                {
                    AddToList(Balanza.Mes);
                }

                if (!string.IsNullOrEmpty(Balanza.Ano.ToString()))
                {
                    AddToList(Balanza.Ano.ToString());
                }

                if (!string.IsNullOrEmpty(Balanza.TipoEnvio))
                { 
                    AddToList(Balanza.TipoEnvio);
                }

                // Uses the same TipoEnvio C and date-cutoff test as GeneraXMLBalanza, so the chain
                // includes FechaModBal exactly when the attribute is written. The two conditions
                // must stay identical, or the chain and the document will disagree.
                if (string.Compare(Balanza.TipoEnvio, "C", true) == 0 && !string.IsNullOrEmpty(Balanza.FechaModBal.ToString()) && Balanza.FechaModBal > new DateTime(1900, 1, 1))
                {
                    // The date enters the chain in the same yyyy-MM-dd form that the XML attribute
                    // uses.
                    AddToList(Balanza.FechaModBal.ToString("yyyy-MM-dd"));
                }

                #region BCECtas
                if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                {
                    foreach (var item in Balanza.BCECtas)
                    {

                        if (!string.IsNullOrEmpty(item.NumCta))
                        {
                            AddToList(item.NumCta);
                        }

                        // Amounts are tested and added through their text form, so a zero amount
                        // is still added as a value.
                        if (!string.IsNullOrEmpty(item.SaldoIni.ToString()))
                        {
                            AddToList(item.SaldoIni.ToString());
                        }

                        if (!string.IsNullOrEmpty(item.Debe.ToString()))
                        {
                            AddToList(item.Debe.ToString());
                        }

                        if (!string.IsNullOrEmpty(item.Haber.ToString()))
                        {
                            AddToList(item.Haber.ToString());
                        }

                        if (!string.IsNullOrEmpty(item.SaldoFin.ToString()))
                        {
                            AddToList(item.SaldoFin.ToString());
                        }

                    }
                }
                #endregion

                // Wraps the values in double pipes with single pipes between them, the same
                // framing used by the catalog and journal chains.
                sCadenaOriginal = "||" + String.Join("|", _fields.ToArray()) + "||";
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return sCadenaOriginal;
        }

        /// <summary>
        /// Collects the missing balance fields and throws once with all of them. Header and account
        /// checks compare against string.Empty, so null text does not count as missing. FechaModBal
        /// is required only when TipoEnvio is C, ignoring case. An empty NumCta stops the account
        /// scan with one general message.
        /// </summary>
        public void VerificarCamposMandatoriosBalanza(CLS_BalanzaEntity Balanza)
        {
            try
            {
                List<string> missingFields = new List<string>();

                if (Balanza != null)
                {
                    if (Balanza.Version == string.Empty)
                        missingFields.Add("Version");
                    if (Balanza.Mes == string.Empty)
                        missingFields.Add("Mes");
                    if (Balanza.Ano.ToString() == string.Empty)
                        missingFields.Add("Año");
                    if (Balanza.TipoEnvio == string.Empty)
                        missingFields.Add("TipoEnvio");
                    // FechaModBal counts as missing only for TipoEnvio C, and only when its text
                    // form is empty.
                    if (string.Compare(Balanza.TipoEnvio, "C", true) == 0 && String.IsNullOrEmpty(Balanza.FechaModBal.ToString()))
                        missingFields.Add("FechaModBal");
                    if (Balanza.RFC == string.Empty)
                        missingFields.Add("RFC");                    

                    // A null or empty account list adds the single message BCECtas instead of any
                    // per-account messages.
                    if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                    {
                        foreach (var item in Balanza.BCECtas)
                        {

                            // break on the first empty NumCta means the accounts after it are not
                            // checked at all.
                            if (item.NumCta == string.Empty)
                            {
                                missingFields.Add("Dentro de BCECtas existen algunos sin NumCta");
                                break;
                            }

                            // Each per-account message names the account by NumCta. For example,
                            // an empty SaldoIni on account 100 adds SaldoIni de la cuenta 100.
                            if (item.SaldoIni.ToString() == string.Empty)
                                missingFields.Add(string.Format("SaldoIni de la cuenta {0}", item.NumCta));

                            if (item.Debe.ToString() == string.Empty)
                                missingFields.Add(string.Format("Debe de la cuenta {0}", item.NumCta));

                            if (item.Haber.ToString() == string.Empty)
                                missingFields.Add(string.Format("Haber de la cuenta {0}", item.NumCta));

                            if (item.SaldoFin.ToString() == string.Empty)
                                missingFields.Add(string.Format("SaldoFin de la cuenta {0}", item.NumCta));
                        }

                    }
                    else missingFields.Add("BCECtas");

                }
                else missingFields.Add("Balanza");


                // The collected names are joined with a comma and a space after the balance prefix
                // and thrown as one exception.
                if (missingFields.Count > 0)
                {
                    string emptyFields;
                    emptyFields = "Faltan Campos mandatorios para la balanza: " + String.Join(", ", missingFields.ToArray());
                    throw (new Exception(emptyFields));
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        #endregion
                
        #region Métodos Polizas

        /// <summary>
        /// Signs a period's journal entries using the same steps as the catalog and balance entry
        /// points. The cleaning step for entries does not touch noCertificado or Certificado. The
        /// certificate fields, CadenaOriginal and Sello are stored on the entity passed in, so the
        /// caller can read them after the call.
        /// </summary>
        public byte[] GeneraContabilidadElectronicaPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            CLS_CertificadoBAL CertificadoBAL;
            CLS_CertificadoInfo CertificadoInfo;

            FirebirdCryptography FirebirdCryptography = null;


            DateTime DateTime;
            bool bPartiallyPopulated = false;

            try
            {
                CertificadoBAL = new CLS_CertificadoBAL();
                // Looks up the certificate active today. A null result skips validation, cleaning
                // and sealing.
                CertificadoInfo = CertificadoBAL.GetCertificadoActivo(DateTime.Today);

                if (CertificadoInfo != null)
                {
                    FirebirdCryptography = new FirebirdCryptography { PrivateKeySize = CertificadoInfo.PrivateKeyLength };
                    CertificadoInfo.ResultKeyFile = CertificadoBAL.RestoreCertificadoFileFromDb(CertificadoInfo);

                    DateTime = FirebirdCryptography.GetDateOfExpiry(CertificadoInfo.ResultKeyFile);
                    // A certificate whose expiry date is today or earlier throws the same expiry
                    // message as in the other entry points.
                    if (System.DateTime.Today >= DateTime)
                    {
                        throw new Exception("Certificado Expiro");
                    }

                    bPartiallyPopulated = true;
                }
                
                if (bPartiallyPopulated == true)
                {
                    // The certificate values are set on the Polizas object before validation,
                    // although the journal checks below do not look at them.
                    Polizas.noCertificado = CertificadoInfo.SerialNumber;
                    Polizas.Certificado = CertificadoInfo.Data;

                    // Journal validation treats null and empty values alike, and it gates many
                    // nested checks on key fields.
                    VerificarCamposMandatoriosPolizas(Polizas);

                    // Cleaning walks the whole entry tree and returns the same object.
                    Polizas = VerificaCaracteresEspecialesPolizas(Polizas);

                    // The chain is built from the cleaned journal, so it matches the values that
                    // are later serialized.
                    Polizas.CadenaOriginal = GeneraCadenaPolizas(Polizas);
                    // Sello is what EncryptDataSHA1 returns for the journal chain and the restored
                    // key file.
                    Polizas.Sello = FirebirdCryptography.EncryptDataSHA1(Polizas.CadenaOriginal, CertificadoInfo.ResultKeyFile);                    
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Serialization runs after the try, even when no certificate was available.
            return GeneraXMLPolizas(Polizas);
        }

        /// <summary>
        /// Writes the journal as nested elements: a Polizas root with header attributes, one Poliza
        /// per entry, and one Transaccion per line inside each entry. Inside each line come the
        /// comprobante elements CompNal, CompNalOtr and CompExt, followed by the payment elements
        /// Cheque, Transferencia and OtrMetodoPago. Every element is opened and closed within its
        /// own loop iteration, so the nesting follows the entity's lists. Text values are trimmed,
        /// dates use yyyy-MM-dd, and amounts use two decimals.
        /// </summary>
        public byte[] GeneraXMLPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            byte[] bytes = null;

            try
            {
                MemoryStream memStream = new MemoryStream();
                // UTF8Encoding(false) has no byte-order mark, so the output starts with the XML
                // declaration.
                XmlTextWriter writer = new XmlTextWriter(memStream, new UTF8Encoding(false));

                writer.WriteStartDocument();
                writer.Formatting = Formatting.Indented;

                #region ESQUEMA

                // PLZ is a literal prefix declared by hand in the attribute written next. Every
                // child element repeats the same prefix text.
                writer.WriteStartElement("PLZ:Polizas");
                writer.WriteStartAttribute("xmlns:PLZ");
                writer.WriteString(@"www.sat.gob.mx/esquemas/ContabilidadE/1_1/PolizasPeriodo");
                writer.WriteEndAttribute();

                writer.WriteStartAttribute("xmlns:xsi");
                writer.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                writer.WriteEndAttribute();

                // The namespace and the XSD location are joined by a space, and the leading space
                // is trimmed away.
                string sXsdFileLocation = " www.sat.gob.mx/esquemas/ContabilidadE/1_1/PolizasPeriodo " + @"http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/PolizasPeriodo/PolizasPeriodo_1_1.xsd";
                writer.WriteStartAttribute("xsi:schemaLocation");
                writer.WriteString(sXsdFileLocation.Trim());
                writer.WriteEndAttribute(); 
                #endregion

                #region Poliza_General
                // A null Polizas still produces a well-formed document: the root with only its
                // namespace attributes.
                if (Polizas != null)
                {

                    if(!string.IsNullOrEmpty(Polizas.Version))
                    {
                        writer.WriteStartAttribute("Version");
                        // ToString on a string returns the same text. Trim removes surrounding
                        // spaces, so the written values match the trimmed values that AddToList
                        // puts into the chain.
                        writer.WriteString(Polizas.Version.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if(!string.IsNullOrEmpty(Polizas.RFC))
                    {
                        writer.WriteStartAttribute("RFC");
                        writer.WriteString(Polizas.RFC.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if(!string.IsNullOrEmpty(Polizas.Mes))
                    {
                        writer.WriteStartAttribute("Mes");
                        writer.WriteString(Polizas.Mes.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    // Anio is tested through its text form, so any value with text is written,
                    // zero included.
                    if(!string.IsNullOrEmpty(Polizas.Anio.ToString()))
                    {
                        writer.WriteStartAttribute("Anio");
                        writer.WriteString(Polizas.Anio.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    // TipoSolicitud, NumOrden and NumTramite complete the header attributes.
                    // NumOrden and NumTramite are optional and are written only when present.
                    if(!string.IsNullOrEmpty(Polizas.TipoSolicitud))
                    {
                        writer.WriteStartAttribute("TipoSolicitud");
                        writer.WriteString(Polizas.TipoSolicitud.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if(!string.IsNullOrEmpty(Polizas.NumOrden))
                    {
                        writer.WriteStartAttribute("NumOrden");
                        writer.WriteString(Polizas.NumOrden.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if(!string.IsNullOrEmpty(Polizas.NumTramite))
                    {
                        writer.WriteStartAttribute("NumTramite");
                        writer.WriteString(Polizas.NumTramite.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    #region Poliza_Individual_TODAS

                    // With no entries, the root closes after its header attributes.
                    if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                    {
                        foreach (var itemPolizas in Polizas.Poliza)
                        {
                            // The property NumUnidenPol is written as the attribute NumUnIdenPol,
                            // with different capitalisation.
                            writer.WriteStartElement("PLZ:Poliza");

                            if(!string.IsNullOrEmpty(itemPolizas.NumUnidenPol))
                            {
                                writer.WriteStartAttribute("NumUnIdenPol");
                                writer.WriteString(itemPolizas.NumUnidenPol.ToString().Trim());
                                writer.WriteEndAttribute();
                            }

                            // Fecha is tested through its general text and written as
                            // year-month-day with dashes, the same form the chain uses.
                            if(!string.IsNullOrEmpty(itemPolizas.Fecha.ToString()))
                            {
                                writer.WriteStartAttribute("Fecha");
                                writer.WriteString(itemPolizas.Fecha.ToString("yyyy-MM-dd").Trim());
                                writer.WriteEndAttribute();
                            }

                            if(!string.IsNullOrEmpty(itemPolizas.Concepto))
                            {
                                writer.WriteStartAttribute("Concepto");
                                writer.WriteString(itemPolizas.Concepto.ToString().Trim());
                                writer.WriteEndAttribute();
                            }



                            #region Transacciones_TODAS
                            // Transactions are nested inside the entry element opened above, and
                            // each opens its own Transaccion.
                            if (itemPolizas.Transaccion != null && itemPolizas.Transaccion.Count > 0)
                            {
                                foreach (var itemPolizasTransaccion in itemPolizas.Transaccion)
                                {
                                    // DesCta is written as an attribute here but is not part of
                                    // the chain.
                                    writer.WriteStartElement("PLZ:Transaccion");

                                    if(!string.IsNullOrEmpty(itemPolizasTransaccion.NumCta))
                                    {
                                        writer.WriteStartAttribute("NumCta");
                                        writer.WriteString(itemPolizasTransaccion.NumCta.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }

                                    if(!string.IsNullOrEmpty(itemPolizasTransaccion.DesCta))
                                    {
                                        writer.WriteStartAttribute("DesCta");
                                        writer.WriteString(itemPolizasTransaccion.DesCta.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }

                                    if (!string.IsNullOrEmpty(itemPolizasTransaccion.Concepto))
                                    {
                                        writer.WriteStartAttribute("Concepto");
                                        writer.WriteString(itemPolizasTransaccion.Concepto.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    // For a numeric value, the F2 format turns 1234.5 into 1234.50
                                    // and 0 into 0.00, using the current culture's decimal
                                    // separator. The chain uses the same format, so both hold the
                                    // same text.
                                    if(!string.IsNullOrEmpty(itemPolizasTransaccion.Debe.ToString()))
                                    {
                                        writer.WriteStartAttribute("Debe");
                                        writer.WriteString(itemPolizasTransaccion.Debe.ToString("F2").Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    if(!string.IsNullOrEmpty(itemPolizasTransaccion.Haber.ToString()))
                                    {
                                        writer.WriteStartAttribute("Haber");
                                        writer.WriteString(itemPolizasTransaccion.Haber.ToString("F2").Trim());
                                        writer.WriteEndAttribute();
                                    }                                    


                                    #region ComprobantesFiscales_TODOS

                                    #region CompNal_TODOS
                                    // CompNal elements come first inside a transaction, and each
                                    // carries UUID_CFDI, RFC, MontoTotal, Moneda and TipCamb.
                                    if (itemPolizasTransaccion.CompNal != null && itemPolizasTransaccion.CompNal.Count > 0)
                                    {
                                        foreach (var itemCompNal in itemPolizasTransaccion.CompNal)
                                        {
                                            writer.WriteStartElement("PLZ:CompNal");

                                            if (!string.IsNullOrEmpty(itemCompNal.UUID_CFDI))
                                            {
                                                writer.WriteStartAttribute("UUID_CFDI");
                                                writer.WriteString(itemCompNal.UUID_CFDI.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if(!string.IsNullOrEmpty(itemCompNal.RFC))
                                            {
                                                writer.WriteStartAttribute("RFC");
                                                writer.WriteString(itemCompNal.RFC.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            // MontoTotal is written with two decimals, while the
                                            // exchange rate below keeps its default text.
                                            if(!string.IsNullOrEmpty(itemCompNal.MontoTotal.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("MontoTotal");
                                                writer.WriteString(itemCompNal.MontoTotal.ToString("F2").Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemCompNal.Moneda))
                                            {
                                                writer.WriteStartAttribute("Moneda");
                                                writer.WriteString(itemCompNal.Moneda.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemCompNal.TipCambio.ToString().Trim()))
                                            {
                                                // The property TipCambio is written under the
                                                // attribute name TipCamb.
                                                writer.WriteStartAttribute("TipCamb");
                                                writer.WriteString(itemCompNal.TipCambio.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            writer.WriteEndElement();
                                        }
                                    }
                                    #endregion

                                    #region CompNalOtr_TODOS
                                    // CompNalOtr elements follow the CompNal ones, carrying Serie,
                                    // NumFol, RFC, MontoTotal, Moneda and TipCamb.
                                    if (itemPolizasTransaccion.CompNalOtr != null && itemPolizasTransaccion.CompNalOtr.Count > 0)
                                    {
                                        foreach (var itemCompNalOtr in itemPolizasTransaccion.CompNalOtr)
                                        {
                                            writer.WriteStartElement("PLZ:CompNalOtr");

                                            if(!string.IsNullOrEmpty(itemCompNalOtr.CFD_CBB_Serie))
                                            {
                                                writer.WriteStartAttribute("CFD_CBB_Serie");
                                                writer.WriteString(itemCompNalOtr.CFD_CBB_Serie.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemCompNalOtr.CFD_CBB_NumFol))
                                            {
                                                writer.WriteStartAttribute("CFD_CBB_NumFol");
                                                writer.WriteString(itemCompNalOtr.CFD_CBB_NumFol.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if (!string.IsNullOrEmpty(itemCompNalOtr.RFC))
                                            {
                                                writer.WriteStartAttribute("RFC");
                                                writer.WriteString(itemCompNalOtr.RFC.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemCompNalOtr.MontoTotal.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("MontoTotal");
                                                writer.WriteString(itemCompNalOtr.MontoTotal.ToString("F2").Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemCompNalOtr.Moneda))
                                            {
                                                writer.WriteStartAttribute("Moneda");
                                                writer.WriteString(itemCompNalOtr.Moneda.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            // The exchange rate is written with its default text,
                                            // not with the two-decimal format used for amounts.
                                            if(!string.IsNullOrEmpty(itemCompNalOtr.TipCamb.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("TipCamb");
                                                writer.WriteString(itemCompNalOtr.TipCamb.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            writer.WriteEndElement();
                                        }
                                    }
                                    #endregion

                                    #region CompExt_TODOS
                                    // CompExt elements come last among the comprobantes,
                                    // identified by NumFactExt and TaxID.
                                    if (itemPolizasTransaccion.CompExt != null && itemPolizasTransaccion.CompExt.Count > 0)
                                    {
                                        foreach (var itemCompExt in itemPolizasTransaccion.CompExt)
                                        {
                                            writer.WriteStartElement("PLZ:CompExt");

                                            if(!string.IsNullOrEmpty(itemCompExt.NumFactExt))
                                            {
                                                writer.WriteStartAttribute("NumFactExt");
                                                writer.WriteString(itemCompExt.NumFactExt.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            
                                            if (!string.IsNullOrEmpty(itemCompExt.TaxID))
                                            {
                                                writer.WriteStartAttribute("TaxID");
                                                writer.WriteString(itemCompExt.TaxID.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if (!string.IsNullOrEmpty(itemCompExt.MontoTotal.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("MontoTotal");
                                                writer.WriteString(itemCompExt.MontoTotal.ToString("F2").Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            
                                            if (!string.IsNullOrEmpty(itemCompExt.Moneda))
                                            {
                                                writer.WriteStartAttribute("Moneda");
                                                writer.WriteString(itemCompExt.Moneda.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            
                                            if(!string.IsNullOrEmpty(itemCompExt.TipCamb.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("TipCamb");
                                                writer.WriteString(itemCompExt.TipCamb.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            writer.WriteEndElement();
                                        }
                                    }
                                    #endregion

                                    #endregion
                                                                        

                                    #region MetodosdePago_TODOS
                                    
                                    #region Cheque
                                    // Payment methods follow the comprobantes in the order Cheque,
                                    // Transferencia, OtrMetodoPago. The order of the element
                                    // writes is the order in the document.
                                    if (itemPolizasTransaccion.Cheque != null && itemPolizasTransaccion.Cheque.Count > 0)
                                    {
                                        foreach (var itemCheque in itemPolizasTransaccion.Cheque)
                                        {
                                            writer.WriteStartElement("PLZ:Cheque");

                                            if(!string.IsNullOrEmpty(itemCheque.Num))
                                            {
                                                writer.WriteStartAttribute("Num");
                                                writer.WriteString(itemCheque.Num.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                          

                                            if(!string.IsNullOrEmpty(itemCheque.BanEmisNal))
                                            {
                                                writer.WriteStartAttribute("BanEmisNal");
                                                writer.WriteString(itemCheque.BanEmisNal.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if (!string.IsNullOrEmpty(itemCheque.BanEmisExt))
                                            {
                                                writer.WriteStartAttribute("BanEmisExt");
                                                writer.WriteString(itemCheque.BanEmisExt.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemCheque.CtaOri))
                                            {
                                                writer.WriteStartAttribute("CtaOri");
                                                writer.WriteString(itemCheque.CtaOri.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            // The cheque date is written as yyyy-MM-dd whenever it
                                            // has any text form.
                                            if(!string.IsNullOrEmpty(itemCheque.Fecha.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("Fecha");
                                                writer.WriteString(itemCheque.Fecha.ToString("yyyy-MM-dd").Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if (!string.IsNullOrEmpty(itemCheque.Benef))
                                            {
                                                writer.WriteStartAttribute("Benef");
                                                writer.WriteString(itemCheque.Benef.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemCheque.RFC))
                                            {
                                                writer.WriteStartAttribute("RFC");
                                                writer.WriteString(itemCheque.RFC.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemCheque.Monto.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("Monto");
                                                // Cheque amounts use two decimals, so 50 becomes
                                                // 50.00, matching the chain.
                                                writer.WriteString(itemCheque.Monto.ToString("F2").Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemCheque.Moneda))
                                            {
                                                writer.WriteStartAttribute("Moneda");
                                                writer.WriteString(itemCheque.Moneda.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemCheque.TipCamb.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("TipCamb");
                                                writer.WriteString(itemCheque.TipCamb.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            writer.WriteEndElement();
                                        }
                                    }
                                    #endregion

                                    #region Transferencia
                                    // Each transfer becomes a Transferencia element carrying
                                    // origin and destination accounts and banks, date,
                                    // beneficiary, RFC, amount, currency and exchange rate.
                                    if (itemPolizasTransaccion.Transferencia != null && itemPolizasTransaccion.Transferencia.Count > 0)
                                    {
                                        foreach (var itemTransferencia in itemPolizasTransaccion.Transferencia)
                                        {
                                            writer.WriteStartElement("PLZ:Transferencia");

                                            if(!string.IsNullOrEmpty(itemTransferencia.CtaOri))
                                            {                                                
                                                writer.WriteStartAttribute("CtaOri");
                                                writer.WriteString(itemTransferencia.CtaOri.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.BancoOriNal))
                                            {
                                                writer.WriteStartAttribute("BancoOriNal");
                                                writer.WriteString(itemTransferencia.BancoOriNal.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.BancoOriExt))
                                            {
                                                writer.WriteStartAttribute("BancoOriExt");
                                                writer.WriteString(itemTransferencia.BancoOriExt.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.CtaDest))
                                            {
                                                writer.WriteStartAttribute("CtaDest");
                                                writer.WriteString(itemTransferencia.CtaDest.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.BancoDestNal))
                                            {
                                                writer.WriteStartAttribute("BancoDestNal");
                                                writer.WriteString(itemTransferencia.BancoDestNal.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.BancoDestExt))
                                            {
                                                writer.WriteStartAttribute("BancoDestExt");
                                                writer.WriteString(itemTransferencia.BancoDestExt.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.Fecha.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("Fecha");
                                                writer.WriteString(itemTransferencia.Fecha.ToString("yyyy-MM-dd").Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.Benef))
                                            {
                                                writer.WriteStartAttribute("Benef");
                                                writer.WriteString(itemTransferencia.Benef.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.RFC))
                                            {
                                                writer.WriteStartAttribute("RFC");
                                                writer.WriteString(itemTransferencia.RFC.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.Monto.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("Monto");
                                                writer.WriteString(itemTransferencia.Monto.ToString("F2").Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.Moneda))
                                            {
                                                writer.WriteStartAttribute("Moneda");
                                                writer.WriteString(itemTransferencia.Moneda.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.TipoCamb.ToString().Trim()))
                                            {
                                                // On Transferencia the exchange-rate property is
                                                // TipoCamb, written under the same TipCamb name as
                                                // the other exchange rates.
                                                writer.WriteStartAttribute("TipCamb");
                                                writer.WriteString(itemTransferencia.TipoCamb.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            writer.WriteEndElement();
                                        }
                                    }
                                    #endregion

                                    #region OtroMetodoPago
                                    // Other payment methods are written last within the
                                    // transaction.
                                    if (itemPolizasTransaccion.OtrMetodoPago != null && itemPolizasTransaccion.OtrMetodoPago.Count > 0)
                                    {
                                        foreach (var itemOtroMetodoPago in itemPolizasTransaccion.OtrMetodoPago)
                                        {
                                            writer.WriteStartElement("PLZ:OtrMetodoPago");

                                            if(!string.IsNullOrEmpty(itemOtroMetodoPago.MetoPagoPol))
                                            {
                                                // The property MetoPagoPol is written as the
                                                // attribute MetPagoPol.
                                                writer.WriteStartAttribute("MetPagoPol");
                                                writer.WriteString(itemOtroMetodoPago.MetoPagoPol.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            
                                            if(!string.IsNullOrEmpty(itemOtroMetodoPago.Fecha.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("Fecha");
                                                writer.WriteString(itemOtroMetodoPago.Fecha.ToString("yyyy-MM-dd").Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemOtroMetodoPago.Benef))
                                            {
                                                writer.WriteStartAttribute("Benef");
                                                writer.WriteString(itemOtroMetodoPago.Benef.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemOtroMetodoPago.RFC))
                                            {
                                                writer.WriteStartAttribute("RFC");
                                                writer.WriteString(itemOtroMetodoPago.RFC.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemOtroMetodoPago.Monto.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("Monto");
                                                writer.WriteString(itemOtroMetodoPago.Monto.ToString("F2").Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemOtroMetodoPago.Moneda))
                                            {
                                                writer.WriteStartAttribute("Moneda");
                                                writer.WriteString(itemOtroMetodoPago.Moneda.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }

                                            if(!string.IsNullOrEmpty(itemOtroMetodoPago.TipCamb.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("TipCamb");
                                                writer.WriteString(itemOtroMetodoPago.TipCamb.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            writer.WriteEndElement();
                                        }
                                    }
                                    #endregion

                                    #endregion

                                    // Closes the Transaccion opened at the start of this
                                    // iteration, after all of its children.
                                    writer.WriteEndElement();
                                }
                                
                            }
                            #endregion

                            // Closes the Poliza element once all of its transactions are written.
                            writer.WriteEndElement();                            
                        }
                    }
                    #endregion

                    

                }
                #endregion
                // Closes the root. This runs even for null input, matching the root opened
                // unconditionally above.
                writer.WriteEndElement();

                writer.Close();

                bytes = memStream.ToArray();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return bytes;
        }

        /// <summary>
        /// Runs every non-empty text field of the journal through the helper and stores the result
        /// back. This covers the header, entries, transactions, comprobantes and payment methods.
        /// Dates, amounts, exchange rates and the year are not touched, and neither are
        /// noCertificado and Certificado. Returns the same object, or null for null input.
        /// </summary>
        public CLS_PLZ_PolizasEntity VerificaCaracteresEspecialesPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            if (Polizas != null)
            {
                #region PolizaGeneral
                // Unlike the catalog and balance versions, the header fields here are checked for
                // content before the helper is called.
                if (!string.IsNullOrEmpty(Polizas.Version))
                {
                    Polizas.Version = ContabilidadElectronica13.EliminaCaracteresEspeciales(Polizas.Version);
                }

                if(!string.IsNullOrEmpty(Polizas.RFC))
                {
                    Polizas.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(Polizas.RFC);
                }

                if (!string.IsNullOrEmpty(Polizas.Mes))
                {
                    Polizas.Mes = ContabilidadElectronica13.EliminaCaracteresEspeciales(Polizas.Mes);
                }

                if (!string.IsNullOrEmpty(Polizas.TipoSolicitud))
                {
                    Polizas.TipoSolicitud = ContabilidadElectronica13.EliminaCaracteresEspeciales(Polizas.TipoSolicitud);
                }

                if (!string.IsNullOrEmpty(Polizas.NumOrden))
                {
                    Polizas.NumOrden = ContabilidadElectronica13.EliminaCaracteresEspeciales(Polizas.NumOrden);
                }

                if (!string.IsNullOrEmpty(Polizas.NumTramite))
                {
                    Polizas.NumTramite = ContabilidadElectronica13.EliminaCaracteresEspeciales(Polizas.NumTramite);
                }                

                #endregion

                #region Poliza
                // Nested lists are walked only when present and non-empty, so a null list at any
                // level is skipped without error.
                if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                {
                    foreach (var itemPolizas in Polizas.Poliza)
                    {
                        if (!string.IsNullOrEmpty(itemPolizas.NumUnidenPol))
                        {
                            itemPolizas.NumUnidenPol = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemPolizas.NumUnidenPol);
                        }

                        if (!string.IsNullOrEmpty(itemPolizas.Concepto))
                        {
                            itemPolizas.Concepto = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemPolizas.Concepto);
                        }

                        if (itemPolizas.Transaccion != null && itemPolizas.Transaccion.Count > 0)
                        {
                            foreach (var itemPolizasTransaccion in itemPolizas.Transaccion)
                            {
                                if(!string.IsNullOrEmpty(itemPolizasTransaccion.NumCta))
                                {
                                    itemPolizasTransaccion.NumCta = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemPolizasTransaccion.NumCta);
                                }

                                if(!string.IsNullOrEmpty(itemPolizasTransaccion.DesCta))
                                {
                                    itemPolizasTransaccion.DesCta = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemPolizasTransaccion.DesCta);
                                }

                                if (!string.IsNullOrEmpty(itemPolizasTransaccion.Concepto))
                                {
                                    itemPolizasTransaccion.Concepto = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemPolizasTransaccion.Concepto);
                                }

                                #region ComprobantesFiscales_TODOS

                                #region CompNal_TODOS
                                // From each CompNal only UUID_CFDI, RFC and Moneda are cleaned.
                                // MontoTotal and the exchange rate stay as they are.
                                if (itemPolizasTransaccion.CompNal != null && itemPolizasTransaccion.CompNal.Count > 0)
                                {
                                    foreach (var itemCompNal in itemPolizasTransaccion.CompNal)
                                    {                                        
                                        if(!string.IsNullOrEmpty(itemCompNal.UUID_CFDI))
                                        {
                                            itemCompNal.UUID_CFDI = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCompNal.UUID_CFDI);
                                        }

                                        if(!string.IsNullOrEmpty(itemCompNal.RFC))
                                        {
                                            itemCompNal.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCompNal.RFC);
                                        }

                                        if(!string.IsNullOrEmpty(itemCompNal.Moneda))
                                        {
                                            itemCompNal.Moneda = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCompNal.Moneda);
                                        }
                                    }
                                }
                                #endregion

                                #region CompNalOtr_TODOS
                                if (itemPolizasTransaccion.CompNalOtr != null && itemPolizasTransaccion.CompNalOtr.Count > 0)
                                {
                                    foreach (var itemCompNalOtr in itemPolizasTransaccion.CompNalOtr)
                                    {
                                        if(!string.IsNullOrEmpty(itemCompNalOtr.CFD_CBB_Serie))
                                        {
                                            itemCompNalOtr.CFD_CBB_Serie = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCompNalOtr.CFD_CBB_Serie);
                                        }

                                        if(!string.IsNullOrEmpty(itemCompNalOtr.CFD_CBB_NumFol))
                                        {
                                            itemCompNalOtr.CFD_CBB_NumFol = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCompNalOtr.CFD_CBB_NumFol);
                                        }

                                        if(!string.IsNullOrEmpty(itemCompNalOtr.RFC))
                                        {
                                            itemCompNalOtr.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCompNalOtr.RFC);
                                        }

                                        if(!string.IsNullOrEmpty(itemCompNalOtr.Moneda))
                                        {
                                            itemCompNalOtr.Moneda = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCompNalOtr.Moneda);
                                        }   
                                    }
                                }
                                #endregion

                                #region CompExt_TODOS
                                if (itemPolizasTransaccion.CompExt != null && itemPolizasTransaccion.CompExt.Count > 0)
                                {
                                    foreach (var itemCompExt in itemPolizasTransaccion.CompExt)
                                    {
                                        if(!string.IsNullOrEmpty(itemCompExt.NumFactExt))
                                        {
                                            itemCompExt.NumFactExt = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCompExt.NumFactExt);
                                        }

                                        if(!string.IsNullOrEmpty(itemCompExt.TaxID))
                                        {
                                            itemCompExt.TaxID = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCompExt.TaxID);
                                        }

                                        if(!string.IsNullOrEmpty(itemCompExt.Moneda))
                                        {
                                            // This Moneda value is trimmed before cleaning, while
                                            // the other fields are passed as they are.
                                            itemCompExt.Moneda = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCompExt.Moneda.ToString().Trim());
                                        }
                                    }
                                }
                                #endregion

                                #endregion
                                                                
                                
                                #region MetodosdePago_TODOS

                                #region Cheque
                                // From cheques, every text field is cleaned. The date, amount and
                                // exchange rate are left unchanged.
                                if (itemPolizasTransaccion.Cheque != null && itemPolizasTransaccion.Cheque.Count > 0)
                                {
                                    foreach (var itemCheque in itemPolizasTransaccion.Cheque)
                                    {
                                        if(!string.IsNullOrEmpty(itemCheque.Num))
                                        {
                                            itemCheque.Num = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCheque.Num);
                                        }

                                        if(!string.IsNullOrEmpty(itemCheque.BanEmisNal))
                                        {
                                            itemCheque.BanEmisNal = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCheque.BanEmisNal);
                                        }

                                        if(!string.IsNullOrEmpty(itemCheque.BanEmisExt))
                                        {
                                            itemCheque.BanEmisExt = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCheque.BanEmisExt);
                                        }

                                        if(!string.IsNullOrEmpty(itemCheque.CtaOri))
                                        {
                                            itemCheque.CtaOri = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCheque.CtaOri);
                                        }

                                        if(!string.IsNullOrEmpty(itemCheque.Benef))
                                        {
                                            itemCheque.Benef = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCheque.Benef);
                                        }

                                        if(!string.IsNullOrEmpty(itemCheque.RFC))
                                        {
                                            itemCheque.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCheque.RFC);
                                        }

                                        if(!string.IsNullOrEmpty(itemCheque.Moneda))
                                        {
                                            itemCheque.Moneda = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemCheque.Moneda);
                                        }
                                    }
                                }
                                #endregion

                                #region Transferencia
                                // Transfers have all nine of their text fields cleaned.
                                if (itemPolizasTransaccion.Transferencia != null && itemPolizasTransaccion.Transferencia.Count > 0)
                                {
                                    foreach (var itemTransferencia in itemPolizasTransaccion.Transferencia)
                                    {
                                        if(!string.IsNullOrEmpty(itemTransferencia.CtaOri))
                                        {
                                            itemTransferencia.CtaOri = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemTransferencia.CtaOri);
                                        }

                                        if(!string.IsNullOrEmpty(itemTransferencia.BancoOriNal))
                                        {
                                            itemTransferencia.BancoOriNal = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemTransferencia.BancoOriNal);
                                        }

                                        if(!string.IsNullOrEmpty(itemTransferencia.BancoOriExt))
                                        {
                                            itemTransferencia.BancoOriExt = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemTransferencia.BancoOriExt);
                                        }

                                        if(!string.IsNullOrEmpty(itemTransferencia.CtaDest))
                                        {
                                            itemTransferencia.CtaDest = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemTransferencia.CtaDest);
                                        }

                                        if(!string.IsNullOrEmpty(itemTransferencia.BancoDestNal))
                                        {
                                            itemTransferencia.BancoDestNal = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemTransferencia.BancoDestNal);
                                        }

                                        if(!string.IsNullOrEmpty(itemTransferencia.BancoDestExt))
                                        {
                                            itemTransferencia.BancoDestExt = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemTransferencia.BancoDestExt);
                                        }

                                        if(!string.IsNullOrEmpty(itemTransferencia.Benef))
                                        {
                                            itemTransferencia.Benef = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemTransferencia.Benef);
                                        }

                                        if(!string.IsNullOrEmpty(itemTransferencia.RFC))
                                        {
                                            itemTransferencia.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemTransferencia.RFC);
                                        }

                                        if (!string.IsNullOrEmpty(itemTransferencia.Moneda))
                                        {
                                            itemTransferencia.Moneda = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemTransferencia.Moneda);
                                        }
                                    }
                                }
                                #endregion

                                #region OtroMetodoPago
                                // Other payment methods have MetoPagoPol, Benef, RFC and Moneda
                                // cleaned.
                                if (itemPolizasTransaccion.OtrMetodoPago != null && itemPolizasTransaccion.OtrMetodoPago.Count > 0)
                                {
                                    foreach (var itemOtroMetodoPago in itemPolizasTransaccion.OtrMetodoPago)
                                    {
                                        if(!string.IsNullOrEmpty(itemOtroMetodoPago.MetoPagoPol))
                                        {
                                            itemOtroMetodoPago.MetoPagoPol = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemOtroMetodoPago.MetoPagoPol);
                                        }

                                        if(!string.IsNullOrEmpty(itemOtroMetodoPago.Benef))
                                        {
                                            itemOtroMetodoPago.Benef = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemOtroMetodoPago.Benef);
                                        }

                                        if(!string.IsNullOrEmpty(itemOtroMetodoPago.RFC))
                                        {
                                            itemOtroMetodoPago.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemOtroMetodoPago.RFC);
                                        }

                                        if(!string.IsNullOrEmpty(itemOtroMetodoPago.Moneda))
                                        {
                                            itemOtroMetodoPago.Moneda = ContabilidadElectronica13.EliminaCaracteresEspeciales(itemOtroMetodoPago.Moneda);
                                        }
                                    }
                                }
                                #endregion

                                #endregion
                            }
                        }
                    }
                }
                #endregion

            }
            // Returns the same reference it received, now holding the cleaned values.
            return Polizas;
        }

        /// <summary>
        /// Builds the journal chain in a fixed depth-first order. The header values Version, RFC,
        /// Mes, Anio, TipoSolicitud, NumOrden and NumTramite come first. Then, per entry, come
        /// NumUnidenPol, Fecha and Concepto, followed by each transaction's NumCta, Concepto, Debe
        /// and Haber and then its comprobante and payment values. Only some fields of each nested
        /// item enter the chain; the rest appear only in the XML. A null Polizas gives four pipes.
        /// </summary>
        public string GeneraCadenaPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            string sCadenaOriginal;
            try
            {
                //specifies the order in which the fields are appended in building CadenaOriginal
                _fields = new List<string>();

                if (Polizas != null)
                {
                    #region PolizaGeneral
                    if (!string.IsNullOrEmpty(Polizas.Version))
                    {
                        AddToList(Polizas.Version.ToString().Trim());
                    }

                    if(!string.IsNullOrEmpty(Polizas.RFC))
                    {
                        AddToList(Polizas.RFC.ToString().Trim());
                    }

                    if(!string.IsNullOrEmpty(Polizas.Mes))
                    {
                        AddToList(Polizas.Mes.ToString().Trim());
                    }

                    if(!string.IsNullOrEmpty(Polizas.Anio.ToString()))
                    {
                        AddToList(Polizas.Anio.ToString().Trim());
                    }

                    if(!string.IsNullOrEmpty(Polizas.TipoSolicitud))
                    {
                        AddToList(Polizas.TipoSolicitud.ToString().Trim());
                    }

                    if(!string.IsNullOrEmpty(Polizas.NumOrden))
                    {
                        AddToList(Polizas.NumOrden.ToString().Trim());
                    }

                    if(!string.IsNullOrEmpty(Polizas.NumTramite))
                    {
                        AddToList(Polizas.NumTramite.ToString().Trim());
                    }
                    #endregion

                    #region Poliza
                    // Entries contribute in list order, and reordering the list changes the chain
                    // and therefore the seal.
                    if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                    {
                        foreach (var itemPoliza in Polizas.Poliza)
                        {
                            if(!string.IsNullOrEmpty(itemPoliza.NumUnidenPol))
                            {
                                AddToList(itemPoliza.NumUnidenPol.ToString().Trim());
                            }

                            // Dates enter the chain as yyyy-MM-dd, the same format the XML uses.
                            if(!string.IsNullOrEmpty(itemPoliza.Fecha.ToString()))
                            {
                                AddToList(itemPoliza.Fecha.ToString("yyyy-MM-dd").Trim());
                            }

                            if(!string.IsNullOrEmpty(itemPoliza.Concepto))
                            {
                                AddToList(itemPoliza.Concepto.ToString().Trim());
                            }

                            if (itemPoliza.Transaccion != null && itemPoliza.Transaccion.Count > 0)
                            {
                                foreach (var itemTransaccion in itemPoliza.Transaccion)
                                {
                                    if(!string.IsNullOrEmpty(itemTransaccion.NumCta))
                                    {
                                        AddToList(itemTransaccion.NumCta.ToString().Trim());
                                    }

                                    // DesCta is left out, so NumCta, Concepto and the two amounts
                                    // are the only values taken from the transaction itself.
                                    if(!string.IsNullOrEmpty(itemTransaccion.Concepto))
                                    {
                                        AddToList(itemTransaccion.Concepto.ToString().Trim());
                                    }

                                    if(!string.IsNullOrEmpty(itemTransaccion.Debe.ToString()))
                                    {
                                        // F2 matches the XML form: a Debe of 100 enters the chain
                                        // as 100.00.
                                        AddToList(itemTransaccion.Debe.ToString("F2").Trim());
                                    }
                                    if(!string.IsNullOrEmpty(itemTransaccion.Haber.ToString()))
                                    {
                                        AddToList(itemTransaccion.Haber.ToString("F2").Trim());
                                    }

                                    #region ComprobantesFiscales_TODOS

                                    #region CompNal_TODOS
                                    if (itemTransaccion.CompNal != null && itemTransaccion.CompNal.Count > 0)
                                    {
                                        foreach (var itemCompNal in itemTransaccion.CompNal)
                                        {                                            
                                            // From CompNal only UUID_CFDI enters the chain. RFC,
                                            // MontoTotal, Moneda and TipCamb are left out.
                                            if(!string.IsNullOrEmpty(itemCompNal.UUID_CFDI))
                                            {
                                                AddToList(itemCompNal.UUID_CFDI.ToString().Trim());
                                            }
                                        }
                                    }
                                    #endregion

                                    #region CompNalOtr_TODOS
                                    if (itemTransaccion.CompNalOtr != null && itemTransaccion.CompNalOtr.Count > 0)
                                    {
                                        foreach (var itemCompNalOtr in itemTransaccion.CompNalOtr)
                                        {                                            
                                            // Each CompNalOtr contributes its Serie followed by
                                            // its NumFol.
                                            if(!string.IsNullOrEmpty(itemCompNalOtr.CFD_CBB_Serie))
                                            {
                                                AddToList(itemCompNalOtr.CFD_CBB_Serie.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemCompNalOtr.CFD_CBB_NumFol))
                                            {
                                                AddToList(itemCompNalOtr.CFD_CBB_NumFol.ToString().Trim());
                                            }                                            
                                        }
                                    }
                                    #endregion

                                    #region CompExt_TODOS
                                    if (itemTransaccion.CompExt != null && itemTransaccion.CompExt.Count > 0)
                                    {
                                        foreach (var itemCompExt in itemTransaccion.CompExt)
                                        {                                            
                                            // Each CompExt contributes only NumFactExt.
                                            if(!string.IsNullOrEmpty(itemCompExt.NumFactExt))
                                            {
                                                AddToList(itemCompExt.NumFactExt.ToString().Trim());
                                            }
                                        }
                                    }
                                    #endregion

                                    #endregion
                                                                        

                                    #region MetodosdePago_TODOS

                                    #region Cheque
                                    // Cheques contribute all of their fields in XML order,
                                    // including Fecha as yyyy-MM-dd, Monto with two decimals and
                                    // TipCamb in its default text.
                                    if (itemTransaccion.Cheque != null && itemTransaccion.Cheque.Count > 0)
                                    {
                                        foreach (var itemCheque in itemTransaccion.Cheque)
                                        {                                            
                                            if(!string.IsNullOrEmpty(itemCheque.Num))
                                            {
                                                AddToList(itemCheque.Num.ToString().Trim());
                                            }
                                            
                                            if(!string.IsNullOrEmpty(itemCheque.BanEmisNal))
                                            {
                                                AddToList(itemCheque.BanEmisNal.ToString().Trim());
                                            }
                                            
                                            if(!string.IsNullOrEmpty(itemCheque.BanEmisExt))
                                            {
                                                AddToList(itemCheque.BanEmisExt.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemCheque.CtaOri))
                                            {
                                                AddToList(itemCheque.CtaOri.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemCheque.Fecha.ToString().Trim()))
                                            {
                                                AddToList(itemCheque.Fecha.ToString("yyyy-MM-dd").Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemCheque.Benef))
                                            {
                                                AddToList(itemCheque.Benef.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemCheque.RFC))
                                            {
                                                AddToList(itemCheque.RFC.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemCheque.Monto.ToString().Trim()))
                                            {
                                                AddToList(itemCheque.Monto.ToString("F2").Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemCheque.Moneda))
                                            {
                                                AddToList(itemCheque.Moneda.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemCheque.TipCamb.ToString().Trim()))
                                            {
                                                AddToList(itemCheque.TipCamb.ToString().Trim());
                                            }
                                        }
                                    }
                                    #endregion

                                    #region Transferencia
                                    // Transfers contribute all of their fields in XML order, with
                                    // Monto in two decimals.
                                    if (itemTransaccion.Transferencia != null && itemTransaccion.Transferencia.Count > 0)
                                    {
                                        foreach (var itemTransferencia in itemTransaccion.Transferencia)
                                        {                                            
                                            if(!string.IsNullOrEmpty(itemTransferencia.CtaOri))
                                            {
                                                AddToList(itemTransferencia.CtaOri.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.BancoOriNal))
                                            {
                                                AddToList(itemTransferencia.BancoOriNal.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.BancoOriExt))
                                            {
                                                AddToList(itemTransferencia.BancoOriExt.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.CtaDest))
                                            {
                                                AddToList(itemTransferencia.CtaDest.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.BancoDestNal))
                                            {
                                                AddToList(itemTransferencia.BancoDestNal.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.BancoDestExt))
                                            {
                                                AddToList(itemTransferencia.BancoDestExt.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.Fecha.ToString().Trim()))
                                            {
                                                AddToList(itemTransferencia.Fecha.ToString("yyyy-MM-dd").Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.Benef))
                                            {
                                                AddToList(itemTransferencia.Benef.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(itemTransferencia.RFC))
                                            {
                                                AddToList(itemTransferencia.RFC.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.Monto.ToString().Trim()))
                                            {
                                                AddToList(itemTransferencia.Monto.ToString("F2").Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.Moneda))
                                            {
                                                AddToList(itemTransferencia.Moneda.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemTransferencia.TipoCamb.ToString().Trim()))
                                            {
                                                AddToList(itemTransferencia.TipoCamb.ToString().Trim());
                                            }
                                        }
                                    }
                                    #endregion

                                    #region OtroMetodoPago
                                    // Other payment methods contribute all of their fields in XML
                                    // order.
                                    if (itemTransaccion.OtrMetodoPago != null && itemTransaccion.OtrMetodoPago.Count > 0)
                                    {
                                        foreach (var itemOtroMetodoPago in itemTransaccion.OtrMetodoPago)
                                        {                                            
                                            if(!string.IsNullOrEmpty(itemOtroMetodoPago.MetoPagoPol))
                                            {
                                                AddToList(itemOtroMetodoPago.MetoPagoPol.ToString().Trim());
                                            }

                                            if(!string.IsNullOrEmpty(itemOtroMetodoPago.Fecha.ToString().Trim()))
                                            {
                                                AddToList(itemOtroMetodoPago.Fecha.ToString("yyyy-MM-dd").Trim());
                                            }
                                            
                                            if(!string.IsNullOrEmpty(itemOtroMetodoPago.Benef))
                                            {
                                                AddToList(itemOtroMetodoPago.Benef.ToString().Trim());
                                            }
                                            
                                            if(!string.IsNullOrEmpty(itemOtroMetodoPago.RFC))
                                            {
                                                AddToList(itemOtroMetodoPago.RFC.ToString().Trim());
                                            }
                                            
                                            if(!string.IsNullOrEmpty(itemOtroMetodoPago.Monto.ToString().Trim()))
                                            {
                                                AddToList(itemOtroMetodoPago.Monto.ToString("F2").Trim());
                                            }
                                            
                                            if(!string.IsNullOrEmpty(itemOtroMetodoPago.Moneda))
                                            {
                                                AddToList(itemOtroMetodoPago.Moneda.ToString().Trim());
                                            }
                                            
                                            if(!string.IsNullOrEmpty(itemOtroMetodoPago.TipCamb.ToString().Trim()))
                                            {
                                                AddToList(itemOtroMetodoPago.TipCamb.ToString().Trim());
                                            }
                                        }
                                    }
                                    #endregion

                                    #endregion
                                    
                                }
                                
                            }
                        }
                    }

                    #endregion
                }

                // The values are joined with single pipes and framed with double pipes, the same
                // framing used by the other two chains.
                sCadenaOriginal = "||" + String.Join("|", _fields.ToArray()) + "||";
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return sCadenaOriginal;
        }

        /// <summary>
        /// Checks the journal tree with string.IsNullOrEmpty, so null and empty both count as
        /// missing, unlike the catalog and balance checks. Many items use a key field as a gate:
        /// when it is missing, one message is added and that item's other fields are skipped;
        /// otherwise each missing field is reported with the key in the message. All messages are
        /// collected and thrown together.
        /// </summary>
        public void VerificarCamposMandatoriosPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            try
            {
                List<string> missingFields = new List<string>();

                if (Polizas != null)
                {
                    #region PolizaGeneral
                    // Version, RFC, Mes, Anio and TipoSolicitud are required. NumOrden and
                    // NumTramite are not checked.
                    if (string.IsNullOrEmpty(Polizas.Version))
                    {
                        missingFields.Add("Version");
                    }

                    if(string.IsNullOrEmpty(Polizas.RFC))
                    {
                        missingFields.Add("RFC");
                    }

                    if (string.IsNullOrEmpty(Polizas.Mes))
                    {
                        missingFields.Add("Mes");
                    }

                    if (string.IsNullOrEmpty(Polizas.Anio.ToString()))
                    {
                        missingFields.Add("Anio");
                    }

                    if (string.IsNullOrEmpty(Polizas.TipoSolicitud))
                    {
                        missingFields.Add("TipoSolicitud");
                    }
                    #endregion

                    #region Poliza


                    // A null or empty entry list adds the single message Poliza.
                    if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                    {
                        foreach (var itemPoliza in Polizas.Poliza)
                        {
                            // A missing NumUnidenPol skips every other check for that entry,
                            // including its transactions, because the other messages use it to
                            // identify the entry.
                            if (string.IsNullOrEmpty(itemPoliza.NumUnidenPol))
                            {
                                missingFields.Add("NumUnidenPol de alguna poliza");
                            }
                            else
                            {
                                if (string.IsNullOrEmpty(itemPoliza.Fecha.ToString()))
                                {
                                    missingFields.Add(string.Format("Fecha de la poliza {0}", itemPoliza.NumUnidenPol));
                                }

                                if (string.IsNullOrEmpty(itemPoliza.Concepto))
                                {
                                    missingFields.Add(string.Format("Concepto en la poliza {0}", itemPoliza.NumUnidenPol));
                                }

                                // An entry with no transactions adds the message Transaccion,
                                // which does not name the entry.
                                if (itemPoliza.Transaccion != null && itemPoliza.Transaccion.Count > 0)
                                {                                

                                    foreach (var itemTransaccion in itemPoliza.Transaccion)
                                    {

                                        // A missing NumCta skips only the line's own field checks.
                                        // The comprobante and payment checks below sit outside
                                        // this else, so they still run.
                                        if (string.IsNullOrEmpty(itemTransaccion.NumCta))
                                        {
                                            missingFields.Add(string.Format("NumCta de la cuenta afectada por la Transaccion en la poliza {0}", itemPoliza.NumUnidenPol));
                                        }
                                        else
                                        {
                                            if (string.IsNullOrEmpty(itemTransaccion.DesCta))
                                            {
                                                missingFields.Add(string.Format("DesCta de la cuenta {0} afectada por la Transaccion en la poliza {1}", itemTransaccion.NumCta, itemPoliza.NumUnidenPol));
                                            }

                                            if (string.IsNullOrEmpty(itemTransaccion.Concepto))
                                            {
                                                missingFields.Add(string.Format("Concepto de la Transaccion en la poliza {0} con NumCta: {1}", itemPoliza.NumUnidenPol,itemTransaccion.NumCta));
                                            }

                                            if (string.IsNullOrEmpty(itemTransaccion.Debe.ToString()))
                                            {
                                                missingFields.Add(string.Format("Debe de la cuenta {0} afectada por la Transaccion en la poliza {1}", itemTransaccion.NumCta, itemPoliza.NumUnidenPol));
                                            }

                                            if (string.IsNullOrEmpty(itemTransaccion.Haber.ToString()))
                                            {
                                                missingFields.Add(string.Format("Haber de la cuenta {0} afectada por la Transaccion en la poliza {1}", itemTransaccion.NumCta, itemPoliza.NumUnidenPol));
                                            }
                                        }

                                        #region ComprobantesFiscales_TODOS

                                        #region CompNal_TODOS
                                        if (itemTransaccion.CompNal != null && itemTransaccion.CompNal.Count > 0)
                                        {
                                            foreach (var itemCompNal in itemTransaccion.CompNal)
                                            {
                                                // UUID_CFDI gates the CompNal checks. When it is
                                                // present, RFC and MontoTotal are required, while
                                                // Moneda and TipCamb are not checked.
                                                if (string.IsNullOrEmpty(itemCompNal.UUID_CFDI))
                                                {
                                                    missingFields.Add(string.Format("UUID_CFDI del CompNal en la poliza {0}", itemPoliza.NumUnidenPol));
                                                }
                                                else
                                                {
                                                    if (string.IsNullOrEmpty(itemCompNal.RFC))
                                                    {
                                                        missingFields.Add(string.Format("RFC en el CompNal con UUID {0} en la poliza {1}", itemCompNal.UUID_CFDI, itemPoliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(itemCompNal.MontoTotal.ToString().Trim()))
                                                    {
                                                        missingFields.Add(string.Format("MontoTotal en el CompNal con UUID {0} en la poliza {1}", itemCompNal.UUID_CFDI, itemPoliza.NumUnidenPol));
                                                    }
                                                }
                                            }
                                        }
                                        #endregion

                                        #region CompNalOtr_TODOS
                                        if (itemTransaccion.CompNalOtr != null && itemTransaccion.CompNalOtr.Count > 0)
                                        {
                                            foreach (var itemCompNalOtr in itemTransaccion.CompNalOtr)
                                            {
                                                // For CompNalOtr the gate is CFD_CBB_NumFol, and the
                                                // series itself is not required.
                                                if (string.IsNullOrEmpty(itemCompNalOtr.CFD_CBB_NumFol))
                                                {
                                                    missingFields.Add(string.Format("CFD_CBB_NumFol del CompNalOtr en la poliza {0}", itemPoliza.NumUnidenPol));
                                                }
                                                else
                                                {
                                                    if (string.IsNullOrEmpty(itemCompNalOtr.RFC))
                                                    {
                                                        missingFields.Add(string.Format("RFC en el CompNalOtr con CFD_CBB_NumFol {0} en la poliza {1}",itemCompNalOtr.CFD_CBB_NumFol, itemPoliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(itemCompNalOtr.MontoTotal.ToString().Trim()))
                                                    {
                                                        missingFields.Add(string.Format("MontoTotal en el CompNalOtr con CFD_CBB_NumFol {0} en la poliza {1}",itemCompNalOtr.CFD_CBB_NumFol, itemPoliza.NumUnidenPol));
                                                    }
                                                }
                                            }
                                        }
                                        #endregion

                                        #region CompExt_TODOS
                                        if (itemTransaccion.CompExt != null && itemTransaccion.CompExt.Count > 0)
                                        {
                                            foreach (var itemCompExt in itemTransaccion.CompExt)
                                            {
                                                // For CompExt the gate is NumFactExt, then
                                                // MontoTotal is required. TaxID is not checked.
                                                if (string.IsNullOrEmpty(itemCompExt.NumFactExt))
                                                {
                                                    missingFields.Add(string.Format("NumFactExt del CompExt en la poliza {0}",itemPoliza.NumUnidenPol));
                                                }
                                                else
                                                {
                                                    if (string.IsNullOrEmpty(itemCompExt.MontoTotal.ToString().Trim()))
                                                    {
                                                        missingFields.Add(string.Format("MontoTotal en el CompExt con NumFactExt {0} en la poliza {1}",itemCompExt.NumFactExt, itemPoliza.NumUnidenPol));
                                                    }
                                                }
                                            }
                                        }
                                        #endregion

                                        #endregion

                                                                        
                                        #region MetodosdePago_TODOS

                                        #region Cheque
                                        if (itemTransaccion.Cheque != null && itemTransaccion.Cheque.Count > 0)
                                        {
                                            foreach (var itemCheque in itemTransaccion.Cheque)
                                            {
                                                // For cheques the gate is Num. BanEmisExt, Moneda
                                                // and TipCamb are not required.
                                                if (string.IsNullOrEmpty(itemCheque.Num))
                                                {
                                                    missingFields.Add(string.Format("Num de Cheque en la poliza {0}",itemPoliza.NumUnidenPol));
                                                }
                                                else
                                                {
                                                    if (string.IsNullOrEmpty(itemCheque.BanEmisNal))
                                                    {
                                                        missingFields.Add(string.Format("BanEmisNal en el Cheque con Num {0} en la poliza {1}",itemCheque.Num,itemPoliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(itemCheque.CtaOri))
                                                    {
                                                        missingFields.Add(string.Format("CtaOri en el Cheque con Num {0} en la poliza {1}",itemCheque.Num,itemPoliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(itemCheque.Fecha.ToString().Trim()))
                                                    {
                                                        missingFields.Add(string.Format("Fecha del Cheque con Num {0} en la poliza {1}", itemCheque.Num, itemPoliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(itemCheque.Benef))
                                                    {
                                                        missingFields.Add(string.Format("Benef del Cheque con Num {0} en la poliza {1}", itemCheque.Num, itemPoliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(itemCheque.RFC))
                                                    {
                                                        missingFields.Add(string.Format("RFC del Cheque con Num {0} en la poliza {1}", itemCheque.Num, itemPoliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(itemCheque.Monto.ToString().Trim()))
                                                    {
                                                        missingFields.Add(string.Format("Monto del Cheque con Num {0} en la poliza {1}", itemCheque.Num, itemPoliza.NumUnidenPol));
                                                    }
                                                }
                                            }
                                        }
                                        #endregion

                                        #region Transferencia
                                        if (itemTransaccion.Transferencia != null && itemTransaccion.Transferencia.Count > 0)
                                        {
                                            foreach (var itemTransferencia in itemTransaccion.Transferencia)
                                            {
                                            
                                                // Transfers have no gate: each listed field is
                                                // checked on its own, and the messages identify only
                                                // the entry. CtaOri, BancoOriExt, BancoDestExt,
                                                // Moneda and TipoCamb are not required.
                                                if (string.IsNullOrEmpty(itemTransferencia.BancoOriNal))
                                                {
                                                    missingFields.Add(string.Format("BancoOriNal de la Transferencia en la poliza {0}", itemPoliza.NumUnidenPol));
                                                }                                            

                                                if (string.IsNullOrEmpty(itemTransferencia.CtaDest))
                                                {
                                                    missingFields.Add(string.Format("CtaDest de la Transferencia en la poliza {0}", itemPoliza.NumUnidenPol));
                                                }

                                                if (string.IsNullOrEmpty(itemTransferencia.BancoDestNal))
                                                {
                                                    missingFields.Add(string.Format("BancoDestNal de la Transferencia en la poliza {0}", itemPoliza.NumUnidenPol));
                                                }

                                                if (string.IsNullOrEmpty(itemTransferencia.Fecha.ToString().Trim()))
                                                {
                                                    missingFields.Add(string.Format("Fecha de la Transferencia en la poliza {0}", itemPoliza.NumUnidenPol));
                                                }
                                            
                                                if (string.IsNullOrEmpty(itemTransferencia.Benef))
                                                {
                                                    missingFields.Add(string.Format("Benef de la Transferencia en la poliza {0}", itemPoliza.NumUnidenPol));
                                                }
                                            
                                                if (string.IsNullOrEmpty(itemTransferencia.RFC))
                                                {
                                                    missingFields.Add(string.Format("RFC de la Transferencia en la poliza {0}", itemPoliza.NumUnidenPol));
                                                }
                                            
                                                if (string.IsNullOrEmpty(itemTransferencia.Monto.ToString().Trim()))
                                                {
                                                    missingFields.Add(string.Format("Monto de la Transferencia en la poliza {0}", itemPoliza.NumUnidenPol));
                                                }
                                            }
                                        }
                                        #endregion

                                        #region OtroMetodoPago
                                        if (itemTransaccion.OtrMetodoPago != null && itemTransaccion.OtrMetodoPago.Count > 0)
                                        {
                                            foreach (var itemOtroMetodoPago in itemTransaccion.OtrMetodoPago)
                                            {
                                                // For other payment methods the gate is MetoPagoPol.
                                                // Fecha, Benef, RFC and Monto are then required, and
                                                // each message names the method.
                                                if (string.IsNullOrEmpty(itemOtroMetodoPago.MetoPagoPol))
                                                {
                                                    missingFields.Add(string.Format("MetoPagoPol en OtrMetodoPago en la poliza {0}", itemPoliza.NumUnidenPol));
                                                }
                                                else
                                                {
                                                    if (string.IsNullOrEmpty(itemOtroMetodoPago.Fecha.ToString().Trim()))
                                                    {
                                                        missingFields.Add(string.Format("Fecha del MetoPagoPol {0} en OtrMetodoPago en la poliza {1}",itemOtroMetodoPago.MetoPagoPol, itemPoliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(itemOtroMetodoPago.Benef))
                                                    {
                                                        missingFields.Add(string.Format("Benef del MetoPagoPol {0} en OtrMetodoPago en la poliza {1}",itemOtroMetodoPago.MetoPagoPol, itemPoliza.NumUnidenPol));
                                                    }
                                            
                                                    if (string.IsNullOrEmpty(itemOtroMetodoPago.RFC))
                                                    {
                                                        missingFields.Add(string.Format("RFC del MetoPagoPol {0} en OtrMetodoPago en la poliza {1}",itemOtroMetodoPago.MetoPagoPol, itemPoliza.NumUnidenPol));
                                                    }
                                            
                                                    if (string.IsNullOrEmpty(itemOtroMetodoPago.Monto.ToString().Trim()))
                                                    {
                                                        missingFields.Add(string.Format("Monto del MetoPagoPol {0} en OtrMetodoPago en la poliza {1}",itemOtroMetodoPago.MetoPagoPol, itemPoliza.NumUnidenPol));
                                                    }
                                                }
                                            }
                                        }
                                        #endregion

                                        #endregion

                                    }
                                
                                }
                                else missingFields.Add("Transaccion");
                            }

                        }
                    }
                    else missingFields.Add("Poliza");
                    #endregion
                }
                else missingFields.Add("Polizas");


                // Throws one exception whose message joins all collected items with a comma and a
                // space after the fixed prefix.
                if (missingFields.Count > 0)
                {
                    string emptyFields;
                    emptyFields = "Faltan Campos mandatorios para el Catálogo de cuentas: " + String.Join(", ", missingFields.ToArray());
                    throw (new Exception(emptyFields));
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        #endregion

        #region Métodos RepAux

        /// <summary>
        /// Serializes an auxiliary folio report, with one DetAuxFol element per entry and, inside
        /// it, its CompNal, ComprNalOtr and ComprExt elements. Nothing is validated, cleaned or
        /// signed here; Sello, noCertificado and Certificado are written from the entity as given.
        /// Values are tested through ToString().Trim(), so text made only of spaces is left out,
        /// and amounts use their default text rather than two decimals.
        /// </summary>
        public byte[] GeneraXMLRepAux(CLS_RepAux_RepAuxFol RepAux)
        {
            byte[] bytes = null;

            try
            {
                MemoryStream memStream = new MemoryStream();
                XmlTextWriter writer = new XmlTextWriter(memStream, new UTF8Encoding(false));

                // The namespace and the XSD location are kept in locals and written into the
                // root's xmlns:RepAux and xsi:schemaLocation attributes.
                string sXmlns = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/AuxiliarFolios";
                string sXsdFileLocation = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/AuxiliarFolios/AuxiliarFolios_1_2.xsd";

                writer.WriteStartDocument();
                writer.Formatting = Formatting.Indented;

                #region ESQUEMA

                // The RepAux prefix is literal in every element name and is bound by the
                // xmlns:RepAux attribute written next.
                writer.WriteStartElement("RepAux:RepAuxFol");
                writer.WriteStartAttribute("xmlns:RepAux");
                writer.WriteString(sXmlns);
                writer.WriteEndAttribute();

                writer.WriteStartAttribute("xmlns:xsi");
                writer.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                writer.WriteEndAttribute();

                writer.WriteStartAttribute("xsi:schemaLocation");
                writer.WriteString(sXsdFileLocation.Trim());
                writer.WriteEndAttribute();

                #endregion

                #region RepAuxFol_General
                // A null report writes only the root with its namespace attributes.
                if (RepAux != null)
                {
                    // Each header value is trimmed both for the test and for the written text, so
                    // stored spaces never reach the document.
                    if (!string.IsNullOrEmpty(RepAux.Version.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Version");
                        writer.WriteString(RepAux.Version.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.RFC.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("RFC");
                        writer.WriteString(RepAux.RFC.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Mes.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Mes");
                        writer.WriteString(RepAux.Mes.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Anio.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Anio");
                        writer.WriteString(RepAux.Anio.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.TipoSolicitud.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("TipoSolicitud");
                        writer.WriteString(RepAux.TipoSolicitud.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.NumOrden.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("NumOrden");
                        writer.WriteString(RepAux.NumOrden.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.NumTramite.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("NumTramite");
                        writer.WriteString(RepAux.NumTramite.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    // Sello, noCertificado and Certificado come from the caller, because this
                    // class does not compute them for this report.
                    if (!string.IsNullOrEmpty(RepAux.Sello.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Sello");
                        writer.WriteString(RepAux.Sello.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.noCertificado.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("noCertificado");
                        writer.WriteString(RepAux.noCertificado.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Certificado.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Certificado");
                        writer.WriteString(RepAux.Certificado.ToString().Trim());
                        writer.WriteEndAttribute();
                    }
                    #endregion

                    #region DetAuxFol_TODOS

                    if (RepAux.DetAuxFol != null && RepAux.DetAuxFol.Count > 0)
                    {
                        // Each item opens its own DetAuxFol element and closes it at the end of
                        // its iteration.
                        foreach (var itemDetAuxFol in RepAux.DetAuxFol)
                        {
                            writer.WriteStartElement("RepAux:DetAuxFol");
                            if(!string.IsNullOrEmpty(itemDetAuxFol.NumUnIdenPol.ToString().Trim()))
                            {
                                writer.WriteStartAttribute("NumUnIdenPol");
                                writer.WriteString(itemDetAuxFol.NumUnIdenPol.ToString().Trim());
                                writer.WriteEndAttribute();
                            }

                            if(!string.IsNullOrEmpty(itemDetAuxFol.Fecha.ToString().Trim()))
                            {
                                writer.WriteStartAttribute("Fecha");
                                // Fecha is tested through its general text and written as
                                // yyyy-MM-dd.
                                writer.WriteString(itemDetAuxFol.Fecha.ToString("yyyy-MM-dd"));
                                writer.WriteEndAttribute();
                            }

                            // The comprobante list is checked per entry, and only its matching
                            // items are written, as filtered below.
                            if (itemDetAuxFol.CompNal!=null && itemDetAuxFol.CompNal.Count>0)
                            {
                                foreach (var itemCompNal in itemDetAuxFol.CompNal)
                                {
                                    
                                // Only comprobantes whose trimmed NumPoliza text equals this
                                // entry's trimmed NumUnIdenPol are written under it. The
                                // comparison is ordinal and case-sensitive, so p1 and P1 do not
                                // match. Items that do not match are skipped without any report.
                                if (itemCompNal.NumPoliza.ToString().Trim() == itemDetAuxFol.NumUnIdenPol.ToString().Trim())
                                    {
                                        writer.WriteStartElement("RepAux:CompNal");


                                        if(!string.IsNullOrEmpty(itemCompNal.UUID_CFDI.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("UUID_CFDI");
                                            writer.WriteString(itemCompNal.UUID_CFDI.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }

                                        if (!string.IsNullOrEmpty(itemCompNal.MontoTotal.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("MontoTotal");
                                            // MontoTotal is written with its default text, so
                                            // 1234.5 stays 1234.5 here, while the journal builder
                                            // writes 1234.50.
                                            writer.WriteString(itemCompNal.MontoTotal.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        
                                        if(!string.IsNullOrEmpty(itemCompNal.RFC.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("RFC");
                                            writer.WriteString(itemCompNal.RFC.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        if(!string.IsNullOrEmpty(itemCompNal.MetPagoAux.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("MetPagoAux");
                                            writer.WriteString(itemCompNal.MetPagoAux.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        if(!string.IsNullOrEmpty(itemCompNal.Moneda.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("Moneda");
                                            writer.WriteString(itemCompNal.Moneda.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        if(!string.IsNullOrEmpty(itemCompNal.TipCambio.ToString().Trim()))
                                        {
                                            // The property TipCambio is written under the
                                            // attribute name TipCamb.
                                            writer.WriteStartAttribute("TipCamb");
                                            writer.WriteString(itemCompNal.TipCambio.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        writer.WriteEndElement();
                                    }
                                }
                            }

                            // ComprNalOtr items are written under every entry that carries them,
                            // without the NumPoliza filter applied to CompNal.
                            if (itemDetAuxFol.ComprNalOtr != null && itemDetAuxFol.ComprNalOtr.Count > 0)
                            {
                                foreach (var itemComprNalOtr in itemDetAuxFol.ComprNalOtr)
                                {
                                    writer.WriteStartElement("RepAux:ComprNalOtr");
                                    if(!string.IsNullOrEmpty(itemComprNalOtr.CFD_CBB_Serie.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("CFD_CBB_Serie");
                                        writer.WriteString(itemComprNalOtr.CFD_CBB_Serie.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    if(!string.IsNullOrEmpty(itemComprNalOtr.CFD_CBB_NumFol.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("CFD_CBB_NumFol");
                                        writer.WriteString(itemComprNalOtr.CFD_CBB_NumFol.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }

                                    if(!string.IsNullOrEmpty(itemComprNalOtr.MontoTotal.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("MontoTotal");
                                        writer.WriteString(itemComprNalOtr.MontoTotal.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }

                                    if(!string.IsNullOrEmpty(itemComprNalOtr.RFC.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("RFC");
                                        writer.WriteString(itemComprNalOtr.RFC.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }

                                    if(!string.IsNullOrEmpty(itemComprNalOtr.MetPagoAux.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("MetPagoAux");
                                        writer.WriteString(itemComprNalOtr.MetPagoAux.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    
                                    if(!string.IsNullOrEmpty(itemComprNalOtr.Moneda.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("Moneda");
                                        writer.WriteString(itemComprNalOtr.Moneda.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    
                                    if(!string.IsNullOrEmpty(itemComprNalOtr.TipCamb.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("TipCamb");
                                        writer.WriteString(itemComprNalOtr.TipCamb.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    writer.WriteEndElement();
                                }
                            }

                            if (itemDetAuxFol.CompExt != null && itemDetAuxFol.CompExt.Count > 0)
                            {
                                foreach (var itemCompExt in itemDetAuxFol.CompExt)
                                {
                                    // The list is named CompExt, but the element written is
                                    // ComprExt.
                                    writer.WriteStartElement("RepAux:ComprExt");
                                    if (!string.IsNullOrEmpty(itemCompExt.NumFactExt.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("NumFactExt");
                                        writer.WriteString(itemCompExt.NumFactExt.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    
                                    if (!string.IsNullOrEmpty(itemCompExt.TaxID.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("TaxID");
                                        writer.WriteString(itemCompExt.TaxID.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }

                                    if (!string.IsNullOrEmpty(itemCompExt.MontoTotal.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("MontoTotal");
                                        writer.WriteString(itemCompExt.MontoTotal.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }

                                    if (!string.IsNullOrEmpty(itemCompExt.MetPagoAux.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("MetPagoAux");
                                        writer.WriteString(itemCompExt.MetPagoAux.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    
                                    if (!string.IsNullOrEmpty(itemCompExt.Moneda.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("Moneda");
                                        writer.WriteString(itemCompExt.Moneda.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }

                                    if (!string.IsNullOrEmpty(itemCompExt.TipCamb.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("TipCamb");
                                        writer.WriteString(itemCompExt.TipCamb.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    writer.WriteEndElement();
                                }
                            }
                            // Closes this entry's DetAuxFol after its children, so the next entry
                            // becomes a sibling.
                            writer.WriteEndElement();
                        }
                    }
                    
                    #endregion
                }
                // Closes the root, and Close flushes the writer before the bytes are copied.
                writer.WriteEndElement();
                writer.Close();

                bytes = memStream.ToArray();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return bytes;
        }

        /// <summary>
        /// A variant of the folio report that takes the header and the entries from RepAux but the
        /// national comprobantes from the CompNal list of RepAuxEspirit, distributing them by
        /// NumPoliza. Both arguments must be non-null for anything beyond the root to be written.
        /// Only CompNal children are produced, and an exchange rate whose text is 0 is left out.
        /// </summary>
        public byte[] GeneraXMLRepAuxEspirit(CLS_RepAux_RepAuxFol RepAux, CLS_RepAux_DetAuxFol RepAuxEspirit)
        {
            byte[] bytes = null;

            try
            {
                MemoryStream memStream = new MemoryStream();
                XmlTextWriter writer = new XmlTextWriter(memStream, new UTF8Encoding(false));

                string sXmlns = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/AuxiliarFolios";
                string sXsdFileLocation = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/AuxiliarFolios/AuxiliarFolios_1_2.xsd";

                writer.WriteStartDocument();
                writer.Formatting = Formatting.Indented;

                #region ESQUEMA

                writer.WriteStartElement("RepAux:RepAuxFol");
                writer.WriteStartAttribute("xmlns:RepAux");
                writer.WriteString(sXmlns);
                writer.WriteEndAttribute();

                writer.WriteStartAttribute("xmlns:xsi");
                writer.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                writer.WriteEndAttribute();

                writer.WriteStartAttribute("xsi:schemaLocation");
                writer.WriteString(sXsdFileLocation.Trim());
                writer.WriteEndAttribute();

                #endregion

                #region RepAuxFol_General
                // If either argument is null, the header, the entries and the comprobantes are all
                // skipped, and only the bare root is written.
                if (RepAux != null && RepAuxEspirit != null)
                {
                    // The header attributes are the same as in GeneraXMLRepAux, trimmed and
                    // skipped when empty.
                    if (!string.IsNullOrEmpty(RepAux.Version.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Version");
                        writer.WriteString(RepAux.Version.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.RFC.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("RFC");
                        writer.WriteString(RepAux.RFC.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Mes.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Mes");
                        writer.WriteString(RepAux.Mes.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Anio.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Anio");
                        writer.WriteString(RepAux.Anio.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.TipoSolicitud.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("TipoSolicitud");
                        writer.WriteString(RepAux.TipoSolicitud.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.NumOrden.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("NumOrden");
                        writer.WriteString(RepAux.NumOrden.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.NumTramite.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("NumTramite");
                        writer.WriteString(RepAux.NumTramite.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Sello.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Sello");
                        writer.WriteString(RepAux.Sello.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.noCertificado.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("noCertificado");
                        writer.WriteString(RepAux.noCertificado.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Certificado.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Certificado");
                        writer.WriteString(RepAux.Certificado.ToString().Trim());
                        writer.WriteEndAttribute();
                    }
                    #endregion

                    #region DetAuxFol_General

                    // With no entries, no DetAuxFol element is opened at all, because the opening
                    // write sits inside this check.
                    if (RepAux.DetAuxFol != null && RepAux.DetAuxFol.Count > 0)
                    {
                        // The first entry reuses the element opened before the loop, and later
                        // entries open their own. Since every iteration ends by closing one
                        // element, each entry still gets a separate DetAuxFol. For three entries:
                        // one element is opened before the loop and iteration 1 closes it, then
                        // iterations 2 and 3 each open and close their own.
                        bool primerDetAuxFol = true;

                        writer.WriteStartElement("RepAux:DetAuxFol");

                        foreach (var itemDet in RepAux.DetAuxFol)
                        {
                            if (primerDetAuxFol)
                            {
                                primerDetAuxFol = false;
                                if (!string.IsNullOrEmpty(itemDet.NumUnIdenPol.ToString().Trim()))
                                {
                                    writer.WriteStartAttribute("NumUnIdenPol");
                                    writer.WriteString(itemDet.NumUnIdenPol.ToString().Trim());
                                    writer.WriteEndAttribute();
                                }
                                if (!string.IsNullOrEmpty(itemDet.Fecha.ToString().Trim()))
                                {
                                    writer.WriteStartAttribute("Fecha");
                                    writer.WriteString(itemDet.Fecha.ToString("yyyy-MM-dd"));
                                    writer.WriteEndAttribute();
                                }
                            }
                            else
                            {
                                writer.WriteStartElement("RepAux:DetAuxFol");
                                if (!string.IsNullOrEmpty(itemDet.NumUnIdenPol.ToString().Trim()))
                                {
                                    writer.WriteStartAttribute("NumUnIdenPol");
                                    writer.WriteString(itemDet.NumUnIdenPol.ToString().Trim());
                                    writer.WriteEndAttribute();
                                }
                                if (!string.IsNullOrEmpty(itemDet.Fecha.ToString().Trim()))
                                {
                                    writer.WriteStartAttribute("Fecha");
                                    writer.WriteString(itemDet.Fecha.ToString("yyyy-MM-dd"));
                                    writer.WriteEndAttribute();
                                }
                            }
                            // The whole CompNal list of RepAuxEspirit is scanned for every entry,
                            // so 10 entries and 50 comprobantes mean 500 comparisons. A
                            // comprobante whose NumPoliza matches two entries is written under
                            // both.
                            if (RepAuxEspirit.CompNal != null && RepAuxEspirit.CompNal.Count > 0)
                            {
                                foreach (var itemCompNal in RepAuxEspirit.CompNal)
                                {
                                    // The match uses the same trimmed, case-sensitive text
                                    // comparison as GeneraXMLRepAux.
                                    if(itemCompNal.NumPoliza.ToString().Trim() == itemDet.NumUnIdenPol.ToString().Trim())
                                    {
                                        writer.WriteStartElement("RepAux:CompNal");
                                        
                                        if(!string.IsNullOrEmpty(itemCompNal.UUID_CFDI.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("UUID_CFDI");
                                            writer.WriteString(itemCompNal.UUID_CFDI.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }

                                        if(!string.IsNullOrEmpty(itemCompNal.MontoTotal.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("MontoTotal");
                                            writer.WriteString(itemCompNal.MontoTotal.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }

                                        if(!string.IsNullOrEmpty(itemCompNal.RFC.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("RFC");
                                            writer.WriteString(itemCompNal.RFC.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }

                                        if(!string.IsNullOrEmpty(itemCompNal.MetPagoAux.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("MetPagoAux");
                                            writer.WriteString(itemCompNal.MetPagoAux.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }

                                        if(!string.IsNullOrEmpty(itemCompNal.Moneda.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("Moneda");
                                            writer.WriteString(itemCompNal.Moneda.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }

                                        if(!string.IsNullOrEmpty(itemCompNal.TipCambio.ToString().Trim()))
                                        {
                                            // An exchange rate whose text is exactly 0 is omitted.
                                            // Any other text, such as 1 or 17.5, is written as
                                            // TipCamb.
                                            if(itemCompNal.TipCambio.ToString().Trim() != "0")
                                            { 
                                                writer.WriteStartAttribute("TipCamb");
                                                writer.WriteString(itemCompNal.TipCambio.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                        }

                                        writer.WriteEndElement();
                                    }
                                }
                            }
                            // Closes the DetAuxFol that belongs to this iteration, whether it was
                            // opened before the loop or in the else branch.
                            writer.WriteEndElement();
                        }
                    }
                    #endregion
                }
                // Closes the root. Close flushes everything into memStream before ToArray.
                writer.WriteEndElement();
                writer.Close();

                bytes = memStream.ToArray();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return bytes;
        }

        #endregion


        #region Métodos RepAux Cuentas

        /// <summary>
        /// Serializes an auxiliary accounts report. The root carries the header attributes,
        /// followed by one Cuenta element per account with NumCta, DesCta, SaldoIni and SaldoFin.
        /// Each Cuenta holds DetalleAux elements with Fecha, NumUnIdenPol, Concepto, Debe and
        /// Haber. As with the folio report, the seal and certificate values come from the entity,
        /// and nothing is validated or signed here.
        /// </summary>
        public byte[] GeneraXMLRepAuxCuentas(CLS_AuxCts_AuxiliarCtas RepAuxCtas)
        {
            byte[] bytes = null;

            try
            {
                MemoryStream memStream = new MemoryStream();
                // UTF8Encoding(false) has no byte-order mark, so the output starts with the XML
                // declaration.
                XmlTextWriter writer = new XmlTextWriter(memStream, new UTF8Encoding(false));

                string sXmlns = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/AuxiliarCtas";
                string sXsdFileLocation = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/AuxiliarCtas/AuxiliarCtas_1_1.xsd";

                writer.WriteStartDocument();
                writer.Formatting = Formatting.Indented;

                #region ESQUEMA

                // AuxiliarCtas is used both as the prefix and as the local name of the root, and
                // is bound by the xmlns attribute written next.
                writer.WriteStartElement("AuxiliarCtas:AuxiliarCtas");
                writer.WriteStartAttribute("xmlns:AuxiliarCtas");
                writer.WriteString(sXmlns);
                writer.WriteEndAttribute();

                writer.WriteStartAttribute("xmlns:xsi");
                writer.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                writer.WriteEndAttribute();

                writer.WriteStartAttribute("xsi:schemaLocation");
                writer.WriteString(sXsdFileLocation.Trim());
                writer.WriteEndAttribute();

                #endregion

                #region RepAuxFol_General
                // A null report writes only the root with its namespace attributes.
                if (RepAuxCtas != null)
                {
                    if (!string.IsNullOrEmpty(RepAuxCtas.Version.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Version");
                        writer.WriteString(RepAuxCtas.Version.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.RFC.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("RFC");
                        writer.WriteString(RepAuxCtas.RFC.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.Mes.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Mes");
                        writer.WriteString(RepAuxCtas.Mes.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.Anio.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Anio");
                        writer.WriteString(RepAuxCtas.Anio.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.TipoSolicitud.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("TipoSolicitud");
                        writer.WriteString(RepAuxCtas.TipoSolicitud.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.NumOrden.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("NumOrden");
                        writer.WriteString(RepAuxCtas.NumOrden.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.NumTramite.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("NumTramite");
                        writer.WriteString(RepAuxCtas.NumTramite.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    // Sello, noCertificado and Certificado are written only when the caller has
                    // filled them in.
                    if (!string.IsNullOrEmpty(RepAuxCtas.Sello.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Sello");
                        writer.WriteString(RepAuxCtas.Sello.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.noCertificado.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("noCertificado");
                        writer.WriteString(RepAuxCtas.noCertificado.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.Certificado.ToString().Trim()))
                    {
                        writer.WriteStartAttribute("Certificado");
                        writer.WriteString(RepAuxCtas.Certificado.ToString().Trim());
                        writer.WriteEndAttribute();
                    }
                    #endregion

                    #region Cuenta_TODOS

                    if (RepAuxCtas.Cuenta != null && RepAuxCtas.Cuenta.Count > 0)
                    {
                        // Each account opens its own Cuenta element, and its attributes are
                        // written into it.
                        foreach (var itemCuenta in RepAuxCtas.Cuenta)
                        {
                            writer.WriteStartElement("AuxiliarCtas:Cuenta");
                            if(!string.IsNullOrEmpty(itemCuenta.NumCta.ToString().Trim()))
                            {
                                writer.WriteStartAttribute("NumCta");
                                writer.WriteString(itemCuenta.NumCta.ToString().Trim());
                                writer.WriteEndAttribute();
                            }
                            
                            if(!string.IsNullOrEmpty(itemCuenta.DesCta.ToString().Trim()))
                            {
                                writer.WriteStartAttribute("DesCta");
                                writer.WriteString(itemCuenta.DesCta.ToString().Trim());
                                writer.WriteEndAttribute();
                            }
                            
                            if(!string.IsNullOrEmpty(itemCuenta.SaldoIni.ToString().Trim()))
                            {
                                writer.WriteStartAttribute("SaldoIni");
                                // Balances are written with their default text, not with two
                                // decimals.
                                writer.WriteString(itemCuenta.SaldoIni.ToString().Trim());
                                writer.WriteEndAttribute();
                            }
                            
                            if(!string.IsNullOrEmpty(itemCuenta.SaldoFin.ToString().Trim()))
                            {
                                writer.WriteStartAttribute("SaldoFin");
                                writer.WriteString(itemCuenta.SaldoFin.ToString().Trim());
                                writer.WriteEndAttribute();
                            }

                            if (itemCuenta.DetalleAux != null && itemCuenta.DetalleAux.Count > 0)
                            {
                                // Likewise, each detail line of the account gets its own
                                // DetalleAux element.
                                foreach (var itemDetalleAux in itemCuenta.DetalleAux)
                                {
                                    writer.WriteStartElement("AuxiliarCtas:DetalleAux");
                                    if(!string.IsNullOrEmpty(itemDetalleAux.Fecha.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("Fecha");
                                        // The detail date is written as yyyy-MM-dd whenever it has
                                        // any text form.
                                        writer.WriteString(itemDetalleAux.Fecha.ToString("yyyy-MM-dd").Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    
                                    if(!string.IsNullOrEmpty(itemDetalleAux.NumUnIdenPol.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("NumUnIdenPol");
                                        writer.WriteString(itemDetalleAux.NumUnIdenPol.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    
                                    if(!string.IsNullOrEmpty(itemDetalleAux.Concepto.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("Concepto");
                                        writer.WriteString(itemDetalleAux.Concepto.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    
                                    if(!string.IsNullOrEmpty(itemDetalleAux.Debe.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("Debe");
                                        // Debe and Haber are written with their default text, so a
                                        // value of 0 is still written, as 0.
                                        writer.WriteString(itemDetalleAux.Debe.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    
                                    if(!string.IsNullOrEmpty(itemDetalleAux.Haber.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("Haber");
                                        writer.WriteString(itemDetalleAux.Haber.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    writer.WriteEndElement();
                                }
                            }
                            // Closes this account's Cuenta element once all of its detail lines
                            // are written.
                            writer.WriteEndElement();
                        }
                    }
                    
                    #endregion
                }
                // Closes the root. Close then flushes the writer so ToArray sees every byte.
                writer.WriteEndElement();
                writer.Close();

                bytes = memStream.ToArray();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return bytes;
        }
        #endregion

        #region Métodos utilitarios

        /// <summary>
        /// Appends a value to the current chain only when it is not null or empty, trimming it
        /// first. A value made only of spaces passes the test and is added as an empty string,
        /// which shows up as two adjacent pipes: 1.1, then two spaces, then R1 gives ||1.1||R1||.
        /// </summary>
        private void AddToList(String field)
        {
            if (!String.IsNullOrEmpty(field))
            {
                _fields.Add(field.Trim());
            }
        }

        #endregion
    }
}

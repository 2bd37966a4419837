/*
 * Turns accounting entities into SAT electronic-accounting XML documents, each returned as a byte
 * array written by an XmlTextWriter into a MemoryStream. For the chart of accounts, the trial
 * balance and the journal entries, a GeneraContabilidadElectronica method looks up the active
 * certificate and rejects an expired one. It then chains the mandatory-field check, character
 * cleaning, original-string builder and signature before handing the entity to the matching
 * GeneraXML writer. The three auxiliary-report writers only serialise what their entities already
 * hold. The original-string builders share the _fields list through AddToList, and every writer
 * and validator passes its exceptions on to the caller.
 */
using Cryptography.Components;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer
{
    using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;
    using LORVAVEX.MINETRA.Satelites.Dalvatix;

    /// <summary>
    /// Builds the electronic accounting XML files (chart of accounts, trial balance, journal
    /// entries and auxiliary reports). Each full flow fills in the certificate fields, checks the
    /// mandatory fields, cleans the text, builds the original string, signs it and then writes the
    /// XML. One instance keeps the original-string fields in _fields between calls, so it should
    /// not build two original strings at the same time.
    /// </summary>
    public class CLS_ContabilidadHandlerBAL
    {
        /// <summary>
        /// This holds the fields of the original string that is being built. Every GeneraCadena
        /// method replaces it with a new list before it adds anything, so values from an earlier
        /// document never leak into the next one.
        /// </summary>
        private List<string> _fields;
        /// <summary>
        /// This is the helper that removes special characters. Every VerificaCaracteresEspeciales
        /// method goes through it, so the XML and the original string see the same cleaned text.
        /// </summary>
        CLS_ContabilidadHandler13BAL ContabilidadElectronica13 = new CLS_ContabilidadHandler13BAL();

        /// <summary>
        /// _fields is created here so that it is never null on this instance, even before the first
        /// original string is built. Each GeneraCadena method still replaces it with a fresh list
        /// of its own.
        /// </summary>
        public CLS_ContabilidadHandlerBAL()
        {
            this._fields = new List<string>();
        }

        /// <summary>
        /// This produces the signed chart-of-accounts XML. The steps must run in this order:
        /// certificate fields, mandatory check, character cleaning, original string, seal, XML. The
        /// seal is computed over the cleaned values that the XML then writes, so reordering them
        /// would make the seal stop matching the file.
        /// </summary>
        public byte[] GeneraContabilidadElectronicaCatalogo(CLS_CatalogoEntity Catalogo)
        {
            // The flag turns true only after the expiry check has passed. No exception is raised
            // when there is no active certificate at all. In that case the method goes straight to
            // writing the XML.
            bool isValidCertificate = false;

            try
            {
                // The certificado BAL and the cryptography object are created anew on every call,
                // so this instance keeps no certificate state from one document to the next.
                CLS_CertificadoBAL certificadoBAL = new CLS_CertificadoBAL();
                // The active certificate is looked up for today's date. The same date is compared
                // with the key file's expiry date a few lines below.
                CLS_CertificadoInfo certificadoActivo = certificadoBAL.GetCertificadoActivo(DateTime.Today);
                FirebirdCryptography fbc = new FirebirdCryptography();

                // A null result means that no certificate is active for today. The whole
                // certificate block is then skipped, and the flag stays false.
                if (certificadoActivo != null)
                {
                    // The key length is set on fbc before fbc reads the key file. The same object
                    // therefore carries it into both the expiry lookup and the signature further
                    // down.
                    fbc.PrivateKeySize = certificadoActivo.PrivateKeyLength;
                    // The key file is restored from the database before it is needed. Both the
                    // expiry check and the signature read it.
                    certificadoActivo.ResultKeyFile = certificadoBAL.RestoreCertificadoFileFromDb(certificadoActivo);

                    DateTime noCertExpiryDate = fbc.GetDateOfExpiry(certificadoActivo.ResultKeyFile);
                    // The certificate counts as expired on its expiry day itself, because the test
                    // is >= and not >. For example, with an expiry of the 10th, signing on the
                    // 10th already throws.
                    if (DateTime.Today >= noCertExpiryDate)
                    {
                        // Throwing here leaves the entity untouched, because noCertificado,
                        // Certificado, CadenaOriginal and Sello are only assigned further down. No
                        // XML is produced either, since the writer call comes after the try block.
                        throw new Exception("Certificado Expiro");
                    }

                    isValidCertificate = true;
                }


                // The entity is filled and signed only when a certificate passed the checks.
                // Otherwise the XML below is written from whatever the entity already holds.
                if (isValidCertificate)
                {
                    // The serial number and certificate data are set before the cleaning step, so
                    // they pass through EliminaCaracteresEspeciales like the caller's own fields.
                    Catalogo.noCertificado = certificadoActivo.SerialNumber;
                    // These two assignments overwrite whatever serial number and certificate data
                    // the caller may already have placed on the entity.
                    Catalogo.Certificado = certificadoActivo.Data;

                    // Validation runs before cleaning. A value that only becomes empty after
                    // cleaning is therefore not reported here.
                    VerificarCamposMandatoriosCatalogo(Catalogo);
                    // The cleaner changes the entity in place and returns the same object. The
                    // reassignment therefore keeps the very reference that the XML writer receives
                    // at the end.
                    Catalogo = VerificaCaracteresEspecialesCatalogo(Catalogo);
                    // The original string must be built after cleaning so that it uses exactly the
                    // text the XML will contain.
                    Catalogo.CadenaOriginal = GeneraCadenaCatalogo(Catalogo);
                    // The seal is computed from the original string with the restored key file and
                    // is stored on the entity. GeneraXMLCatalogo then writes it as the Sello
                    // attribute.
                    Catalogo.Sello = fbc.EncryptDataSHA1(Catalogo.CadenaOriginal, certificadoActivo.ResultKeyFile);
                }
            }
            catch (Exception ex)
            {
                // A failure in the lookup, the expiry check, validation, cleaning or signing
                // leaves the method here, before any XML is written.
                throw ex;
            }

            //XML Output in bytes[]
            return GeneraXMLCatalogo(Catalogo);

        }

        /// <summary>
        /// This writes the chart of accounts as XML. Optional attributes are written only when they
        /// have a value. It can also be called on its own with an entity that was already signed.
        /// </summary>
        public byte[] GeneraXMLCatalogo(CLS_CatalogoEntity Catalogo)
         {

            byte[] xml = null;

            // Catalogo must not be null when this writer is called on its own. Its properties are
            // read without a guard, so the first read throws and the exception is passed on to the
            // caller.
            try
            {
                // The whole document is built in memory. Its bytes are copied out only after the
                // writer has been closed.
                System.IO.MemoryStream mStream = new System.IO.MemoryStream();

                // Encoding.UTF8 writes a byte-order mark at the start of the output. The other XML
                // builders in this class use UTF8Encoding(false), which writes none.
                XmlTextWriter xmlW = new XmlTextWriter(mStream, System.Text.Encoding.UTF8);
                // The XML declaration is written first and names the encoding that the writer was
                // constructed with.
                xmlW.WriteStartDocument();

                // Indentation is switched on before the first element, so the whole document comes
                // out indented.
                xmlW.Formatting = System.Xml.Formatting.Indented;
                //Catalogo
                xmlW.WriteStartElement("catalogocuentas:" + "Catalogo");
                // The namespaces are declared as plain attributes. The prefix on every element
                // name, catalogocuentas here, has to match the prefix in this attribute name. If
                // one were renamed without the other, the output would carry an undeclared prefix.
                xmlW.WriteStartAttribute("xmlns:" + "catalogocuentas");
                xmlW.WriteString(@"www.sat.gob.mx/esquemas/ContabilidadE/1_1/CatalogoCuentas");
                xmlW.WriteEndAttribute();
                xmlW.WriteStartAttribute("xmlns:" + "xsi");
                xmlW.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                xmlW.WriteEndAttribute();

                // The literal starts with a space because of the concatenation. The Trim below
                // removes it, leaving "namespace-uri xsd-location" as one pair.
                string schemaVer = @"" +
                                @" www.sat.gob.mx/esquemas/ContabilidadE/1_1/CatalogoCuentas http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/CatalogoCuentas/CatalogoCuentas_1_1.xsd";

                // schemaLocation holds the namespace and its xsd location as one pair separated by
                // a space.
                xmlW.WriteStartAttribute("xsi:" + "schemaLocation");
                xmlW.WriteString(schemaVer.Trim());
                xmlW.WriteEndAttribute();

                // The header attributes come out in the order Version, RFC, Mes, Anio, Sello,
                // noCertificado, Certificado. GeneraCadenaCatalogo reads the first four of these
                // in the same order.
                if (!string.IsNullOrEmpty(Catalogo.Version))
                {
                    xmlW.WriteStartAttribute("Version");
                    xmlW.WriteString(Catalogo.Version);
                    xmlW.WriteEndAttribute();
                }

                if (!string.IsNullOrEmpty(Catalogo.RFC))
                {
                    // The writer escapes characters such as & and < inside attribute values. The
                    // XML text can therefore differ from the original string while still decoding
                    // to exactly the value that was sealed.
                    xmlW.WriteStartAttribute("RFC");
                    xmlW.WriteString(Catalogo.RFC);
                    xmlW.WriteEndAttribute();
                }

                // WriteValue on a string writes the text unchanged apart from escaping, just as
                // WriteString does.
                if (!string.IsNullOrEmpty(Catalogo.Mes))
                {
                    xmlW.WriteStartAttribute("Mes");
                    xmlW.WriteValue(Catalogo.Mes);
                    xmlW.WriteEndAttribute();
                }

                // Ano is written as a typed value here. The original string uses Ano.ToString()
                // for the same field.
                if (!string.IsNullOrEmpty(Catalogo.Ano.ToString()))
                {
                    // The attribute is named Anio, while the property it reads is Ano.
                    xmlW.WriteStartAttribute("Anio");
                    xmlW.WriteValue(Catalogo.Ano);
                    xmlW.WriteEndAttribute();
                }

                // Sello, noCertificado and Certificado are written to the XML but are never part
                // of the original string, because the seal cannot cover itself.
                if (!string.IsNullOrEmpty(Catalogo.Sello))
                {
                    // When this writer is called on its own with an entity that was never signed,
                    // Sello is empty and the attribute is simply left out. The same goes for the
                    // two certificate attributes.
                    xmlW.WriteStartAttribute("Sello");
                    xmlW.WriteValue(Catalogo.Sello);
                    xmlW.WriteEndAttribute();
                }

                if (!string.IsNullOrEmpty(Catalogo.noCertificado))
                {
                    xmlW.WriteStartAttribute("noCertificado");
                    xmlW.WriteValue(Catalogo.noCertificado);
                    xmlW.WriteEndAttribute();
                }

                if (!string.IsNullOrEmpty(Catalogo.Certificado))
                {
                    xmlW.WriteStartAttribute("Certificado");
                    xmlW.WriteValue(Catalogo.Certificado);
                    xmlW.WriteEndAttribute();
                }

                // When Ctas is null or empty, no Ctas child elements are written. The mandatory
                // check in the full flow rejects that case before the XML is built.
                if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                {
                    // Each account becomes its own Ctas element. The attributes are written in the
                    // same order in which GeneraCadenaCatalogo adds them to the original string.
                    foreach (CLS_CtasEntity ctas in Catalogo.Ctas)
                    {
                        //Ctas
                        xmlW.WriteStartElement("catalogocuentas:" + "Ctas");

                        // Each account attribute is skipped when it is empty, just as
                        // GeneraCadenaCatalogo skips it. A value that is missing from the element
                        // is therefore also missing from the original string, and the seal still
                        // lines up with the file.
                        if (!string.IsNullOrEmpty(ctas.CodAgrup))
                        {
                            xmlW.WriteStartAttribute("CodAgrup");
                            xmlW.WriteString(ctas.CodAgrup);
                            xmlW.WriteEndAttribute();
                        }
                        if (!string.IsNullOrEmpty(ctas.NumCta))
                        {
                            xmlW.WriteStartAttribute("NumCta");
                            xmlW.WriteString(ctas.NumCta);
                            xmlW.WriteEndAttribute();
                        }
                        if (!string.IsNullOrEmpty(ctas.Desc))
                        {
                            xmlW.WriteStartAttribute("Desc");
                            xmlW.WriteString(ctas.Desc);
                            xmlW.WriteEndAttribute();
                        }
                        if (!string.IsNullOrEmpty(ctas.SubCtaDe))
                        {
                            xmlW.WriteStartAttribute("SubCtaDe");
                            xmlW.WriteString(ctas.SubCtaDe);
                            xmlW.WriteEndAttribute();
                        }
                        // Nivel is written as a typed value, while the original string uses the
                        // ToString() text of the same field.
                        if (!string.IsNullOrEmpty(ctas.Nivel.ToString()))
                        {
                            xmlW.WriteStartAttribute("Nivel");
                            xmlW.WriteValue(ctas.Nivel);
                            xmlW.WriteEndAttribute();
                        }
                        if (!string.IsNullOrEmpty(ctas.Natur))
                        {
                            xmlW.WriteStartAttribute("Natur");
                            xmlW.WriteString(ctas.Natur);
                            xmlW.WriteEndAttribute();
                        }

                        // This closes the current Ctas element. Without it, the next account would
                        // be nested inside this one.
                        xmlW.WriteEndElement();
                    }
                }


                // This closes the root Catalogo element.
                xmlW.WriteEndElement();
                // Close flushes the writer into the stream. ToArray still works after the
                // MemoryStream is closed, so reading the bytes after Close is valid.
                xmlW.Close();

                xml = mStream.ToArray();
            }
            catch (Exception e)
            {
                // Writer errors are passed on to the caller. xml is returned only after a complete
                // document has been written and copied out.
                throw e;
            }

            return xml;
        }

        /// <summary>
        /// This cleans special characters on the header and on every account's text fields. The
        /// entity is changed in place and also returned.
        /// </summary>
        public CLS_CatalogoEntity VerificaCaracteresEspecialesCatalogo(CLS_CatalogoEntity Catalogo)
        {
            // A null entity is returned as null, with no change.
            if (Catalogo != null)
            {

                // The header fields are passed through even when they are null or empty. The
                // account fields below are cleaned only when they have a value.
                Catalogo.Version = ContabilidadElectronica13.EliminaCaracteresEspeciales(Catalogo.Version);
                // In the full flow these two values were just copied from the certificate. The
                // certificate data therefore passes through the same cleaner as the user's own
                // fields.
                Catalogo.noCertificado = ContabilidadElectronica13.EliminaCaracteresEspeciales(Catalogo.noCertificado);
                Catalogo.Certificado = ContabilidadElectronica13.EliminaCaracteresEspeciales(Catalogo.Certificado);
                Catalogo.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(Catalogo.RFC);

                if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                {
                    foreach (CLS_CtasEntity cta in Catalogo.Ctas)
                    {
                        // Only the five text fields of each account go through the cleaner. Nivel
                        // is not touched.
                        if (!string.IsNullOrEmpty(cta.CodAgrup)) { cta.CodAgrup = ContabilidadElectronica13.EliminaCaracteresEspeciales(cta.CodAgrup); }
                        if (!string.IsNullOrEmpty(cta.NumCta)) { cta.NumCta = ContabilidadElectronica13.EliminaCaracteresEspeciales(cta.NumCta); }
                        if (!string.IsNullOrEmpty(cta.Desc)) { cta.Desc = ContabilidadElectronica13.EliminaCaracteresEspeciales(cta.Desc); }
                        if (!string.IsNullOrEmpty(cta.SubCtaDe)) { cta.SubCtaDe = ContabilidadElectronica13.EliminaCaracteresEspeciales(cta.SubCtaDe); }
                        if (!string.IsNullOrEmpty(cta.Natur)) { cta.Natur = ContabilidadElectronica13.EliminaCaracteresEspeciales(cta.Natur); }
                    }
                }
            }

            // The same object that came in is returned.
            return Catalogo;
        }

        /// <summary>
        /// This builds the original string for the chart of accounts. Empty values are skipped and
        /// every value is trimmed. For example, Version "1.1", RFC "AAA010101AAA", Mes "01", Ano
        /// 2015 and one account (CodAgrup "100", NumCta "1000", Desc "Caja", Nivel 1, Natur "D")
        /// give "||1.1|AAA010101AAA|01|2015|100|1000|Caja|1|D||".
        /// </summary>
        public string GeneraCadenaCatalogo(CLS_CatalogoEntity Catalogo)
        {
            string cadena = null;

            try
            {
                // The list is reset so that a previous call on this instance cannot leave fields
                // behind.
                this._fields = new List<string>();

                // The header values go in first, in the order Version, RFC, Mes, Ano. This is the
                // same order the XML writer uses for its attributes.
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

                if (!string.IsNullOrEmpty(Catalogo.Ano.ToString()))
                {
                    AddToList(Catalogo.Ano.ToString());
                }

                // The accounts are added in list order, and inside each account in a fixed field
                // order. That order has to match the attribute order written by GeneraXMLCatalogo.
                if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                {
                    foreach (CLS_CtasEntity ctas in Catalogo.Ctas)
                    {
                        // Within one account the order is CodAgrup, NumCta, Desc, SubCtaDe, Nivel,
                        // Natur. An account without SubCtaDe contributes only five fields, as in
                        // the summary example.
                        if (!string.IsNullOrEmpty(ctas.CodAgrup))
                        {
                            AddToList(ctas.CodAgrup);
                        }

                        if (!string.IsNullOrEmpty(ctas.NumCta))
                        {
                            AddToList(ctas.NumCta);
                        }

                        if (!string.IsNullOrEmpty(ctas.Desc))
                        {
                            AddToList(ctas.Desc);
                        }

                        if (!string.IsNullOrEmpty(ctas.SubCtaDe))
                        {
                            AddToList(ctas.SubCtaDe);
                        }

                        if (!string.IsNullOrEmpty(ctas.Nivel.ToString()))
                        {
                            AddToList(ctas.Nivel.ToString());
                        }

                        if (!string.IsNullOrEmpty(ctas.Natur))
                        {
                            AddToList(ctas.Natur);
                        }
                    }
                }

                // The fields are joined with "|" and wrapped in "||" at both ends. With no fields
                // at all, the result is "||||".
                cadena = string.Concat("||", string.Join("|", this._fields.ToArray()), "||");
            }

            catch (Exception e)
            {
                // When this is called on its own with a null Catalogo, the first property read
                // throws, and the exception is passed on from here.
                throw e;
            }

            return cadena;
        }

        /// <summary>
        /// This collects every missing mandatory field and then throws once with all of them joined
        /// by ", ". It throws when the catalogue itself is null or when there are no accounts.
        /// </summary>
        public void VerificarCamposMandatoriosCatalogo(CLS_CatalogoEntity Catalogo)
        {

            try
            {
                // Messages are collected in the order the checks run, header first and then
                // accounts, so the final message lists the problems in that order.
                List<string> camposMandatorios = new List<string>();

                // A null catalogue produces only the message Catalogo, and no other check runs.
                if (Catalogo != null)
                {
                    // These are compared with string.Empty and not with IsNullOrEmpty, so a null
                    // value does not count as missing here.
                    if (Catalogo.Version == string.Empty)
                    {
                        camposMandatorios.Add("Version");
                    }

                    if (Catalogo.Mes == string.Empty)
                    {
                        camposMandatorios.Add("Mes");
                    }

                    if (Catalogo.Ano.ToString() == string.Empty)
                    {
                        camposMandatorios.Add("Año");
                    }

                    if (Catalogo.RFC == string.Empty)
                    {
                        camposMandatorios.Add("RFC");
                    }

                    // An account list that is null or empty produces the message Ctas. That is
                    // what stops the full flow from sealing a catalogue with no accounts.
                    if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                    {
                        foreach (CLS_CtasEntity cta in Catalogo.Ctas)
                        {
                            // The first account without a NumCta stops the loop. Accounts after it
                            // are not checked, and only one generic message is added for the whole
                            // case.
                            if (cta.NumCta == string.Empty)
                            {
                                camposMandatorios.Add("Dentro de Ctas existen algunos sin NumCta");
                                break;
                            }

                            if (cta.CodAgrup == string.Empty)
                            {
                                // The other messages name the account by its NumCta so the user
                                // can locate it.
                                camposMandatorios.Add(string.Format("CodAgrup de la cuenta {0}", cta.NumCta));
                            }

                            // Each remaining check adds its own message. One account that is
                            // missing both CodAgrup and Desc therefore produces two entries, both
                            // naming that account's NumCta.
                            if (cta.Desc == string.Empty)
                            {
                                camposMandatorios.Add(string.Format("La Descripción de la cuenta {0}", cta.NumCta));
                            }

                            if (cta.Nivel.ToString() == string.Empty)
                            {
                                camposMandatorios.Add(string.Format("Nivel de la cuenta {0}", cta.NumCta));
                            }

                            if (cta.Natur.ToString() == string.Empty)
                            {
                                camposMandatorios.Add(string.Format("Naturaleza de la cuenta {0}", cta.NumCta));
                            }
                        }
                    }
                    else
                    {
                        camposMandatorios.Add("Ctas");
                    }
                }
                else
                {
                    camposMandatorios.Add("Catalogo");
                }

                // Nothing is thrown when no field is missing.
                if (camposMandatorios.Count > 0)
                {
                    // For example, an empty Version and an empty RFC with valid accounts give
                    // "Faltan Campos mandatorios para el Catálogo de cuentas: Version, RFC".
                    throw new Exception("Faltan Campos mandatorios para el Catálogo de cuentas: " + string.Join(", ", camposMandatorios.ToArray()));
                }

            }
            catch (Exception e)
            {
                throw e;
            }

        }

        //Balanza
        public byte[] GeneraContabilidadElectronicaBalanza(CLS_BalanzaEntity Balanza)
        {
            // As in the catalogue flow, the flag only turns true once an active certificate has
            // passed the expiry check. Without one, the balance goes to the writer exactly as the
            // caller built it.
            bool isValidCertificate = false;

            try
            {
                // A new certificado BAL and a new cryptography object are made for this call, so
                // nothing from an earlier document's certificate is reused.
                CLS_CertificadoBAL certificadoBAL = new CLS_CertificadoBAL();
                CLS_CertificadoInfo certificadoActivo = certificadoBAL.GetCertificadoActivo(DateTime.Today);
                FirebirdCryptography fbc = new FirebirdCryptography();

                // Without an active certificate the balance is not validated, cleaned or sealed,
                // and its XML is written from the caller's values.
                if (certificadoActivo != null)
                {
                    fbc.PrivateKeySize = certificadoActivo.PrivateKeyLength;
                    // The key file is restored from the database before the expiry date is read
                    // from it. The same restored file later signs the original string.
                    certificadoActivo.ResultKeyFile = certificadoBAL.RestoreCertificadoFileFromDb(certificadoActivo);

                    DateTime noCertExpiryDate = fbc.GetDateOfExpiry(certificadoActivo.ResultKeyFile);
                    // The certificate counts as expired on its expiry day, because the test uses
                    // >=.
                    if (DateTime.Today >= noCertExpiryDate)
                    {
                        throw new Exception("Certificado Expiro");
                    }

                    isValidCertificate = true;
                }


                if (isValidCertificate)
                {
                    // The certificate's serial number and data overwrite the caller's values
                    // before validation runs, so the cleaner handles them too.
                    Balanza.noCertificado = certificadoActivo.SerialNumber;
                    Balanza.Certificado = certificadoActivo.Data;

                    // Validation runs before cleaning, so a value that only becomes empty after
                    // cleaning is not reported.
                    VerificarCamposMandatoriosBalanza(Balanza);
                    Balanza = VerificaCaracteresEspecialesBalanza(Balanza);
                    // The original string is built after cleaning so it matches the text written
                    // to the XML.
                    Balanza.CadenaOriginal = GeneraCadenaBalanza(Balanza);
                    // The seal is computed over the cleaned original string and stored on the
                    // entity. GeneraXMLBalanza then writes it as the Sello attribute.
                    Balanza.Sello = fbc.EncryptDataSHA1(Balanza.CadenaOriginal, certificadoActivo.ResultKeyFile);
                }
            }
            catch (Exception ex)
            {
                // An expired certificate, missing fields or a signing failure all leave the method
                // here, without any XML.
                throw ex;
            }

            //XML Output in bytes[]
            return GeneraXMLBalanza(Balanza);

        }

        /// <summary>
        /// This writes the trial balance as XML without a byte-order mark. Optional attributes
        /// appear only when they have a value.
        /// </summary>
        public byte[] GeneraXMLBalanza(CLS_BalanzaEntity Balanza)
        {
            byte[] xml = null;

            try
            {
                // The document is built in memory and copied out only after the writer is closed.
                System.IO.MemoryStream mStream = new System.IO.MemoryStream();

                // UTF8Encoding(false) writes no byte-order mark at the start of the output.
                XmlTextWriter xmlW = new XmlTextWriter(mStream, new UTF8Encoding(false));
                xmlW.WriteStartDocument();

                xmlW.Formatting = System.Xml.Formatting.Indented;
                //Balanza
                xmlW.WriteStartElement("BCE:" + "Balanza");
                // The BCE prefix declared here is the prefix that every element name in this
                // document uses, so the two must be changed together.
                xmlW.WriteStartAttribute("xmlns:" + "BCE");
                xmlW.WriteString(@"www.sat.gob.mx/esquemas/ContabilidadE/1_1/BalanzaComprobacion");
                xmlW.WriteEndAttribute();
                xmlW.WriteStartAttribute("xmlns:" + "xsi");
                xmlW.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                xmlW.WriteEndAttribute();

                string schemaVer = @"" +
                                @" www.sat.gob.mx/esquemas/ContabilidadE/1_1/BalanzaComprobacion http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/BalanzaComprobacion/BalanzaComprobacion_1_1.xsd";
                // schemaLocation carries the balance namespace followed by its xsd location, as
                // one trimmed pair.
                xmlW.WriteStartAttribute("xsi:" + "schemaLocation");
                xmlW.WriteString(schemaVer.Trim());
                xmlW.WriteEndAttribute();

                // The header attributes follow the order Version, RFC, Mes, Anio, TipoEnvio and
                // FechaModBal. GeneraCadenaBalanza adds them in that same order.
                if (!string.IsNullOrEmpty(Balanza.Version))
                {
                    xmlW.WriteStartAttribute("Version");
                    xmlW.WriteString(Balanza.Version);
                    xmlW.WriteEndAttribute();
                }

                if (!string.IsNullOrEmpty(Balanza.RFC))
                {
                    xmlW.WriteStartAttribute("RFC");
                    xmlW.WriteString(Balanza.RFC);
                    xmlW.WriteEndAttribute();
                }

                if (!string.IsNullOrEmpty(Balanza.Mes))
                {
                    xmlW.WriteStartAttribute("Mes");
                    xmlW.WriteValue(Balanza.Mes);
                    xmlW.WriteEndAttribute();
                }

                // Anio is written from the property Ano, as a typed value.
                if (!string.IsNullOrEmpty(Balanza.Ano.ToString()))
                {
                    xmlW.WriteStartAttribute("Anio");
                    xmlW.WriteValue(Balanza.Ano);
                    xmlW.WriteEndAttribute();
                }

                // TipoEnvio is written before FechaModBal, because whether the date appears at all
                // depends on TipoEnvio.
                if (!string.IsNullOrEmpty(Balanza.TipoEnvio))
                {
                    xmlW.WriteStartAttribute("TipoEnvio");
                    xmlW.WriteValue(Balanza.TipoEnvio);
                    xmlW.WriteEndAttribute();
                }

                // FechaModBal is written only when TipoEnvio is "C", compared without regard to
                // case, and the date is later than 1900-01-01. A default or placeholder date is
                // therefore left out. GeneraCadenaBalanza uses the same condition, so the XML and
                // the seal agree.
                if (string.Compare(Balanza.TipoEnvio, "C", true) == 0)
                {
                    // For example, TipoEnvio "c" with FechaModBal 2015-03-05 writes
                    // FechaModBal="2015-03-05". TipoEnvio "N" never writes the date, whatever it
                    // holds. TipoEnvio "C" with a date of exactly 1900-01-01 writes none either,
                    // because the test asks for a later date.
                    if (!string.IsNullOrEmpty(Balanza.FechaModBal.ToString()) && Balanza.FechaModBal > new DateTime(1900, 1, 1))
                    {
                        xmlW.WriteStartAttribute("FechaModBal");
                        // The date is written as yyyy-MM-dd. For example, 5 March 2015 becomes
                        // "2015-03-05".
                        xmlW.WriteValue(Balanza.FechaModBal.ToString("yyyy-MM-dd"));
                        xmlW.WriteEndAttribute();
                    }
                }

                // Sello is present only when the entity has been signed, either by the full flow
                // or by a caller that set it beforehand.
                if (!string.IsNullOrEmpty(Balanza.Sello))
                {
                    xmlW.WriteStartAttribute("Sello");
                    xmlW.WriteValue(Balanza.Sello);
                    xmlW.WriteEndAttribute();
                }

                if (!string.IsNullOrEmpty(Balanza.noCertificado))
                {
                    xmlW.WriteStartAttribute("noCertificado");
                    xmlW.WriteValue(Balanza.noCertificado);
                    xmlW.WriteEndAttribute();
                }

                if (!string.IsNullOrEmpty(Balanza.Certificado))
                {
                    xmlW.WriteStartAttribute("Certificado");
                    xmlW.WriteValue(Balanza.Certificado);
                    xmlW.WriteEndAttribute();
                }

                // Each BCECtas entry becomes its own Ctas element, with its attributes in the
                // order the original string uses.
                if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                {
                    // An account list that is null or empty leaves the Balanza element without
                    // children. In the full flow, the mandatory check has already rejected that
                    // case.
                    foreach (CLS_BCECuentasEntity ctas in Balanza.BCECtas)
                    {
                        //Ctas
                        xmlW.WriteStartElement("BCE:" + "Ctas");

                        // NumCta is the only text attribute of an account, and it is also the only
                        // account field that the cleaner changes.
                        if (!string.IsNullOrEmpty(ctas.NumCta))
                        {
                            xmlW.WriteStartAttribute("NumCta");
                            xmlW.WriteString(ctas.NumCta);
                            xmlW.WriteEndAttribute();
                        }
                        if (!string.IsNullOrEmpty(ctas.SaldoIni.ToString()))
                        {
                            xmlW.WriteStartAttribute("SaldoIni");
                            // The amounts are written as typed values. The original string uses
                            // the ToString() of the same fields.
                            xmlW.WriteValue(ctas.SaldoIni);
                            xmlW.WriteEndAttribute();
                        }
                        if (!string.IsNullOrEmpty(ctas.Debe.ToString()))
                        {
                            xmlW.WriteStartAttribute("Debe");
                            xmlW.WriteValue(ctas.Debe);
                            xmlW.WriteEndAttribute();
                        }
                        if (!string.IsNullOrEmpty(ctas.Haber.ToString()))
                        {
                            xmlW.WriteStartAttribute("Haber");
                            xmlW.WriteValue(ctas.Haber);
                            xmlW.WriteEndAttribute();
                        }
                        if (!string.IsNullOrEmpty(ctas.SaldoFin.ToString()))
                        {
                            xmlW.WriteStartAttribute("SaldoFin");
                            xmlW.WriteValue(ctas.SaldoFin);
                            xmlW.WriteEndAttribute();
                        }

                        // This closes the account's Ctas element, so the next account becomes its
                        // sibling rather than its child.
                        xmlW.WriteEndElement();
                    }
                }

                // This closes the root Balanza element. Every element opened above has been closed
                // by this point.
                xmlW.WriteEndElement();
                // Closing the writer flushes the remaining output into the stream before ToArray
                // copies it.
                xmlW.Close();

                xml = mStream.ToArray();
            }
            catch (Exception e)
            {
                throw e;
            }

            return xml;
        }

        /// <summary>
        /// This cleans the header text fields and each account's NumCta. The amounts are not text,
        /// so they are not touched.
        /// </summary>
        public CLS_BalanzaEntity VerificaCaracteresEspecialesBalanza(CLS_BalanzaEntity Balanza)
        {
            // A null balance is returned as null.
            if (Balanza != null)
            {

                // The header values are cleaned even when they are null or empty. Mes and
                // TipoEnvio are not passed through the cleaner.
                Balanza.Version = ContabilidadElectronica13.EliminaCaracteresEspeciales(Balanza.Version);
                Balanza.noCertificado = ContabilidadElectronica13.EliminaCaracteresEspeciales(Balanza.noCertificado);
                Balanza.Certificado = ContabilidadElectronica13.EliminaCaracteresEspeciales(Balanza.Certificado);
                Balanza.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(Balanza.RFC);

                if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                {
                    foreach (CLS_BCECuentasEntity cta in Balanza.BCECtas)
                    {
                        // Only NumCta is cleaned, and only when it has a value. The four amounts
                        // stay as they are.
                        if (!string.IsNullOrEmpty(cta.NumCta)) { cta.NumCta = ContabilidadElectronica13.EliminaCaracteresEspeciales(cta.NumCta); }
                    }
                }
            }

            return Balanza;
        }

        /// <summary>
        /// This builds the trial-balance original string. It uses the header, then TipoEnvio, then
        /// FechaModBal under the same "C" condition as the XML, then each account's NumCta,
        /// SaldoIni, Debe, Haber and SaldoFin. For example:
        /// "||1.1|AAA010101AAA|01|2015|N|1000|0|500|200|300||".
        /// </summary>
        public string GeneraCadenaBalanza(CLS_BalanzaEntity Balanza)
        {
            string cadena = null;

            try
            {
                // The list is reset so that fields from an earlier document on this instance are
                // not carried over.
                this._fields = new List<string>();

                // The header goes in as Version, RFC, Mes, Ano and TipoEnvio, each one skipped
                // when it is empty.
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

                // The date is added only in the same case in which the XML writes FechaModBal. If
                // the two conditions were to differ, the seal would not match the file.
                if (string.Compare(Balanza.TipoEnvio, "C", true) == 0)
                {
                    // For example, TipoEnvio "C" with FechaModBal 2015-03-05 adds "C" and then
                    // "2015-03-05", so the string reads "...|2015|C|2015-03-05|..." before the
                    // accounts.
                    if (!string.IsNullOrEmpty(Balanza.FechaModBal.ToString()) && Balanza.FechaModBal > new DateTime(1900, 1, 1))
                    {
                        AddToList(Balanza.FechaModBal.ToString("yyyy-MM-dd"));
                    }
                }

                // Each account adds NumCta, SaldoIni, Debe, Haber and SaldoFin in that order.
                // Account 1000 with SaldoIni 0, Debe 500, Haber 200 and SaldoFin 300 adds the five
                // fields seen in the summary example.
                if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                {
                    foreach (CLS_BCECuentasEntity ctas in Balanza.BCECtas)
                    {
                        if (!string.IsNullOrEmpty(ctas.NumCta))
                        {
                            AddToList(ctas.NumCta);
                        }

                        // The amounts are added as their plain ToString() text, with no fixed
                        // number of decimals.
                        if (!string.IsNullOrEmpty(ctas.SaldoIni.ToString()))
                        {
                            AddToList(ctas.SaldoIni.ToString());
                        }

                        if (!string.IsNullOrEmpty(ctas.Debe.ToString()))
                        {
                            AddToList(ctas.Debe.ToString());
                        }

                        if (!string.IsNullOrEmpty(ctas.Haber.ToString()))
                        {
                            AddToList(ctas.Haber.ToString());
                        }

                        if (!string.IsNullOrEmpty(ctas.SaldoFin.ToString()))
                        {
                            AddToList(ctas.SaldoFin.ToString());
                        }
                    }
                }

                // The fields are joined with "|" and wrapped in "||" at both ends.
                cadena = string.Concat("||", string.Join("|", this._fields.ToArray()), "||");
            }

            catch (Exception e)
            {
                // When this is called on its own with a null balance, the first property read
                // throws, and the exception is passed on from here.
                throw e;
            }

            return cadena;
        }

        /// <summary>
        /// This collects the missing mandatory fields of the trial balance and throws once with all
        /// of them. It throws when the balance is null or when there are no accounts.
        /// </summary>
        public void VerificarCamposMandatoriosBalanza(CLS_BalanzaEntity Balanza)
        {

            try
            {
                // All missing fields are gathered first, in check order, so that one exception can
                // list them together.
                List<string> camposMandatorios = new List<string>();

                // A null balance produces only the message Balanza.
                if (Balanza != null)
                {
                    // These are compared with string.Empty, so a null value does not count as
                    // missing here.
                    if (Balanza.Version == string.Empty)
                    {
                        camposMandatorios.Add("Version");
                    }

                    if (Balanza.Mes == string.Empty)
                    {
                        camposMandatorios.Add("Mes");
                    }

                    if (Balanza.Ano.ToString() == string.Empty)
                    {
                        camposMandatorios.Add("Año");
                    }

                    // TipoEnvio is compared with string.Empty like the other header fields, so a
                    // null TipoEnvio is not reported. The FechaModBal test below then finds no "C"
                    // and is skipped.
                    if (Balanza.TipoEnvio == string.Empty)
                    {
                        camposMandatorios.Add("TipoEnvio");
                    }

                    // FechaModBal is required only when TipoEnvio is "C", compared without regard
                    // to case.
                    if (string.Compare(Balanza.TipoEnvio, "C", true) == 0)
                    {
                        if (string.IsNullOrEmpty(Balanza.FechaModBal.ToString()))
                        {
                            camposMandatorios.Add("FechaModBal");
                        }
                    }

                    if (Balanza.RFC == string.Empty)
                    {
                        camposMandatorios.Add("RFC");
                    }

                    // A BCECtas list that is null or empty is reported as BCECtas.
                    if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                    {
                        foreach (CLS_BCECuentasEntity cta in Balanza.BCECtas)
                        {
                            // The first account without a NumCta stops the account checks. Later
                            // accounts are not examined.
                            if (cta.NumCta == string.Empty)
                            {
                                camposMandatorios.Add("Dentro de BCECtas existen algunos sin NumCta");
                                break;
                            }

                            // Each balance check adds a message that names the account by its
                            // NumCta, for example "Debe de la cuenta 1000".
                            if (cta.SaldoIni.ToString() == string.Empty)
                            {
                                camposMandatorios.Add(string.Format("SaldoIni de la cuenta {0}", cta.NumCta));
                            }

                            if (cta.Debe.ToString() == string.Empty)
                            {
                                camposMandatorios.Add(string.Format("Debe de la cuenta {0}", cta.NumCta));
                            }

                            if (cta.Haber.ToString() == string.Empty)
                            {
                                camposMandatorios.Add(string.Format("Haber de la cuenta {0}", cta.NumCta));
                            }

                            if (cta.SaldoFin.ToString() == string.Empty)
                            {
                                camposMandatorios.Add(string.Format("SaldoFin de la cuenta {0}", cta.NumCta));
                            }
                        }
                    }
                    else
                    {
                        camposMandatorios.Add("BCECtas");
                    }
                }
                else
                {
                    camposMandatorios.Add("Balanza");
                }

                // Nothing is thrown when no field is missing.
                if (camposMandatorios.Count > 0)
                {
                    // For example, an empty TipoEnvio and no accounts give "Faltan Campos
                    // mandatorios para la balanza: TipoEnvio, BCECtas".
                    throw new Exception("Faltan Campos mandatorios para la balanza: " + string.Join(", ", camposMandatorios.ToArray()));
                }

            }
            catch (Exception e)
            {
                throw e;
            }

        }

        //Polizas
        public byte[] GeneraContabilidadElectronicaPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            // This follows the same certificate pattern as the other two flows. Without an active
            // certificate the flag stays false, and the journal entries are written unsigned.
            bool isValidCertificate = false;

            try
            {
                CLS_CertificadoBAL certificadoBAL = new CLS_CertificadoBAL();
                // The certificate is chosen for today's date, which is the same date the expiry
                // test below compares with.
                CLS_CertificadoInfo certificadoActivo = certificadoBAL.GetCertificadoActivo(DateTime.Today);
                FirebirdCryptography fbc = new FirebirdCryptography();

                if (certificadoActivo != null)
                {
                    fbc.PrivateKeySize = certificadoActivo.PrivateKeyLength;
                    // The key file is restored from the database once and then serves both the
                    // expiry lookup and the signature.
                    certificadoActivo.ResultKeyFile = certificadoBAL.RestoreCertificadoFileFromDb(certificadoActivo);

                    DateTime noCertExpiryDate = fbc.GetDateOfExpiry(certificadoActivo.ResultKeyFile);
                    // The certificate counts as expired on its expiry day, because the test uses
                    // >=.
                    if (DateTime.Today >= noCertExpiryDate)
                    {
                        // An expired certificate stops the flow before the entity is changed in
                        // any way.
                        throw new Exception("Certificado Expiro");
                    }

                    isValidCertificate = true;
                }


                if (isValidCertificate)
                {
                    // The serial number and certificate data overwrite whatever the caller had set
                    // on the entity.
                    Polizas.noCertificado = certificadoActivo.SerialNumber;
                    Polizas.Certificado = certificadoActivo.Data;

                    // Validation runs before cleaning, so its messages show the caller's raw
                    // values, for example an untrimmed NumUnidenPol.
                    VerificarCamposMandatoriosPolizas(Polizas);
                    Polizas = VerificaCaracteresEspecialesPolizas(Polizas);
                    // The original string is built from the cleaned values, so the seal covers
                    // exactly what the XML will write.
                    Polizas.CadenaOriginal = GeneraCadenaPolizas(Polizas);
                    // The seal is stored on the entity next to the original string it was computed
                    // from.
                    Polizas.Sello = fbc.EncryptDataSHA1(Polizas.CadenaOriginal, certificadoActivo.ResultKeyFile);
                }
            }
            catch (Exception ex)
            {
                // Any failure before this point leaves the method without producing XML.
                throw ex;
            }

            //XML Output in bytes[]
            return GeneraXMLPolizas(Polizas);

        }

        /// <summary>
        /// This writes the Polizas XML without a byte-order mark. Text values are trimmed, amounts
        /// use two decimals and dates use yyyy-MM-dd.
        /// </summary>
        public byte[] GeneraXMLPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            byte[] xml = null;

            try
            {
                // The document is assembled in memory and copied out after the writer is closed.
                System.IO.MemoryStream mStream = new System.IO.MemoryStream();

                XmlTextWriter xmlW = new XmlTextWriter(mStream, new UTF8Encoding(false));
                xmlW.WriteStartDocument();

                xmlW.Formatting = System.Xml.Formatting.Indented;
                //Polizas
                xmlW.WriteStartElement("PLZ:" + "Polizas");
                // The PLZ prefix declared here is used by every element name below: Polizas,
                // Poliza, Transaccion and all child elements. The prefix and the declaration must
                // be changed together.
                xmlW.WriteStartAttribute("xmlns:" + "PLZ");
                xmlW.WriteString(@"www.sat.gob.mx/esquemas/ContabilidadE/1_1/PolizasPeriodo");
                xmlW.WriteEndAttribute();
                xmlW.WriteStartAttribute("xmlns:" + "xsi");
                xmlW.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                xmlW.WriteEndAttribute();

                string schemaVer = @"" +
                                @" www.sat.gob.mx/esquemas/ContabilidadE/1_1/PolizasPeriodo http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/PolizasPeriodo/PolizasPeriodo_1_1.xsd";

                xmlW.WriteStartAttribute("xsi:" + "schemaLocation");
                xmlW.WriteString(schemaVer.Trim());
                xmlW.WriteEndAttribute();

                // When Polizas is null, only the root element and its namespace attributes are
                // written.
                if (Polizas != null)
                {
                    // Each header value is trimmed as it is written, and GeneraCadenaPolizas trims
                    // the same values. A stored " 1.1 " therefore appears as "1.1" in both the XML
                    // and the sealed string. A value made only of spaces passes the test and is
                    // written as an empty attribute.
                    if (!string.IsNullOrEmpty(Polizas.Version))
                    {
                        xmlW.WriteStartAttribute("Version");
                        xmlW.WriteString(Polizas.Version.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(Polizas.RFC))
                    {
                        xmlW.WriteStartAttribute("RFC");
                        xmlW.WriteString(Polizas.RFC.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(Polizas.Mes))
                    {
                        xmlW.WriteStartAttribute("Mes");
                        xmlW.WriteString(Polizas.Mes.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    // Anio is written from its trimmed ToString() text, as a plain string rather
                    // than a typed value.
                    if (!string.IsNullOrEmpty(Polizas.Anio.ToString()))
                    {
                        xmlW.WriteStartAttribute("Anio");
                        xmlW.WriteString(Polizas.Anio.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    // TipoSolicitud, NumOrden and NumTramite follow the year in this order, which
                    // is also the order the original string uses.
                    if (!string.IsNullOrEmpty(Polizas.TipoSolicitud))
                    {
                        xmlW.WriteStartAttribute("TipoSolicitud");
                        xmlW.WriteString(Polizas.TipoSolicitud.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(Polizas.NumOrden))
                    {
                        xmlW.WriteStartAttribute("NumOrden");
                        xmlW.WriteString(Polizas.NumOrden.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(Polizas.NumTramite))
                    {
                        xmlW.WriteStartAttribute("NumTramite");
                        xmlW.WriteString(Polizas.NumTramite.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    // The nesting is Poliza, then Transaccion, then the optional proof and payment
                    // elements. Each level is closed before its next sibling starts.
                    if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                    {
                        // Each Poliza element gets all of its own attributes before its first
                        // Transaccion child starts, because an XML writer cannot add attributes to
                        // an element once child content has been written.
                        foreach (CLS_PLZ_PolizaEntity poliza in Polizas.Poliza)
                        {
                            //Poliza
                            xmlW.WriteStartElement("PLZ:" + "Poliza");

                            if (!string.IsNullOrEmpty(poliza.NumUnidenPol))
                            {
                                // The attribute is written as NumUnIdenPol, with a capital I,
                                // although the property is NumUnidenPol.
                                xmlW.WriteStartAttribute("NumUnIdenPol");
                                xmlW.WriteString(poliza.NumUnidenPol.ToString().Trim());
                                xmlW.WriteEndAttribute();
                            }
                            if (!string.IsNullOrEmpty(poliza.Fecha.ToString()))
                            {
                                xmlW.WriteStartAttribute("Fecha");
                                // The date is written as yyyy-MM-dd. For example, 5 March 2015
                                // becomes "2015-03-05".
                                xmlW.WriteString(poliza.Fecha.ToString("yyyy-MM-dd").Trim());
                                xmlW.WriteEndAttribute();
                            }
                            // Concepto is trimmed on output. In the full flow it has already been
                            // through the cleaner.
                            if (!string.IsNullOrEmpty(poliza.Concepto))
                            {
                                xmlW.WriteStartAttribute("Concepto");
                                xmlW.WriteString(poliza.Concepto.ToString().Trim());
                                xmlW.WriteEndAttribute();
                            }

                            //Transaccion //	2...N
                            if (poliza.Transaccion != null && poliza.Transaccion.Count > 0)
                            {
                                // Transactions are written in list order inside the current
                                // Poliza.
                                foreach (CLS_PLZ_Transaccion transaccion in poliza.Transaccion)
                                {
                                    //Transaccion
                                    xmlW.WriteStartElement("PLZ:" + "Transaccion");

                                    // The transaction attributes come in the order NumCta, DesCta,
                                    // Concepto, Debe, Haber. All five are written before the first
                                    // child element begins.
                                    if (!string.IsNullOrEmpty(transaccion.NumCta))
                                    {
                                        xmlW.WriteStartAttribute("NumCta");
                                        xmlW.WriteString(transaccion.NumCta.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    // DesCta is trimmed like the other text attributes. In the
                                    // full flow the cleaner has already processed it.
                                    if (!string.IsNullOrEmpty(transaccion.DesCta))
                                    {
                                        xmlW.WriteStartAttribute("DesCta");
                                        xmlW.WriteString(transaccion.DesCta.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(transaccion.Concepto))
                                    {
                                        xmlW.WriteStartAttribute("Concepto");
                                        xmlW.WriteString(transaccion.Concepto.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(transaccion.Debe.ToString()))
                                    {
                                        xmlW.WriteStartAttribute("Debe");
                                        // F2 always gives two decimals. For example, 1500.5
                                        // becomes "1500.50" and 0 becomes "0.00". The original
                                        // string uses the same format, so the two stay equal.
                                        xmlW.WriteString(transaccion.Debe.ToString("F2").Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    // Haber uses the same F2 format as Debe, so 250 becomes
                                    // "250.00".
                                    if (!string.IsNullOrEmpty(transaccion.Haber.ToString()))
                                    {
                                        xmlW.WriteStartAttribute("Haber");
                                        xmlW.WriteString(transaccion.Haber.ToString("F2").Trim());
                                        xmlW.WriteEndAttribute();
                                    }

                                    //Atributo CompNal//			x->Transaccion->CompNal						0..N
                                    if (transaccion.CompNal != null && transaccion.CompNal.Count > 0)
                                    {
                                        // The child elements follow in a fixed order: CompNal,
                                        // CompNalOtr, CompExt, Cheque, Transferencia,
                                        // OtrMetodoPago. GeneraCadenaPolizas visits them in the
                                        // same order.
                                        foreach (CLS_PLZ_CompNal compNal in transaccion.CompNal)
                                        {
                                            //comprobante Nacional
                                            xmlW.WriteStartElement("PLZ:" + "CompNal");

                                            if (!string.IsNullOrEmpty(compNal.UUID_CFDI))
                                            {
                                                xmlW.WriteStartAttribute("UUID_CFDI");
                                                xmlW.WriteString(compNal.UUID_CFDI.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(compNal.RFC))
                                            {
                                                xmlW.WriteStartAttribute("RFC");
                                                xmlW.WriteString(compNal.RFC.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            // MontoTotal uses F2, so 1160 becomes "1160.00".
                                            if (!string.IsNullOrEmpty(compNal.MontoTotal.ToString().Trim()))
                                            {
                                                xmlW.WriteStartAttribute("MontoTotal");
                                                xmlW.WriteString(compNal.MontoTotal.ToString("F2").Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(compNal.Moneda))
                                            {
                                                xmlW.WriteStartAttribute("Moneda");
                                                xmlW.WriteString(compNal.Moneda.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(compNal.TipCambio.ToString().Trim()))
                                            {
                                                // The property is TipCambio, but the attribute is
                                                // written as TipCamb.
                                                xmlW.WriteStartAttribute("TipCamb");
                                                // The exchange rate is written with plain
                                                // ToString(), not F2, so its decimals follow the
                                                // stored value.
                                                xmlW.WriteString(compNal.TipCambio.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }

                                            // This closes the CompNal element, so the next voucher
                                            // becomes a sibling inside the same Transaccion.
                                            xmlW.WriteEndElement();
                                        }
                                    }

                                    //Atributo CompNalOtr//			x->Transaccion->CompNalOtr					0..N
                                    if (transaccion.CompNalOtr != null && transaccion.CompNalOtr.Count > 0)
                                    {
                                        // Each CompNalOtr entry becomes its own element carrying
                                        // series, folio, RFC, amount, currency and exchange rate,
                                        // in that order, each only when present.
                                        foreach (CLS_PLZ_CompNalOtr compNalOtr in transaccion.CompNalOtr)
                                        {
                                            //comprobante Nacional sin CFDI
                                            xmlW.WriteStartElement("PLZ:" + "CompNalOtr");

                                            if (!string.IsNullOrEmpty(compNalOtr.CFD_CBB_Serie))
                                            {
                                                xmlW.WriteStartAttribute("CFD_CBB_Serie");
                                                xmlW.WriteString(compNalOtr.CFD_CBB_Serie.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(compNalOtr.CFD_CBB_NumFol))
                                            {
                                                xmlW.WriteStartAttribute("CFD_CBB_NumFol");
                                                xmlW.WriteString(compNalOtr.CFD_CBB_NumFol.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(compNalOtr.RFC))
                                            {
                                                xmlW.WriteStartAttribute("RFC");
                                                xmlW.WriteString(compNalOtr.RFC.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            // The amount is written with F2 here as well, for
                                            // example "980.00".
                                            if (!string.IsNullOrEmpty(compNalOtr.MontoTotal.ToString().Trim()))
                                            {
                                                xmlW.WriteStartAttribute("MontoTotal");
                                                xmlW.WriteString(compNalOtr.MontoTotal.ToString("F2").Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(compNalOtr.Moneda))
                                            {
                                                xmlW.WriteStartAttribute("Moneda");
                                                xmlW.WriteString(compNalOtr.Moneda.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            // The exchange rate again uses plain ToString(), like
                                            // the other TipCamb attributes.
                                            if (!string.IsNullOrEmpty(compNalOtr.TipCamb.ToString().Trim()))
                                            {
                                                xmlW.WriteStartAttribute("TipCamb");
                                                xmlW.WriteString(compNalOtr.TipCamb.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }

                                            xmlW.WriteEndElement();
                                        }
                                    }

                                    //Atributo CompExt//			x->Transaccion->CompExt						0..N
                                    if (transaccion.CompExt != null && transaccion.CompExt.Count > 0)
                                    {
                                        // Foreign vouchers carry NumFactExt and TaxID in place of
                                        // a UUID or a series and folio.
                                        foreach (CLS_PLZ_CompExt compExt in transaccion.CompExt)
                                        {
                                            //comprobante del Extranjero
                                            xmlW.WriteStartElement("PLZ:" + "CompExt");

                                            if (!string.IsNullOrEmpty(compExt.NumFactExt))
                                            {
                                                xmlW.WriteStartAttribute("NumFactExt");
                                                xmlW.WriteString(compExt.NumFactExt.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(compExt.TaxID))
                                            {
                                                xmlW.WriteStartAttribute("TaxID");
                                                xmlW.WriteString(compExt.TaxID.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            // MontoTotal of a foreign voucher also uses F2.
                                            if (!string.IsNullOrEmpty(compExt.MontoTotal.ToString().Trim()))
                                            {
                                                xmlW.WriteStartAttribute("MontoTotal");
                                                xmlW.WriteString(compExt.MontoTotal.ToString("F2").Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(compExt.Moneda))
                                            {
                                                xmlW.WriteStartAttribute("Moneda");
                                                xmlW.WriteString(compExt.Moneda.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(compExt.TipCamb.ToString().Trim()))
                                            {
                                                xmlW.WriteStartAttribute("TipCamb");
                                                xmlW.WriteString(compExt.TipCamb.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }

                                            xmlW.WriteEndElement();
                                        }
                                    }

                                    //Atributo Cheque//			x->Transaccion->Cheque						0..N
                                    if (transaccion.Cheque != null && transaccion.Cheque.Count > 0)
                                    {
                                        // A Cheque element carries the number, the national and
                                        // foreign issuing banks, the origin account, date,
                                        // beneficiary, RFC, amount, currency and exchange rate,
                                        // each only when present.
                                        foreach (CLS_PLZ_Cheque cheque in transaccion.Cheque)
                                        {
                                            //cheque
                                            xmlW.WriteStartElement("PLZ:" + "Cheque");

                                            if (!string.IsNullOrEmpty(cheque.Num))
                                            {
                                                xmlW.WriteStartAttribute("Num");
                                                xmlW.WriteString(cheque.Num.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.BanEmisNal))
                                            {
                                                xmlW.WriteStartAttribute("BanEmisNal");
                                                xmlW.WriteString(cheque.BanEmisNal.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.BanEmisExt))
                                            {
                                                xmlW.WriteStartAttribute("BanEmisExt");
                                                xmlW.WriteString(cheque.BanEmisExt.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.CtaOri))
                                            {
                                                xmlW.WriteStartAttribute("CtaOri");
                                                xmlW.WriteString(cheque.CtaOri.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            // The cheque date is written as yyyy-MM-dd, so 7 April
                                            // 2015 becomes "2015-04-07".
                                            if (!string.IsNullOrEmpty(cheque.Fecha.ToString().Trim()))
                                            {
                                                xmlW.WriteStartAttribute("Fecha");
                                                xmlW.WriteString(cheque.Fecha.ToString("yyyy-MM-dd").Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.Benef))
                                            {
                                                xmlW.WriteStartAttribute("Benef");
                                                xmlW.WriteString(cheque.Benef.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.RFC))
                                            {
                                                xmlW.WriteStartAttribute("RFC");
                                                xmlW.WriteString(cheque.RFC.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            // Monto uses F2, so 300.5 becomes "300.50". TipCamb,
                                            // below, does not use F2.
                                            if (!string.IsNullOrEmpty(cheque.Monto.ToString().Trim()))
                                            {
                                                xmlW.WriteStartAttribute("Monto");
                                                xmlW.WriteString(cheque.Monto.ToString("F2").Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.Moneda))
                                            {
                                                xmlW.WriteStartAttribute("Moneda");
                                                xmlW.WriteString(cheque.Moneda.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.TipCamb.ToString().Trim()))
                                            {
                                                xmlW.WriteStartAttribute("TipCamb");
                                                xmlW.WriteString(cheque.TipCamb.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }

                                            // This closes the Cheque element before the next
                                            // cheque starts.
                                            xmlW.WriteEndElement();
                                        }
                                    }

                                    //Atributo Transferencia*	x->Transaccion->Transferencia				0..N
                                    if (transaccion.Transferencia != null && transaccion.Transferencia.Count > 0)
                                    {
                                        // Each transfer becomes its own Transferencia element:
                                        // origin account and banks, then destination account and
                                        // banks, then date, beneficiary, RFC, amount, currency and
                                        // exchange rate.
                                        foreach (CLS_PLZ_Transferencia trans in transaccion.Transferencia)
                                        {
                                            //Transferencia
                                            xmlW.WriteStartElement("PLZ:" + "Transferencia");

                                            if (!string.IsNullOrEmpty(trans.CtaOri))
                                            {
                                                xmlW.WriteStartAttribute("CtaOri");
                                                xmlW.WriteString(trans.CtaOri.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(trans.BancoOriNal))
                                            {
                                                xmlW.WriteStartAttribute("BancoOriNal");
                                                xmlW.WriteString(trans.BancoOriNal.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(trans.BancoOriExt))
                                            {
                                                xmlW.WriteStartAttribute("BancoOriExt");
                                                xmlW.WriteString(trans.BancoOriExt.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(trans.CtaDest))
                                            {
                                                xmlW.WriteStartAttribute("CtaDest");
                                                xmlW.WriteString(trans.CtaDest.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(trans.BancoDestNal))
                                            {
                                                xmlW.WriteStartAttribute("BancoDestNal");
                                                xmlW.WriteString(trans.BancoDestNal.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(trans.BancoDestExt))
                                            {
                                                xmlW.WriteStartAttribute("BancoDestExt");
                                                xmlW.WriteString(trans.BancoDestExt.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            // The transfer date is formatted as yyyy-MM-dd, like
                                            // every other date in this document.
                                            if (!string.IsNullOrEmpty(trans.Fecha.ToString().Trim()))
                                            {
                                                xmlW.WriteStartAttribute("Fecha");
                                                xmlW.WriteString(trans.Fecha.ToString("yyyy-MM-dd").Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(trans.Benef))
                                            {
                                                xmlW.WriteStartAttribute("Benef");
                                                xmlW.WriteString(trans.Benef.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(trans.RFC))
                                            {
                                                xmlW.WriteStartAttribute("RFC");
                                                xmlW.WriteString(trans.RFC.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            // The transfer amount uses F2, matching the value
                                            // GeneraCadenaPolizas adds for it.
                                            if (!string.IsNullOrEmpty(trans.Monto.ToString().Trim()))
                                            {
                                                xmlW.WriteStartAttribute("Monto");
                                                xmlW.WriteString(trans.Monto.ToString("F2").Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(trans.Moneda))
                                            {
                                                xmlW.WriteStartAttribute("Moneda");
                                                xmlW.WriteString(trans.Moneda.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            // The property here is TipoCamb, while the attribute
                                            // is TipCamb, the same attribute name that the other
                                            // child elements use.
                                            if (!string.IsNullOrEmpty(trans.TipoCamb.ToString().Trim()))
                                            {
                                                xmlW.WriteStartAttribute("TipCamb");
                                                xmlW.WriteString(trans.TipoCamb.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }

                                            // This closes the Transferencia element before the
                                            // next transfer starts.
                                            xmlW.WriteEndElement();
                                        }
                                    }

                                    //Atributo OtrMetodoPago//		x->Transaccion->OtrMetodoPago				0..N
                                    if (transaccion.OtrMetodoPago != null && transaccion.OtrMetodoPago.Count > 0)
                                    {
                                        // Other payment methods become OtrMetodoPago elements, one
                                        // per entry, after every other kind of child element.
                                        foreach (CLS_PLZ_OtrMetodoPago othermetodopago in transaccion.OtrMetodoPago)
                                        {
                                            //OtrMetodoPago
                                            xmlW.WriteStartElement("PLZ:" + "OtrMetodoPago");

                                            if (!string.IsNullOrEmpty(othermetodopago.MetoPagoPol))
                                            {
                                                // The property is MetoPagoPol, but the attribute is
                                                // written as MetPagoPol.
                                                xmlW.WriteStartAttribute("MetPagoPol");
                                                xmlW.WriteString(othermetodopago.MetoPagoPol.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            // The date is written as yyyy-MM-dd, as everywhere
                                            // else in this document.
                                            if (!string.IsNullOrEmpty(othermetodopago.Fecha.ToString().Trim()))
                                            {
                                                xmlW.WriteStartAttribute("Fecha");
                                                xmlW.WriteString(othermetodopago.Fecha.ToString("yyyy-MM-dd").Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(othermetodopago.Benef))
                                            {
                                                xmlW.WriteStartAttribute("Benef");
                                                xmlW.WriteString(othermetodopago.Benef.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(othermetodopago.RFC))
                                            {
                                                xmlW.WriteStartAttribute("RFC");
                                                xmlW.WriteString(othermetodopago.RFC.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            // Monto uses F2 here as well.
                                            if (!string.IsNullOrEmpty(othermetodopago.Monto.ToString().Trim()))
                                            {
                                                xmlW.WriteStartAttribute("Monto");
                                                xmlW.WriteString(othermetodopago.Monto.ToString("F2").Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(othermetodopago.Moneda))
                                            {
                                                xmlW.WriteStartAttribute("Moneda");
                                                xmlW.WriteString(othermetodopago.Moneda.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(othermetodopago.TipCamb.ToString().Trim()))
                                            {
                                                xmlW.WriteStartAttribute("TipCamb");
                                                xmlW.WriteString(othermetodopago.TipCamb.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }

                                            // This closes the OtrMetodoPago element.
                                            xmlW.WriteEndElement();
                                        }
                                    }

                                    // This closes Transaccion after all of its child elements, so
                                    // the children stay nested under it.
                                    xmlW.WriteEndElement();
                                }
                            }

                            // This closes Poliza after all of its transactions.
                            xmlW.WriteEndElement();

                            //FIN poliza
                        }
                    }
                }

                // This closes the root Polizas element, the only element still open at this point.
                xmlW.WriteEndElement();
                // Closing flushes the writer, so ToArray below sees the complete document.
                xmlW.Close();

                xml = mStream.ToArray();
            }
            catch (Exception e)
            {
                throw e;
            }

            return xml;
        }

        /// <summary>
        /// This cleans every text field of the journal entries at every level. Amounts, dates and
        /// exchange rates are not touched. Every field is cleaned only when it has a value.
        /// </summary>
        public CLS_PLZ_PolizasEntity VerificaCaracteresEspecialesPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            // A null entity is returned as null.
            if (Polizas != null)
            {
                // Unlike the catalogue and balance cleaners, this one cleans a header value only
                // when it has one, so a null value stays null.
                if (!string.IsNullOrEmpty(Polizas.Version))
                {
                    Polizas.Version = ContabilidadElectronica13.EliminaCaracteresEspeciales(Polizas.Version);
                }

                if (!string.IsNullOrEmpty(Polizas.RFC))
                {
                    Polizas.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(Polizas.RFC);
                }

                // Mes is cleaned here, whereas the catalogue and balance cleaners leave Mes as it
                // is.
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

                // The walk follows the same nesting as the XML writer: each poliza, then its
                // transactions, then each kind of child element in turn.
                if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                {
                    foreach (CLS_PLZ_PolizaEntity poliza in Polizas.Poliza)
                    {
                        // NumUnidenPol and Concepto are the poliza's text fields. Fecha is a date
                        // and is left alone.
                        if (!string.IsNullOrEmpty(poliza.NumUnidenPol))
                        {
                            poliza.NumUnidenPol = ContabilidadElectronica13.EliminaCaracteresEspeciales(poliza.NumUnidenPol);
                        }

                        if (!string.IsNullOrEmpty(poliza.Concepto))
                        {
                            poliza.Concepto = ContabilidadElectronica13.EliminaCaracteresEspeciales(poliza.Concepto);
                        }

                        if (poliza.Transaccion != null && poliza.Transaccion.Count > 0)
                        {
                            foreach (CLS_PLZ_Transaccion transaccion in poliza.Transaccion)
                            {
                                // NumCta, DesCta and Concepto are the transaction's text fields.
                                // Debe and Haber are not touched.
                                if (!string.IsNullOrEmpty(transaccion.NumCta))
                                {
                                    transaccion.NumCta = ContabilidadElectronica13.EliminaCaracteresEspeciales(transaccion.NumCta);
                                }

                                if (!string.IsNullOrEmpty(transaccion.DesCta))
                                {
                                    transaccion.DesCta = ContabilidadElectronica13.EliminaCaracteresEspeciales(transaccion.DesCta);
                                }

                                if (!string.IsNullOrEmpty(transaccion.Concepto))
                                {
                                    transaccion.Concepto = ContabilidadElectronica13.EliminaCaracteresEspeciales(transaccion.Concepto);
                                }

                                //Atributo CompNal
                                if (transaccion.CompNal != null && transaccion.CompNal.Count > 0)
                                {
                                    // For CompNal only UUID_CFDI, RFC and Moneda are cleaned.
                                    // MontoTotal and TipCambio are left alone.
                                    foreach (CLS_PLZ_CompNal compNal in transaccion.CompNal)
                                    {
                                        if (!string.IsNullOrEmpty(compNal.UUID_CFDI))
                                        {
                                            compNal.UUID_CFDI = ContabilidadElectronica13.EliminaCaracteresEspeciales(compNal.UUID_CFDI);
                                        }

                                        if (!string.IsNullOrEmpty(compNal.RFC))
                                        {
                                            compNal.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(compNal.RFC);
                                        }

                                        if (!string.IsNullOrEmpty(compNal.Moneda))
                                        {
                                            compNal.Moneda = ContabilidadElectronica13.EliminaCaracteresEspeciales(compNal.Moneda);
                                        }
                                    }
                                }

                                //Atributo CompNalOtr
                                if (transaccion.CompNalOtr != null && transaccion.CompNalOtr.Count > 0)
                                {
                                    // For CompNalOtr the series, folio, RFC and currency are
                                    // cleaned.
                                    foreach (CLS_PLZ_CompNalOtr compNalOtr in transaccion.CompNalOtr)
                                    {
                                        if (!string.IsNullOrEmpty(compNalOtr.CFD_CBB_Serie))
                                        {
                                            compNalOtr.CFD_CBB_Serie = ContabilidadElectronica13.EliminaCaracteresEspeciales(compNalOtr.CFD_CBB_Serie);
                                        }

                                        if (!string.IsNullOrEmpty(compNalOtr.CFD_CBB_NumFol))
                                        {
                                            compNalOtr.CFD_CBB_NumFol = ContabilidadElectronica13.EliminaCaracteresEspeciales(compNalOtr.CFD_CBB_NumFol);
                                        }

                                        if (!string.IsNullOrEmpty(compNalOtr.RFC))
                                        {
                                            compNalOtr.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(compNalOtr.RFC);
                                        }

                                        if (!string.IsNullOrEmpty(compNalOtr.Moneda))
                                        {
                                            compNalOtr.Moneda = ContabilidadElectronica13.EliminaCaracteresEspeciales(compNalOtr.Moneda);
                                        }
                                    }
                                }

                                //Atributo CompExt
                                if (transaccion.CompExt != null && transaccion.CompExt.Count > 0)
                                {
                                    // For CompExt the invoice number, TaxID and currency are
                                    // cleaned.
                                    foreach (CLS_PLZ_CompExt compExt in transaccion.CompExt)
                                    {
                                        if (!string.IsNullOrEmpty(compExt.NumFactExt))
                                        {
                                            compExt.NumFactExt = ContabilidadElectronica13.EliminaCaracteresEspeciales(compExt.NumFactExt);
                                        }

                                        if (!string.IsNullOrEmpty(compExt.TaxID))
                                        {
                                            compExt.TaxID = ContabilidadElectronica13.EliminaCaracteresEspeciales(compExt.TaxID);
                                        }

                                        if (!string.IsNullOrEmpty(compExt.Moneda))
                                        {
                                            // Moneda is trimmed before it is cleaned. The other
                                            // Moneda fields are cleaned without a trim.
                                            compExt.Moneda = ContabilidadElectronica13.EliminaCaracteresEspeciales(compExt.Moneda.ToString().Trim());
                                        }
                                    }
                                }

                                //Atributo Cheque
                                if (transaccion.Cheque != null && transaccion.Cheque.Count > 0)
                                {
                                    // Every text field of a cheque is cleaned: number, both banks,
                                    // origin account, beneficiary, RFC and currency. Its date,
                                    // amount and exchange rate are not.
                                    foreach (CLS_PLZ_Cheque cheque in transaccion.Cheque)
                                    {
                                        if (!string.IsNullOrEmpty(cheque.Num))
                                        {
                                            cheque.Num = ContabilidadElectronica13.EliminaCaracteresEspeciales(cheque.Num);
                                        }

                                        if (!string.IsNullOrEmpty(cheque.BanEmisNal))
                                        {
                                            cheque.BanEmisNal = ContabilidadElectronica13.EliminaCaracteresEspeciales(cheque.BanEmisNal);
                                        }

                                        if (!string.IsNullOrEmpty(cheque.BanEmisExt))
                                        {
                                            cheque.BanEmisExt = ContabilidadElectronica13.EliminaCaracteresEspeciales(cheque.BanEmisExt);
                                        }

                                        if (!string.IsNullOrEmpty(cheque.CtaOri))
                                        {
                                            cheque.CtaOri = ContabilidadElectronica13.EliminaCaracteresEspeciales(cheque.CtaOri);
                                        }

                                        if (!string.IsNullOrEmpty(cheque.Benef))
                                        {
                                            cheque.Benef = ContabilidadElectronica13.EliminaCaracteresEspeciales(cheque.Benef);
                                        }

                                        if (!string.IsNullOrEmpty(cheque.RFC))
                                        {
                                            cheque.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(cheque.RFC);
                                        }

                                        if (!string.IsNullOrEmpty(cheque.Moneda))
                                        {
                                            cheque.Moneda = ContabilidadElectronica13.EliminaCaracteresEspeciales(cheque.Moneda);
                                        }
                                    }
                                }

                                //Atributo Transferencia
                                if (transaccion.Transferencia != null && transaccion.Transferencia.Count > 0)
                                {
                                    // Every text field of a transfer is cleaned, including both
                                    // the origin and the destination banks.
                                    foreach (CLS_PLZ_Transferencia trans in transaccion.Transferencia)
                                    {
                                        if (!string.IsNullOrEmpty(trans.CtaOri))
                                        {
                                            trans.CtaOri = ContabilidadElectronica13.EliminaCaracteresEspeciales(trans.CtaOri);
                                        }

                                        if (!string.IsNullOrEmpty(trans.BancoOriNal))
                                        {
                                            trans.BancoOriNal = ContabilidadElectronica13.EliminaCaracteresEspeciales(trans.BancoOriNal);
                                        }

                                        if (!string.IsNullOrEmpty(trans.BancoOriExt))
                                        {
                                            trans.BancoOriExt = ContabilidadElectronica13.EliminaCaracteresEspeciales(trans.BancoOriExt);
                                        }

                                        if (!string.IsNullOrEmpty(trans.CtaDest))
                                        {
                                            trans.CtaDest = ContabilidadElectronica13.EliminaCaracteresEspeciales(trans.CtaDest);
                                        }

                                        if (!string.IsNullOrEmpty(trans.BancoDestNal))
                                        {
                                            trans.BancoDestNal = ContabilidadElectronica13.EliminaCaracteresEspeciales(trans.BancoDestNal);
                                        }

                                        if (!string.IsNullOrEmpty(trans.BancoDestExt))
                                        {
                                            trans.BancoDestExt = ContabilidadElectronica13.EliminaCaracteresEspeciales(trans.BancoDestExt);
                                        }

                                        if (!string.IsNullOrEmpty(trans.Benef))
                                        {
                                            trans.Benef = ContabilidadElectronica13.EliminaCaracteresEspeciales(trans.Benef);
                                        }

                                        if (!string.IsNullOrEmpty(trans.RFC))
                                        {
                                            trans.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(trans.RFC);
                                        }

                                        if (!string.IsNullOrEmpty(trans.Moneda))
                                        {
                                            trans.Moneda = ContabilidadElectronica13.EliminaCaracteresEspeciales(trans.Moneda);
                                        }
                                    }
                                }

                                //Atributo OtrMetodoPago
                                if (transaccion.OtrMetodoPago != null && transaccion.OtrMetodoPago.Count > 0)
                                {
                                    // The payment method, beneficiary, RFC and currency of each
                                    // OtrMetodoPago are cleaned.
                                    foreach (CLS_PLZ_OtrMetodoPago othermetodopago in transaccion.OtrMetodoPago)
                                    {
                                        if (!string.IsNullOrEmpty(othermetodopago.MetoPagoPol))
                                        {
                                            othermetodopago.MetoPagoPol = ContabilidadElectronica13.EliminaCaracteresEspeciales(othermetodopago.MetoPagoPol);
                                        }

                                        if (!string.IsNullOrEmpty(othermetodopago.Benef))
                                        {
                                            othermetodopago.Benef = ContabilidadElectronica13.EliminaCaracteresEspeciales(othermetodopago.Benef);
                                        }

                                        if (!string.IsNullOrEmpty(othermetodopago.RFC))
                                        {
                                            othermetodopago.RFC = ContabilidadElectronica13.EliminaCaracteresEspeciales(othermetodopago.RFC);
                                        }

                                        if (!string.IsNullOrEmpty(othermetodopago.Moneda))
                                        {
                                            othermetodopago.Moneda = ContabilidadElectronica13.EliminaCaracteresEspeciales(othermetodopago.Moneda);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // The same object that came in is returned, now cleaned in place.
            return Polizas;
        }

        /// <summary>
        /// This builds the journal-entries original string. It holds the header, and per poliza
        /// NumUnidenPol, Fecha and Concepto. Per transaction it holds NumCta, Concepto, Debe and
        /// Haber, then the listed fields of each child element. DesCta and some of the child
        /// fields, such as RFC, MontoTotal and Moneda of CompNal, appear only in the XML.
        /// </summary>
        public string GeneraCadenaPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            string cadena = null;

            try
            {
                // The list is reset so that a previous call on this instance cannot add stale
                // fields.
                this._fields = new List<string>();

                // A null Polizas adds no fields, so the result is "||||". In the full flow the
                // validator has already rejected that case.
                if (Polizas != null)
                {

                    // The header order is Version, RFC, Mes, Anio, TipoSolicitud, NumOrden,
                    // NumTramite, the same order the XML writer uses. Every value is trimmed, as
                    // it is in the XML.
                    if (!string.IsNullOrEmpty(Polizas.Version))
                    {
                        AddToList(Polizas.Version.ToString().Trim());
                    }

                    if (!string.IsNullOrEmpty(Polizas.RFC))
                    {
                        AddToList(Polizas.RFC.ToString().Trim());
                    }

                    if (!string.IsNullOrEmpty(Polizas.Mes))
                    {
                        AddToList(Polizas.Mes.ToString().Trim());
                    }

                    if (!string.IsNullOrEmpty(Polizas.Anio.ToString()))
                    {
                        AddToList(Polizas.Anio.ToString().Trim());
                    }

                    if (!string.IsNullOrEmpty(Polizas.TipoSolicitud))
                    {
                        AddToList(Polizas.TipoSolicitud.ToString().Trim());
                    }

                    if (!string.IsNullOrEmpty(Polizas.NumOrden))
                    {
                        AddToList(Polizas.NumOrden.ToString().Trim());
                    }

                    if (!string.IsNullOrEmpty(Polizas.NumTramite))
                    {
                        AddToList(Polizas.NumTramite.ToString().Trim());
                    }

                    if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                    {
                        // For each poliza the order is NumUnidenPol, Fecha, Concepto, then its
                        // transactions. Poliza "P1" dated 2015-03-05 with Concepto "Pago" and one
                        // transaction (NumCta "1000", Concepto "Caja", Debe 1500, Haber 0) adds
                        // "P1|2015-03-05|Pago|1000|Caja|1500.00|0.00".
                        foreach (CLS_PLZ_PolizaEntity poliza in Polizas.Poliza)
                        {
                            if (!string.IsNullOrEmpty(poliza.NumUnidenPol))
                            {
                                AddToList(poliza.NumUnidenPol.ToString().Trim());
                            }

                            if (!string.IsNullOrEmpty(poliza.Fecha.ToString()))
                            {
                                // The date uses yyyy-MM-dd, the same format as the Fecha
                                // attribute.
                                AddToList(poliza.Fecha.ToString("yyyy-MM-dd").Trim());
                            }

                            if (!string.IsNullOrEmpty(poliza.Concepto))
                            {
                                AddToList(poliza.Concepto.ToString().Trim());
                            }

                            if (poliza.Transaccion != null && poliza.Transaccion.Count > 0)
                            {
                                foreach (CLS_PLZ_Transaccion transaccion in poliza.Transaccion)
                                {
                                    if (!string.IsNullOrEmpty(transaccion.NumCta))
                                    {
                                        AddToList(transaccion.NumCta.ToString().Trim());
                                    }

                                    if (!string.IsNullOrEmpty(transaccion.Concepto))
                                    {
                                        AddToList(transaccion.Concepto.ToString().Trim());
                                    }

                                    if (!string.IsNullOrEmpty(transaccion.Debe.ToString()))
                                    {
                                        // The amounts use the same F2 format as the XML. For
                                        // example, Debe 1500 and Haber 0 add "1500.00" and "0.00".
                                        AddToList(transaccion.Debe.ToString("F2").Trim());
                                    }

                                    if (!string.IsNullOrEmpty(transaccion.Haber.ToString()))
                                    {
                                        AddToList(transaccion.Haber.ToString("F2").Trim());
                                    }

                                    //Atributo CompNal
                                    if (transaccion.CompNal != null && transaccion.CompNal.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompNal compNal in transaccion.CompNal)
                                        {
                                            // From CompNal only UUID_CFDI goes into the original
                                            // string.
                                            if (!string.IsNullOrEmpty(compNal.UUID_CFDI))
                                            {
                                                AddToList(compNal.UUID_CFDI.ToString().Trim());
                                            }
                                        }
                                    }

                                    //Atributo CompNalOtr
                                    if (transaccion.CompNalOtr != null && transaccion.CompNalOtr.Count > 0)
                                    {
                                        // From CompNalOtr only the series and folio go into the
                                        // original string.
                                        foreach (CLS_PLZ_CompNalOtr compNalOtr in transaccion.CompNalOtr)
                                        {
                                            if (!string.IsNullOrEmpty(compNalOtr.CFD_CBB_Serie))
                                            {
                                                AddToList(compNalOtr.CFD_CBB_Serie.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(compNalOtr.CFD_CBB_NumFol))
                                            {
                                                AddToList(compNalOtr.CFD_CBB_NumFol.ToString().Trim());
                                            }
                                        }
                                    }

                                    //Atributo CompExt
                                    if (transaccion.CompExt != null && transaccion.CompExt.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompExt compExt in transaccion.CompExt)
                                        {
                                            // From CompExt only NumFactExt goes into the original
                                            // string.
                                            if (!string.IsNullOrEmpty(compExt.NumFactExt))
                                            {
                                                AddToList(compExt.NumFactExt.ToString().Trim());
                                            }
                                        }
                                    }

                                    //Atributo Cheque
                                    if (transaccion.Cheque != null && transaccion.Cheque.Count > 0)
                                    {
                                        // Each cheque adds Num, BanEmisNal, BanEmisExt, CtaOri,
                                        // Fecha, Benef, RFC, Monto, Moneda and TipCamb, in the
                                        // same order as the Cheque attributes, skipping the empty
                                        // ones.
                                        foreach (CLS_PLZ_Cheque cheque in transaccion.Cheque)
                                        {
                                            if (!string.IsNullOrEmpty(cheque.Num))
                                            {
                                                AddToList(cheque.Num.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(cheque.BanEmisNal))
                                            {
                                                AddToList(cheque.BanEmisNal.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(cheque.BanEmisExt))
                                            {
                                                AddToList(cheque.BanEmisExt.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(cheque.CtaOri))
                                            {
                                                AddToList(cheque.CtaOri.ToString().Trim());
                                            }

                                            // Dates are added as yyyy-MM-dd, for example
                                            // "2015-04-07".
                                            if (!string.IsNullOrEmpty(cheque.Fecha.ToString().Trim()))
                                            {
                                                AddToList(cheque.Fecha.ToString("yyyy-MM-dd").Trim());
                                            }

                                            if (!string.IsNullOrEmpty(cheque.Benef))
                                            {
                                                AddToList(cheque.Benef.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(cheque.RFC))
                                            {
                                                AddToList(cheque.RFC.ToString().Trim());
                                            }

                                            // Monto uses F2 to match the XML, so 300.5 is added as
                                            // "300.50".
                                            if (!string.IsNullOrEmpty(cheque.Monto.ToString().Trim()))
                                            {
                                                AddToList(cheque.Monto.ToString("F2").Trim());
                                            }

                                            if (!string.IsNullOrEmpty(cheque.Moneda))
                                            {
                                                AddToList(cheque.Moneda.ToString().Trim());
                                            }

                                            // TipCamb is added with plain ToString(), the way the
                                            // XML writes it, so both carry the same digits.
                                            if (!string.IsNullOrEmpty(cheque.TipCamb.ToString().Trim()))
                                            {
                                                AddToList(cheque.TipCamb.ToString().Trim());
                                            }
                                        }
                                    }

                                    //Atributo Transferencia
                                    if (transaccion.Transferencia != null && transaccion.Transferencia.Count > 0)
                                    {
                                        // Each transfer adds its twelve possible fields in
                                        // attribute order, from CtaOri to TipoCamb, skipping the
                                        // empty ones.
                                        foreach (CLS_PLZ_Transferencia transf in transaccion.Transferencia)
                                        {
                                            if (!string.IsNullOrEmpty(transf.CtaOri))
                                            {
                                                AddToList(transf.CtaOri.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(transf.BancoOriNal))
                                            {
                                                AddToList(transf.BancoOriNal.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(transf.BancoOriExt))
                                            {
                                                AddToList(transf.BancoOriExt.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(transf.CtaDest))
                                            {
                                                AddToList(transf.CtaDest.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(transf.BancoDestNal))
                                            {
                                                AddToList(transf.BancoDestNal.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(transf.BancoDestExt))
                                            {
                                                AddToList(transf.BancoDestExt.ToString().Trim());
                                            }

                                            // The transfer date uses yyyy-MM-dd, as in the
                                            // Transferencia element.
                                            if (!string.IsNullOrEmpty(transf.Fecha.ToString().Trim()))
                                            {
                                                AddToList(transf.Fecha.ToString("yyyy-MM-dd").Trim());
                                            }

                                            if (!string.IsNullOrEmpty(transf.Benef))
                                            {
                                                AddToList(transf.Benef.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(transf.RFC))
                                            {
                                                AddToList(transf.RFC.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(transf.Monto.ToString().Trim()))
                                            {
                                                AddToList(transf.Monto.ToString("F2").Trim());
                                            }

                                            if (!string.IsNullOrEmpty(transf.Moneda))
                                            {
                                                AddToList(transf.Moneda.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(transf.TipoCamb.ToString().Trim()))
                                            {
                                                AddToList(transf.TipoCamb.ToString().Trim());
                                            }
                                        }
                                    }

                                    //Atributo OtrMetodoPago
                                    if (transaccion.OtrMetodoPago != null && transaccion.OtrMetodoPago.Count > 0)
                                    {
                                        // Each other payment method adds MetoPagoPol, Fecha,
                                        // Benef, RFC, Monto, Moneda and TipCamb, in attribute
                                        // order.
                                        foreach (CLS_PLZ_OtrMetodoPago othpago in transaccion.OtrMetodoPago)
                                        {
                                            if (!string.IsNullOrEmpty(othpago.MetoPagoPol))
                                            {
                                                AddToList(othpago.MetoPagoPol.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(othpago.Fecha.ToString().Trim()))
                                            {
                                                AddToList(othpago.Fecha.ToString("yyyy-MM-dd").Trim());
                                            }

                                            if (!string.IsNullOrEmpty(othpago.Benef))
                                            {
                                                AddToList(othpago.Benef.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(othpago.RFC))
                                            {
                                                AddToList(othpago.RFC.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(othpago.Monto.ToString().Trim()))
                                            {
                                                AddToList(othpago.Monto.ToString("F2").Trim());
                                            }

                                            if (!string.IsNullOrEmpty(othpago.Moneda))
                                            {
                                                AddToList(othpago.Moneda.ToString().Trim());
                                            }

                                            if (!string.IsNullOrEmpty(othpago.TipCamb.ToString().Trim()))
                                            {
                                                AddToList(othpago.TipCamb.ToString().Trim());
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                // The fields are joined with "|" and wrapped in "||" at both ends. For example:
                // "||1.1|AAA010101AAA|01|2015|AF|...|1500.00|0.00||".
                cadena = string.Concat("||", string.Join("|", this._fields.ToArray()), "||");
            }

            catch (Exception e)
            {
                // A failure while reading the entity is passed on before any string is returned.
                throw e;
            }

            return cadena;
        }

        /// <summary>
        /// This collects the missing mandatory fields of the journal entries and throws once with
        /// all of them. It uses IsNullOrEmpty, so null values count as missing too.
        /// </summary>
        public void VerificarCamposMandatoriosPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            try
            {
                // Every missing field is gathered first, so that one exception can list them all.
                List<string> camposMandatorios = new List<string>();

                // A null entity produces only the message Polizas.
                if (Polizas != null)
                {
                    if (string.IsNullOrEmpty(Polizas.Version))
                    {
                        camposMandatorios.Add("Version");
                    }

                    if (string.IsNullOrEmpty(Polizas.RFC))
                    {
                        camposMandatorios.Add("RFC");
                    }

                    if (string.IsNullOrEmpty(Polizas.Mes))
                    {
                        camposMandatorios.Add("Mes");
                    }

                    if (string.IsNullOrEmpty(Polizas.Anio.ToString()))
                    {
                        camposMandatorios.Add("Anio");
                    }

                    // NumOrden and NumTramite are not checked. In the header, only Version, RFC,
                    // Mes, Anio and TipoSolicitud are required.
                    if (string.IsNullOrEmpty(Polizas.TipoSolicitud))
                    {
                        camposMandatorios.Add("TipoSolicitud");
                    }

                    // A poliza list that is null or empty produces the message Poliza.
                    if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                    {
                        foreach (CLS_PLZ_PolizaEntity poliza in Polizas.Poliza)
                        {
                            // A poliza without NumUnidenPol gets one generic message, and its
                            // other fields and transactions are skipped. That is why later
                            // messages can always name the poliza.
                            if (string.IsNullOrEmpty(poliza.NumUnidenPol))
                            {
                                camposMandatorios.Add("NumUnidenPol de alguna poliza");
                            }
                            else
                            {
                                if (string.IsNullOrEmpty(poliza.Fecha.ToString()))
                                {
                                    camposMandatorios.Add(string.Format("Fecha de la poliza {0}", poliza.NumUnidenPol));
                                }

                                if (string.IsNullOrEmpty(poliza.Concepto))
                                {
                                    camposMandatorios.Add(string.Format("Concepto en la poliza {0}", poliza.NumUnidenPol));
                                }

                                // Transactions are checked only for polizas that have passed the
                                // NumUnidenPol test.
                                if (poliza.Transaccion != null && poliza.Transaccion.Count > 0)
                                {
                                    foreach (CLS_PLZ_Transaccion transaccion in poliza.Transaccion)
                                    {
                                        // A transaction without NumCta skips its own field checks,
                                        // but its child elements below are still checked.
                                        if (string.IsNullOrEmpty(transaccion.NumCta))
                                        {
                                            camposMandatorios.Add(string.Format("NumCta de la cuenta afectada por la Transaccion en la poliza {0}", poliza.NumUnidenPol));
                                        }
                                        else
                                        {
                                            // A transaction that has a NumCta must also have
                                            // DesCta, Concepto, Debe and Haber. Each missing one
                                            // adds a message that names both the account and the
                                            // poliza, for example "DesCta de la cuenta 1000
                                            // afectada por la Transaccion en la poliza P1".
                                            if (string.IsNullOrEmpty(transaccion.DesCta))
                                            {
                                                camposMandatorios.Add(string.Format("DesCta de la cuenta {0} afectada por la Transaccion en la poliza {1}", transaccion.NumCta, poliza.NumUnidenPol));
                                            }

                                            if (string.IsNullOrEmpty(transaccion.Concepto))
                                            {
                                                camposMandatorios.Add(string.Format("Concepto de la Transaccion en la poliza {0} con NumCta: {1}", poliza.NumUnidenPol, transaccion.NumCta));
                                            }

                                            if (string.IsNullOrEmpty(transaccion.Debe.ToString()))
                                            {
                                                camposMandatorios.Add(string.Format("Debe de la cuenta {0} afectada por la Transaccion en la poliza {1}", transaccion.NumCta, poliza.NumUnidenPol));
                                            }

                                            if (string.IsNullOrEmpty(transaccion.Haber.ToString()))
                                            {
                                                camposMandatorios.Add(string.Format("Haber de la cuenta {0} afectada por la Transaccion en la poliza {1}", transaccion.NumCta, poliza.NumUnidenPol));
                                            }
                                        }

                                        // Each CompNal is keyed on UUID_CFDI. Its RFC and
                                        // MontoTotal are checked only when the UUID is present.
                                        if (transaccion.CompNal != null && transaccion.CompNal.Count > 0)
                                        {
                                            foreach (CLS_PLZ_CompNal compNal in transaccion.CompNal)
                                            {
                                                // A child element without its identifying field gets
                                                // one message, and its other checks are skipped.
                                                if (string.IsNullOrEmpty(compNal.UUID_CFDI))
                                                {
                                                    camposMandatorios.Add(string.Format("UUID_CFDI del CompNal en la poliza {0}", poliza.NumUnidenPol));
                                                }
                                                else
                                                {
                                                    if (string.IsNullOrEmpty(compNal.RFC))
                                                    {
                                                        camposMandatorios.Add(string.Format("RFC en el CompNal con UUID {0} en la poliza {1}", compNal.UUID_CFDI, poliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(compNal.MontoTotal.ToString().Trim()))
                                                    {
                                                        camposMandatorios.Add(string.Format("MontoTotal en el CompNal con UUID {0} en la poliza {1}", compNal.UUID_CFDI, poliza.NumUnidenPol));
                                                    }
                                                }
                                            }
                                        }

                                        if (transaccion.CompNalOtr != null && transaccion.CompNalOtr.Count > 0)
                                        {
                                            // CompNalOtr is keyed on CFD_CBB_NumFol, not on the
                                            // series, and the series itself is never required.
                                            foreach (CLS_PLZ_CompNalOtr compNalOtr in transaccion.CompNalOtr)
                                            {
                                                if (string.IsNullOrEmpty(compNalOtr.CFD_CBB_NumFol))
                                                {
                                                    camposMandatorios.Add(string.Format("CFD_CBB_NumFol del CompNalOtr en la poliza {0}", poliza.NumUnidenPol));
                                                }
                                                else
                                                {
                                                    if (string.IsNullOrEmpty(compNalOtr.RFC))
                                                    {
                                                        camposMandatorios.Add(string.Format("RFC en el CompNalOtr con CFD_CBB_NumFol {0} en la poliza {1}", compNalOtr.CFD_CBB_NumFol, poliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(compNalOtr.MontoTotal.ToString().Trim()))
                                                    {
                                                        camposMandatorios.Add(string.Format("MontoTotal en el CompNalOtr con CFD_CBB_NumFol {0} en la poliza {1}", compNalOtr.CFD_CBB_NumFol, poliza.NumUnidenPol));
                                                    }
                                                }
                                            }
                                        }

                                        if (transaccion.CompExt != null && transaccion.CompExt.Count > 0)
                                        {
                                            // CompExt is keyed on NumFactExt. Beyond that, only
                                            // its MontoTotal is required.
                                            foreach (CLS_PLZ_CompExt compExt in transaccion.CompExt)
                                            {
                                                if (string.IsNullOrEmpty(compExt.NumFactExt))
                                                {
                                                    camposMandatorios.Add(string.Format("NumFactExt del CompExt en la poliza {0}", poliza.NumUnidenPol));
                                                }
                                                else
                                                {
                                                    if (string.IsNullOrEmpty(compExt.MontoTotal.ToString().Trim()))
                                                    {
                                                        camposMandatorios.Add(string.Format("MontoTotal en el CompExt con NumFactExt {0} en la poliza {1}", compExt.NumFactExt, poliza.NumUnidenPol));
                                                    }
                                                }
                                            }
                                        }

                                        if (transaccion.Cheque != null && transaccion.Cheque.Count > 0)
                                        {
                                            // A cheque with a Num must also have BanEmisNal,
                                            // CtaOri, Fecha, Benef, RFC and Monto. BanEmisExt is
                                            // not required.
                                            foreach (CLS_PLZ_Cheque cheque in transaccion.Cheque)
                                            {
                                                if (string.IsNullOrEmpty(cheque.Num))
                                                {
                                                    camposMandatorios.Add(string.Format("Num de Cheque en la poliza {0}", poliza.NumUnidenPol));
                                                }
                                                else
                                                {
                                                    if (string.IsNullOrEmpty(cheque.BanEmisNal))
                                                    {
                                                        camposMandatorios.Add(string.Format("BanEmisNal en el Cheque con Num {0} en la poliza {1}", cheque.Num, poliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(cheque.CtaOri))
                                                    {
                                                        camposMandatorios.Add(string.Format("CtaOri en el Cheque con Num {0} en la poliza {1}", cheque.Num, poliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(cheque.Fecha.ToString().Trim()))
                                                    {
                                                        camposMandatorios.Add(string.Format("Fecha del Cheque con Num {0} en la poliza {1}", cheque.Num, poliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(cheque.Benef))
                                                    {
                                                        camposMandatorios.Add(string.Format("Benef del Cheque con Num {0} en la poliza {1}", cheque.Num, poliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(cheque.RFC))
                                                    {
                                                        camposMandatorios.Add(string.Format("RFC del Cheque con Num {0} en la poliza {1}", cheque.Num, poliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(cheque.Monto.ToString().Trim()))
                                                    {
                                                        camposMandatorios.Add(string.Format("Monto del Cheque con Num {0} en la poliza {1}", cheque.Num, poliza.NumUnidenPol));
                                                    }
                                                }
                                            }
                                        }

                                        // The required transfer fields are BancoOriNal, CtaDest,
                                        // BancoDestNal, Fecha, Benef, RFC and Monto. CtaOri and
                                        // the two foreign bank fields are optional.
                                        if (transaccion.Transferencia != null && transaccion.Transferencia.Count > 0)
                                        {
                                            foreach (CLS_PLZ_Transferencia transferencia in transaccion.Transferencia)
                                            {
                                                // Transferencia has no identifying field to key on,
                                                // so all of its checks always run.
                                                if (string.IsNullOrEmpty(transferencia.BancoOriNal))
                                                {
                                                    camposMandatorios.Add(string.Format("BancoOriNal de la Transferencia en la poliza {0}", poliza.NumUnidenPol));
                                                }

                                                if (string.IsNullOrEmpty(transferencia.CtaDest))
                                                {
                                                    camposMandatorios.Add(string.Format("CtaDest de la Transferencia en la poliza {0}", poliza.NumUnidenPol));
                                                }

                                                if (string.IsNullOrEmpty(transferencia.BancoDestNal))
                                                {
                                                    camposMandatorios.Add(string.Format("BancoDestNal de la Transferencia en la poliza {0}", poliza.NumUnidenPol));
                                                }

                                                if (string.IsNullOrEmpty(transferencia.Fecha.ToString().Trim()))
                                                {
                                                    camposMandatorios.Add(string.Format("Fecha de la Transferencia en la poliza {0}", poliza.NumUnidenPol));
                                                }

                                                if (string.IsNullOrEmpty(transferencia.Benef))
                                                {
                                                    camposMandatorios.Add(string.Format("Benef de la Transferencia en la poliza {0}", poliza.NumUnidenPol));
                                                }

                                                if (string.IsNullOrEmpty(transferencia.RFC))
                                                {
                                                    camposMandatorios.Add(string.Format("RFC de la Transferencia en la poliza {0}", poliza.NumUnidenPol));
                                                }

                                                if (string.IsNullOrEmpty(transferencia.Monto.ToString().Trim()))
                                                {
                                                    camposMandatorios.Add(string.Format("Monto de la Transferencia en la poliza {0}", poliza.NumUnidenPol));
                                                }
                                            }
                                        }

                                        if (transaccion.OtrMetodoPago != null && transaccion.OtrMetodoPago.Count > 0)
                                        {
                                            // OtrMetodoPago is keyed on MetoPagoPol. When that is
                                            // present, its Fecha, Benef, RFC and Monto are
                                            // required.
                                            foreach (CLS_PLZ_OtrMetodoPago othermetodopago in transaccion.OtrMetodoPago)
                                            {
                                                if (string.IsNullOrEmpty(othermetodopago.MetoPagoPol))
                                                {
                                                    camposMandatorios.Add(string.Format("MetoPagoPol en OtrMetodoPago en la poliza {0}", poliza.NumUnidenPol));
                                                }
                                                else
                                                {
                                                    if (string.IsNullOrEmpty(othermetodopago.Fecha.ToString().Trim()))
                                                    {
                                                        camposMandatorios.Add(string.Format("Fecha del MetoPagoPol {0} en OtrMetodoPago en la poliza {1}", othermetodopago.MetoPagoPol, poliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(othermetodopago.Benef))
                                                    {
                                                        camposMandatorios.Add(string.Format("Benef del MetoPagoPol {0} en OtrMetodoPago en la poliza {1}", othermetodopago.MetoPagoPol, poliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(othermetodopago.RFC))
                                                    {
                                                        camposMandatorios.Add(string.Format("RFC del MetoPagoPol {0} en OtrMetodoPago en la poliza {1}", othermetodopago.MetoPagoPol, poliza.NumUnidenPol));
                                                    }

                                                    if (string.IsNullOrEmpty(othermetodopago.Monto.ToString().Trim()))
                                                    {
                                                        camposMandatorios.Add(string.Format("Monto del MetoPagoPol {0} en OtrMetodoPago en la poliza {1}", othermetodopago.MetoPagoPol, poliza.NumUnidenPol));
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // A poliza that has a NumUnidenPol but no transactions is
                                    // reported as missing Transaccion.
                                    camposMandatorios.Add("Transaccion");
                                }
                            }
                        }
                    }
                    else
                    {
                        camposMandatorios.Add("Poliza");
                    }
                }
                else
                {
                    camposMandatorios.Add("Polizas");
                }

                // Nothing is thrown when no field is missing.
                if (camposMandatorios.Count > 0)
                {
                    // For example, an empty TipoSolicitud and a single poliza without NumUnidenPol
                    // give the list "TipoSolicitud, NumUnidenPol de alguna poliza" after the fixed
                    // prefix.
                    throw new Exception("Faltan Campos mandatorios para el Catálogo de cuentas: " + string.Join(", ", camposMandatorios.ToArray()));
                }
            }
            catch (Exception e)
            {
                throw e;
            }

        }

        /// <summary>
        /// This writes the auxiliary folio report as XML without a byte-order mark. It does not
        /// build an original string or a seal itself. It writes whatever Sello, noCertificado and
        /// Certificado the entity already holds.
        /// </summary>
        public byte[] GeneraXMLRepAux(CLS_RepAux_RepAuxFol RepAux)
        {
            byte[] xml = null;

            try
            {
                // The report is built in memory and copied out after the writer is closed.
                System.IO.MemoryStream mStream = new System.IO.MemoryStream();

                XmlTextWriter xmlW = new XmlTextWriter(mStream, new UTF8Encoding(false));
                xmlW.WriteStartDocument();

                xmlW.Formatting = System.Xml.Formatting.Indented;
                //RepAuxFol
                xmlW.WriteStartElement("RepAux:" + "RepAuxFol");
                // The RepAux prefix declared here is the prefix that every element name of this
                // report uses.
                xmlW.WriteStartAttribute("xmlns:" + "RepAux");
                xmlW.WriteString(@"http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/AuxiliarFolios");
                xmlW.WriteEndAttribute();
                xmlW.WriteStartAttribute("xmlns:" + "xsi");
                xmlW.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                xmlW.WriteEndAttribute();

                // Only the xsd location is given here, without the namespace-uri pair that the
                // other documents use.
                string schemaVer = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/AuxiliarFolios/AuxiliarFolios_1_2.xsd"; 
                xmlW.WriteStartAttribute("xsi:" + "schemaLocation");
                xmlW.WriteString(schemaVer.Trim());
                xmlW.WriteEndAttribute();

                // These values are read through ToString().Trim(), which requires each of them to
                // be non-null whenever RepAux is given.
                if (RepAux !=  null)
                {
                    // The header attributes come out in the order Version, RFC, Mes, Anio,
                    // TipoSolicitud, NumOrden, NumTramite, Sello, noCertificado, Certificado. The
                    // test trims first, so a value made only of spaces is left out completely
                    // instead of being written empty.
                    if (!string.IsNullOrEmpty(RepAux.Version.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Version");
                        xmlW.WriteString(RepAux.Version.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.RFC.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("RFC");
                        xmlW.WriteString(RepAux.RFC.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Mes.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Mes");
                        xmlW.WriteString(RepAux.Mes.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Anio.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Anio");
                        xmlW.WriteString(RepAux.Anio.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.TipoSolicitud.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("TipoSolicitud");
                        xmlW.WriteString(RepAux.TipoSolicitud.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.NumOrden.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("NumOrden");
                        xmlW.WriteString(RepAux.NumOrden.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.NumTramite.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("NumTramite");
                        xmlW.WriteString(RepAux.NumTramite.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Sello.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Sello");
                        xmlW.WriteString(RepAux.Sello.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.noCertificado.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("noCertificado");
                        xmlW.WriteString(RepAux.noCertificado.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Certificado.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Certificado");
                        xmlW.WriteString(RepAux.Certificado.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    // Each DetAuxFol entry becomes its own DetAuxFol element, opened and closed
                    // within one pass of this loop.
                    if (RepAux.DetAuxFol != null && RepAux.DetAuxFol.Count > 0)
                    {
                        //RepAux

                        foreach (CLS_RepAux_DetAuxFol detAux in RepAux.DetAuxFol)
                        {
                            xmlW.WriteStartElement("RepAux:" + "DetAuxFol");
                            // NumUnIdenPol is trimmed. It is also the key that decides which
                            // CompNal entries belong under this element.
                            if (!string.IsNullOrEmpty(detAux.NumUnIdenPol.ToString().Trim()))
                            {
                                xmlW.WriteStartAttribute("NumUnIdenPol");
                                xmlW.WriteString(detAux.NumUnIdenPol.ToString().Trim());
                                xmlW.WriteEndAttribute();
                            }
                            // The date is written as yyyy-MM-dd and without a trim.
                            if (!string.IsNullOrEmpty(detAux.Fecha.ToString().Trim()))
                            {
                                xmlW.WriteStartAttribute("Fecha");
                                xmlW.WriteString(detAux.Fecha.ToString("yyyy-MM-dd"));
                                xmlW.WriteEndAttribute();
                            }

                            // The CompNal entries come from this entry's own list, and the
                            // NumPoliza test below can still drop some of them. With NumUnIdenPol
                            // "P1", an entry whose NumPoliza is " P1 " is written and one with
                            // "P2" is not.
                            if (detAux.CompNal != null && detAux.CompNal.Count > 0)
                            {
                                //CompNal

                                foreach (CLS_RepAux_CompNal compNal in detAux.CompNal)
                                {
                                    // Only CompNal entries whose NumPoliza equals this entry's
                                    // NumUnIdenPol, after trimming both, are written.
                                    if (compNal.NumPoliza.ToString().Trim() == detAux.NumUnIdenPol.ToString().Trim())
                                    { 
                                        xmlW.WriteStartElement("RepAux:" + "CompNal");
                                        if (!string.IsNullOrEmpty(compNal.UUID_CFDI.ToString().Trim()))
                                        {
                                            xmlW.WriteStartAttribute("UUID_CFDI");
                                            xmlW.WriteString(compNal.UUID_CFDI.ToString().Trim());
                                            xmlW.WriteEndAttribute();
                                        }
                                        // MontoTotal is written with plain ToString() here, not
                                        // F2, so its decimals follow the stored value.
                                        if (!string.IsNullOrEmpty(compNal.MontoTotal.ToString().Trim()))
                                        {
                                            xmlW.WriteStartAttribute("MontoTotal");
                                            xmlW.WriteString(compNal.MontoTotal.ToString().Trim());
                                            xmlW.WriteEndAttribute();
                                        }
                                        if (!string.IsNullOrEmpty(compNal.RFC.ToString().Trim()))
                                        {
                                            xmlW.WriteStartAttribute("RFC");
                                            xmlW.WriteString(compNal.RFC.ToString().Trim());
                                            xmlW.WriteEndAttribute();
                                        }
                                        if (!string.IsNullOrEmpty(compNal.MetPagoAux.ToString().Trim()))
                                        {
                                            xmlW.WriteStartAttribute("MetPagoAux");
                                            xmlW.WriteString(compNal.MetPagoAux.ToString().Trim());
                                            xmlW.WriteEndAttribute();
                                        }
                                        if (!string.IsNullOrEmpty(compNal.Moneda.ToString().Trim()))
                                        {
                                            xmlW.WriteStartAttribute("Moneda");
                                            xmlW.WriteString(compNal.Moneda.ToString().Trim());
                                            xmlW.WriteEndAttribute();
                                        }
                                        // The property TipCambio is written under the attribute
                                        // name TipCamb.
                                        if (!string.IsNullOrEmpty(compNal.TipCambio.ToString().Trim()))
                                        {
                                            xmlW.WriteStartAttribute("TipCamb");
                                            xmlW.WriteString(compNal.TipCambio.ToString().Trim());
                                            xmlW.WriteEndAttribute();
                                        }
                                        // This closes the CompNal element inside the current
                                        // DetAuxFol.
                                        xmlW.WriteEndElement();
                                    }
                                }                                
                                
                            }

                            // ComprNalOtr entries are written without any NumPoliza test, so every
                            // entry in the list appears under the current DetAuxFol.
                            if (detAux.ComprNalOtr != null && detAux.ComprNalOtr.Count > 0)
                            {
                                //ComprNalOtr

                                foreach (CLS_RepAux_ComprNalOtr complOtr in detAux.ComprNalOtr)
                                {
                                    xmlW.WriteStartElement("RepAux:" + "ComprNalOtr");
                                    if (!string.IsNullOrEmpty(complOtr.CFD_CBB_Serie.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("CFD_CBB_Serie");
                                        xmlW.WriteString(complOtr.CFD_CBB_Serie.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(complOtr.CFD_CBB_NumFol.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("CFD_CBB_NumFol");
                                        xmlW.WriteString(complOtr.CFD_CBB_NumFol.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    // The amount uses plain ToString(), like the other amounts in
                                    // this report.
                                    if (!string.IsNullOrEmpty(complOtr.MontoTotal.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("MontoTotal");
                                        xmlW.WriteString(complOtr.MontoTotal.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(complOtr.RFC.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("RFC");
                                        xmlW.WriteString(complOtr.RFC.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(complOtr.MetPagoAux.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("MetPagoAux");
                                        xmlW.WriteString(complOtr.MetPagoAux.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(complOtr.Moneda.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("Moneda");
                                        xmlW.WriteString(complOtr.Moneda.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(complOtr.TipCamb.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("TipCamb");
                                        xmlW.WriteString(complOtr.TipCamb.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    xmlW.WriteEndElement();
                                }

                            }

                            // The entries of the CompExt list are written as elements named
                            // ComprExt.
                            if (detAux.CompExt != null && detAux.CompExt.Count > 0)
                            {
                                //ComprExt

                                foreach (CLS_RepAux_CompExt complOtr in detAux.CompExt)
                                {
                                    xmlW.WriteStartElement("RepAux:" + "ComprExt");
                                    if (!string.IsNullOrEmpty(complOtr.NumFactExt.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("NumFactExt");
                                        xmlW.WriteString(complOtr.NumFactExt.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(complOtr.TaxID.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("TaxID");
                                        xmlW.WriteString(complOtr.TaxID.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    // MontoTotal again uses plain ToString() rather than a fixed
                                    // number of decimals.
                                    if (!string.IsNullOrEmpty(complOtr.MontoTotal.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("MontoTotal");
                                        xmlW.WriteString(complOtr.MontoTotal.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(complOtr.MetPagoAux.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("MetPagoAux");
                                        xmlW.WriteString(complOtr.MetPagoAux.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(complOtr.Moneda.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("Moneda");
                                        xmlW.WriteString(complOtr.Moneda.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(complOtr.TipCamb.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("TipCamb");
                                        xmlW.WriteString(complOtr.TipCamb.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    xmlW.WriteEndElement();
                                }

                            }

                            // This closes the current DetAuxFol, so the next entry starts as its
                            // sibling.
                            xmlW.WriteEndElement();
                        }

                    }
                }


                // This closes the root RepAuxFol element.
                xmlW.WriteEndElement();
                xmlW.Close();

                xml = mStream.ToArray();
            }
            catch (Exception e)
            {
                throw e;
            }

            return xml;
        }

        /// <summary>
        /// This writes the auxiliary folio report with one DetAuxFol element per entry in
        /// RepAux.DetAuxFol. The CompNal entries are taken from RepAuxEspirit.CompNal and matched
        /// to each entry by poliza number.
        /// </summary>
        public byte[] GeneraXMLRepAuxEspirit(CLS_RepAux_RepAuxFol RepAux, CLS_RepAux_DetAuxFol RepAuxEspirit)
        {
            byte[] xml = null;

            try
            {
                // The document is built in memory, as in the other writers.
                System.IO.MemoryStream mStream = new System.IO.MemoryStream();

                XmlTextWriter xmlW = new XmlTextWriter(mStream, new UTF8Encoding(false));
                xmlW.WriteStartDocument();

                xmlW.Formatting = System.Xml.Formatting.Indented;
                //RepAuxFol
                xmlW.WriteStartElement("RepAux:" + "RepAuxFol");
                xmlW.WriteStartAttribute("xmlns:" + "RepAux");
                xmlW.WriteString(@"http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/AuxiliarFolios");
                xmlW.WriteEndAttribute();
                xmlW.WriteStartAttribute("xmlns:" + "xsi");
                xmlW.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                xmlW.WriteEndAttribute();

                string schemaVer = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/AuxiliarFolios/AuxiliarFolios_1_2.xsd";
                xmlW.WriteStartAttribute("xsi:" + "schemaLocation");
                xmlW.WriteString(schemaVer.Trim());
                xmlW.WriteEndAttribute();

                // Both arguments are required. If either is null, only the root element with its
                // namespace and schemaLocation attributes is written.
                if (RepAux != null && RepAuxEspirit != null)
                {
                    // The header attributes are read from RepAux only. RepAuxEspirit contributes
                    // nothing but its CompNal list.
                    if (!string.IsNullOrEmpty(RepAux.Version.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Version");
                        xmlW.WriteString(RepAux.Version.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.RFC.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("RFC");
                        xmlW.WriteString(RepAux.RFC.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Mes.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Mes");
                        xmlW.WriteString(RepAux.Mes.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Anio.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Anio");
                        xmlW.WriteString(RepAux.Anio.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.TipoSolicitud.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("TipoSolicitud");
                        xmlW.WriteString(RepAux.TipoSolicitud.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.NumOrden.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("NumOrden");
                        xmlW.WriteString(RepAux.NumOrden.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.NumTramite.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("NumTramite");
                        xmlW.WriteString(RepAux.NumTramite.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Sello.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Sello");
                        xmlW.WriteString(RepAux.Sello.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.noCertificado.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("noCertificado");
                        xmlW.WriteString(RepAux.noCertificado.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAux.Certificado.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Certificado");
                        xmlW.WriteString(RepAux.Certificado.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    // primerDetAuxFol records whether the DetAuxFol opened before the loop has
                    // already been used.
                    if (RepAux.DetAuxFol != null && RepAux.DetAuxFol.Count > 0)
                    {
                        //RepAux
                        bool primerDetAuxFol = true;
                        xmlW.WriteStartElement("RepAux:" + "DetAuxFol");

                        // If RepAux.DetAuxFol is null or empty, no DetAuxFol element is written at
                        // all, because the first one is opened only inside this branch.
                        foreach(CLS_RepAux_DetAuxFol detAux in RepAux.DetAuxFol)
                        {
                            // The first entry writes its attributes onto the element opened before
                            // the loop. Later entries open their own element. The WriteEndElement
                            // at the end of each pass closes whichever element is open, so the
                            // entries come out as siblings.
                            if (primerDetAuxFol)
                            {
                                // Clearing the flag sends every later entry into the else branch,
                                // which opens its own element.
                                primerDetAuxFol = false;
                                if (!string.IsNullOrEmpty(detAux.NumUnIdenPol.ToString().Trim()))
                                {
                                    xmlW.WriteStartAttribute("NumUnIdenPol");
                                    xmlW.WriteString(detAux.NumUnIdenPol.ToString().Trim());
                                    xmlW.WriteEndAttribute();
                                }
                                if (!string.IsNullOrEmpty(detAux.Fecha.ToString().Trim()))
                                {
                                    xmlW.WriteStartAttribute("Fecha");
                                    xmlW.WriteString(detAux.Fecha.ToString("yyyy-MM-dd"));
                                    xmlW.WriteEndAttribute();
                                }
                            }
                            else
                            {
                                xmlW.WriteStartElement("RepAux:" + "DetAuxFol");

                                if (!string.IsNullOrEmpty(detAux.NumUnIdenPol.ToString().Trim()))
                                {
                                    xmlW.WriteStartAttribute("NumUnIdenPol");
                                    xmlW.WriteString(detAux.NumUnIdenPol.ToString().Trim());
                                    xmlW.WriteEndAttribute();
                                }
                                if (!string.IsNullOrEmpty(detAux.Fecha.ToString().Trim()))
                                {
                                    xmlW.WriteStartAttribute("Fecha");
                                    xmlW.WriteString(detAux.Fecha.ToString("yyyy-MM-dd"));
                                    xmlW.WriteEndAttribute();
                                }
                            }

                            // The whole shared CompNal list is scanned once for each DetAuxFol.
                            // With entries P1 and P2 and CompNal NumPoliza values P1, P2, P1, the
                            // first DetAuxFol gets two CompNal elements and the second gets one,
                            // while entries matching no poliza are never written. ComprNalOtr and
                            // CompExt are not written by this method.
                            if (RepAuxEspirit.CompNal != null && RepAuxEspirit.CompNal.Count > 0)
                            {
                                //CompNal
                                foreach (CLS_RepAux_CompNal compNal in RepAuxEspirit.CompNal)
                                {
                                    // From the shared list, only the CompNal entries whose
                                    // NumPoliza matches this entry's NumUnIdenPol are written.
                                    // Each match becomes its own CompNal element.
                                    if (compNal.NumPoliza.ToString().Trim() == detAux.NumUnIdenPol.ToString().Trim())
                                    {
                                        xmlW.WriteStartElement("RepAux:" + "CompNal");

                                        if (!string.IsNullOrEmpty(compNal.UUID_CFDI.ToString().Trim()))
                                        {
                                            xmlW.WriteStartAttribute("UUID_CFDI");
                                            xmlW.WriteString(compNal.UUID_CFDI.ToString().Trim());
                                            xmlW.WriteEndAttribute();
                                        }
                                        // MontoTotal is written with plain ToString(), as in
                                        // GeneraXMLRepAux.
                                        if (!string.IsNullOrEmpty(compNal.MontoTotal.ToString().Trim()))
                                        {
                                            xmlW.WriteStartAttribute("MontoTotal");
                                            xmlW.WriteString(compNal.MontoTotal.ToString().Trim());
                                            xmlW.WriteEndAttribute();
                                        }
                                        if (!string.IsNullOrEmpty(compNal.RFC.ToString().Trim()))
                                        {
                                            xmlW.WriteStartAttribute("RFC");
                                            xmlW.WriteString(compNal.RFC.ToString().Trim());
                                            xmlW.WriteEndAttribute();
                                        }
                                        if (!string.IsNullOrEmpty(compNal.MetPagoAux.ToString().Trim()))
                                        {
                                            xmlW.WriteStartAttribute("MetPagoAux");
                                            xmlW.WriteString(compNal.MetPagoAux.ToString().Trim());
                                            xmlW.WriteEndAttribute();
                                        }
                                        if (!string.IsNullOrEmpty(compNal.Moneda.ToString().Trim()))
                                        {
                                            xmlW.WriteStartAttribute("Moneda");
                                            xmlW.WriteString(compNal.Moneda.ToString().Trim());
                                            xmlW.WriteEndAttribute();
                                        }
                                        if (!string.IsNullOrEmpty(compNal.TipCambio.ToString().Trim()))
                                        {
                                            // An exchange rate whose text is exactly "0" is left
                                            // out. A value such as "0.00" is still written.
                                            if (compNal.TipCambio.ToString().Trim() != "0")
                                            {
                                                xmlW.WriteStartAttribute("TipCamb");
                                                xmlW.WriteString(compNal.TipCambio.ToString().Trim());
                                                xmlW.WriteEndAttribute();
                                            }
                                        }
                                        // This closes the CompNal element, so the next match
                                        // becomes its sibling.
                                        xmlW.WriteEndElement();
                                    }
                                }
                            }

                            // This closes the DetAuxFol of this pass.
                            xmlW.WriteEndElement();
                        }
                    }
                }


                // This closes the root RepAuxFol element.
                xmlW.WriteEndElement();
                xmlW.Close();

                xml = mStream.ToArray();
            }
            catch (Exception e)
            {
                throw e;
            }

            return xml;
        }

        /// <summary>
        /// This writes the account auxiliary report as XML without a byte-order mark. It does not
        /// build an original string or a seal. It writes whatever seal and certificate the entity
        /// already holds.
        /// </summary>
        public byte[] GeneraXMLRepAuxCuentas(CLS_AuxCts_AuxiliarCtas RepAuxCtas)
        {
            byte[] xml = null;

            try
            {
                // The report is assembled in memory and copied out after the writer is closed.
                System.IO.MemoryStream mStream = new System.IO.MemoryStream();

                XmlTextWriter xmlW = new XmlTextWriter(mStream, new UTF8Encoding(false));
                xmlW.WriteStartDocument();

                xmlW.Formatting = System.Xml.Formatting.Indented;
                //AuxiliarCtas
                xmlW.WriteStartElement("AuxiliarCtas:" + "AuxiliarCtas");
                // The AuxiliarCtas prefix declared here is also used by Cuenta and DetalleAux, so
                // the names have to stay in step.
                xmlW.WriteStartAttribute("xmlns:" + "AuxiliarCtas");
                xmlW.WriteString(@"http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/AuxiliarCtas");
                xmlW.WriteEndAttribute();
                xmlW.WriteStartAttribute("xmlns:" + "xsi");
                xmlW.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                xmlW.WriteEndAttribute();

                string schemaVer = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_1/AuxiliarCtas/AuxiliarCtas_1_1.xsd";
                xmlW.WriteStartAttribute("xsi:" + "schemaLocation");
                xmlW.WriteString(schemaVer.Trim());
                xmlW.WriteEndAttribute();

                // These values are read through ToString().Trim(), which requires each of them to
                // be non-null whenever RepAuxCtas is given.
                if (RepAuxCtas != null)
                {
                    // The header attributes come out in the order Version, RFC, Mes, Anio,
                    // TipoSolicitud, NumOrden, NumTramite, Sello, noCertificado, Certificado. Each
                    // one is trimmed and written only when its trimmed text is not empty.
                    if (!string.IsNullOrEmpty(RepAuxCtas.Version.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Version");
                        xmlW.WriteString(RepAuxCtas.Version.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.RFC.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("RFC");
                        xmlW.WriteString(RepAuxCtas.RFC.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.Mes.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Mes");
                        xmlW.WriteString(RepAuxCtas.Mes.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.Anio.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Anio");
                        xmlW.WriteString(RepAuxCtas.Anio.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.TipoSolicitud.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("TipoSolicitud");
                        xmlW.WriteString(RepAuxCtas.TipoSolicitud.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.NumOrden.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("NumOrden");
                        xmlW.WriteString(RepAuxCtas.NumOrden.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.NumTramite.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("NumTramite");
                        xmlW.WriteString(RepAuxCtas.NumTramite.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.Sello.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Sello");
                        xmlW.WriteString(RepAuxCtas.Sello.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.noCertificado.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("noCertificado");
                        xmlW.WriteString(RepAuxCtas.noCertificado.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(RepAuxCtas.Certificado.ToString().Trim()))
                    {
                        xmlW.WriteStartAttribute("Certificado");
                        xmlW.WriteString(RepAuxCtas.Certificado.ToString().Trim());
                        xmlW.WriteEndAttribute();
                    }

                    // Each account becomes a Cuenta element. Its NumCta, DesCta, SaldoIni and
                    // SaldoFin attributes are written before any of its DetalleAux children.
                    if (RepAuxCtas.Cuenta != null && RepAuxCtas.Cuenta.Count > 0)
                    {
                        //Cuenta
                        foreach (CLS_AuxCts_Cuenta cuenta in RepAuxCtas.Cuenta)
                        {
                            xmlW.WriteStartElement("AuxiliarCtas:" + "Cuenta");
                            if (!string.IsNullOrEmpty(cuenta.NumCta.ToString().Trim()))
                            {
                                xmlW.WriteStartAttribute("NumCta");
                                xmlW.WriteString(cuenta.NumCta.ToString().Trim());
                                xmlW.WriteEndAttribute();
                            }
                            if (!string.IsNullOrEmpty(cuenta.DesCta.ToString().Trim()))
                            {
                                xmlW.WriteStartAttribute("DesCta");
                                xmlW.WriteString(cuenta.DesCta.ToString().Trim());
                                xmlW.WriteEndAttribute();
                            }
                            if (!string.IsNullOrEmpty(cuenta.SaldoIni.ToString().Trim()))
                            {
                                xmlW.WriteStartAttribute("SaldoIni");
                                // The balances are written with plain ToString(), not F2. The
                                // number of decimals therefore follows the value itself.
                                xmlW.WriteString(cuenta.SaldoIni.ToString().Trim());
                                xmlW.WriteEndAttribute();
                            }
                            if (!string.IsNullOrEmpty(cuenta.SaldoFin.ToString().Trim()))
                            {
                                xmlW.WriteStartAttribute("SaldoFin");
                                xmlW.WriteString(cuenta.SaldoFin.ToString().Trim());
                                xmlW.WriteEndAttribute();
                            }

                            // Each DetalleAux entry is one movement of the account, written in
                            // list order inside the current Cuenta.
                            if (cuenta.DetalleAux != null && cuenta.DetalleAux.Count > 0)
                            {
                                //DetalleAux
                                foreach (CLS_AuxCts_DetalleAux detAux in cuenta.DetalleAux)
                                {
                                    xmlW.WriteStartElement("AuxiliarCtas:" + "DetalleAux");
                                    if (!string.IsNullOrEmpty(detAux.Fecha.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("Fecha");
                                        // The date is written as yyyy-MM-dd. For example, 5 March
                                        // 2015 becomes "2015-03-05".
                                        xmlW.WriteString(detAux.Fecha.ToString("yyyy-MM-dd").Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(detAux.NumUnIdenPol.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("NumUnIdenPol");
                                        xmlW.WriteString(detAux.NumUnIdenPol.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(detAux.Concepto.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("Concepto");
                                        xmlW.WriteString(detAux.Concepto.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    // Debe and Haber use plain ToString(), like the balances
                                    // above, so their text depends on the stored value rather than
                                    // on a fixed two-decimal format.
                                    if (!string.IsNullOrEmpty(detAux.Debe.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("Debe");
                                        xmlW.WriteString(detAux.Debe.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(detAux.Haber.ToString().Trim()))
                                    {
                                        xmlW.WriteStartAttribute("Haber");
                                        xmlW.WriteString(detAux.Haber.ToString().Trim());
                                        xmlW.WriteEndAttribute();
                                    }

                                    // This closes the DetalleAux element, so the next movement
                                    // becomes its sibling.
                                    xmlW.WriteEndElement();
                                }

                            }
                            // This closes the Cuenta after all of its movements.
                            xmlW.WriteEndElement();
                        }

                    }
                }


                // This closes the root AuxiliarCtas element.
                xmlW.WriteEndElement();
                xmlW.Close();

                xml = mStream.ToArray();
            }
            catch (Exception e)
            {
                throw e;
            }

            return xml;
        }


        /// <summary>
        /// This adds one field to the original string, trimmed. Null or empty values are never
        /// added, so there are never empty slots between the "|" separators. A value made only of
        /// spaces is added as an empty string.
        /// </summary>
        private void AddToList(string field)
        {
            if (!string.IsNullOrEmpty(field))
            {
                // Each call appends one slot at the end of the list. The order of the AddToList
                // calls in the GeneraCadena methods is therefore the field order of the original
                // string.
                _fields.Add(field.Trim());
            }
        }
    }
}

/*
 * Builds the XML documents of an electronic accounting set: an account catalog, a trial balance
 * and a period's policies, each with a seal, plus auxiliary reports by folio and by account that
 * are written without one. For the three sealed kinds, a GeneraContabilidadElectronica method gets
 * the certificate active today from CLS_CertificadoBAL and stops if it has expired. It then puts
 * the certificate number and data on the entity and runs, in order, the mandatory-field check, the
 * character cleaner, the original-string builder, FirebirdCryptography.EncryptDataSHA1 and the XML
 * writer. The original string is gathered in the shared _fields list through AddToList and framed
 * as ||a|b|c||. The seal computed from that string is written as an attribute next to the values
 * it covers. Every XML writer streams attributes and nested elements into a MemoryStream, leaves
 * empty values out and returns the bytes; the auxiliary writers only serialize what their entities
 * already hold.
 */
using Cryptography.Components;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;
using LORVAVEX.MINETRA.Satelites.Dalvatix;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer
{
    /// <summary>
    /// The only instance state is _fields, so one instance can run the generators one after
    /// another. Each GeneraCadena method starts by replacing _fields. The list therefore only
    /// reflects the most recent original string built on this instance, and two builds must not
    /// interleave on the same object.
    /// </summary>
    public class CLS_ContabilidadHandler13BAL
    {
        #region Variables privadas
        /// <summary>
        /// Ordered pieces of the original string under construction. AddToList appends to it and
        /// the GeneraCadena methods join it with pipes. Its order is exactly the order of the
        /// AddToList calls, and that order decides the text that gets sealed, so moving one call
        /// changes every seal produced afterwards.
        /// </summary>
        private List<string> _fields;
        #endregion

        #region Constructores
        public CLS_ContabilidadHandler13BAL()
        {
            // Initialised so AddToList never meets a null list. Each GeneraCadena method still
            // installs a fresh list before adding anything, so what is created here is never part
            // of a string.
            _fields = new List<string>();
        }
        #endregion

        #region Metodos Catalogo         

        /// <summary>
        /// Returns the XML bytes for the account catalog after sealing it. The entity is changed in
        /// place: noCertificado, Certificado, the cleaned strings, CadenaOriginal and Sello are all
        /// written back to the object the caller passed. After a successful call the caller's
        /// object matches the returned XML.
        /// </summary>
        public byte[] GeneraContabilidadElectronicaCatalogo(CLS_CatalogoEntity Catalogo)
        {
            CLS_CertificadoInfo SATCert = null;
            FirebirdCryptography fbCrypto;
            DateTime FechaVigencia;
            bool prosigue = false;

            try
            {
                CLS_CertificadoBAL certBAL = new CLS_CertificadoBAL();
                // The certificate is requested for today's date. A null result means there is no
                // active certificate; prosigue then stays false and the whole sealing block below
                // is skipped.
                SATCert = certBAL.GetCertificadoActivo(DateTime.Today);
                fbCrypto = new FirebirdCryptography();

                if (SATCert != null)
                {
                    // The key size is set on the crypto helper before anything reads the key file,
                    // because this same instance later computes the seal with that key.
                    fbCrypto.PrivateKeySize = SATCert.PrivateKeyLength;
                    // The restored key file is stored on SATCert.ResultKeyFile. The expiry read
                    // just below and the EncryptDataSHA1 call further down then both use the same
                    // restored file, and it is restored only once per call.
                    SATCert.ResultKeyFile = certBAL.RestoreCertificadoFileFromDb(SATCert);
                    FechaVigencia = fbCrypto.GetDateOfExpiry(SATCert.ResultKeyFile);

                    // DateTime.Today carries no time part. An expiry equal to today's midnight or
                    // earlier therefore throws "Certificado Expiro" before the catalog is touched,
                    // and no seal or XML is produced.
                    if (DateTime.Today >= FechaVigencia)
                    {
                        throw new Exception("Certificado Expiro");
                    }
                    else
                    {
                        prosigue = true;
                    }
                }

                // When no active certificate was found, prosigue is false: validation, cleaning,
                // the original string and the seal are all skipped. The XML is then built from the
                // entity as received, and seal and certificate attributes appear only if the
                // caller had already filled them.
                if (prosigue)
                {
                    // The certificate number and data are placed on the entity before cleaning, so
                    // they pass through EliminaCaracteresEspeciales like the other header strings.
                    // Neither value is part of the catalog's original string; both are only
                    // written as XML attributes.
                    Catalogo.noCertificado = SATCert.SerialNumber;
                    Catalogo.Certificado = SATCert.Data;

                    // Validation comes first, so an incomplete catalog throws before any string or
                    // seal exists. Its message lists every missing value at once.
                    VerificarCamposMandatoriosCatalogo(Catalogo);
                    // Cleaning has to come before GeneraCadenaCatalogo. A pipe left inside a value
                    // would add an extra separator to the original string, and the XML, written
                    // from the same cleaned entity, would show text that differs from what was
                    // sealed.
                    Catalogo = VerificaCaracteresEspecialesCatalogo(Catalogo);
                    Catalogo.CadenaOriginal = GeneraCadenaCatalogo(Catalogo);
                    // The seal is computed over the exact string just stored in CadenaOriginal.
                    // Any later change to a field that feeds the string would leave the XML out of
                    // step with its own seal, so nothing between here and the XML writer may
                    // modify those fields.
                    Catalogo.Sello = fbCrypto.EncryptDataSHA1(Catalogo.CadenaOriginal, SATCert.ResultKeyFile);
                }

            }
            catch (Exception ex)
            {
                // The catch only rethrows. A failure in any step above, such as an expired
                // certificate, a missing field or a crypto error, reaches the caller, and no bytes
                // are returned.
                throw ex;
            }

            // Runs outside the try, after Sello has been set, so the seal and certificate are
            // among the attributes written. It also runs when prosigue was false, producing an
            // unsealed document.
            return GeneraXMLCatalogo(Catalogo);
        }

        /// <summary>
        /// Serializes a catalog entity to indented XML without validating or sealing it. Whatever
        /// Sello, noCertificado and Certificado hold is copied as is. Each account in Ctas becomes
        /// one Ctas child element of the root, in list order.
        /// </summary>
        public byte[] GeneraXMLCatalogo(CLS_CatalogoEntity Catalogo)
        {
            byte[] bXMLResult = null;

            try
            {
                MemoryStream ms = new MemoryStream();
                // Encoding.UTF8 makes the writer emit a byte order mark at the start of the
                // stream. The other XML builders in this class pass new UTF8Encoding(false), which
                // writes none, so only catalog output begins with those marker bytes.
                XmlTextWriter writer = new XmlTextWriter(ms, Encoding.UTF8);

                // Writes the XML declaration, whose encoding name comes from the writer's
                // encoding. Formatting is set right after, while still before the root element, so
                // the whole tree is indented.
                writer.WriteStartDocument();
                writer.Formatting = Formatting.Indented;
                // The prefix is part of the element name string, and the xmlns declaration that
                // binds it is written by hand as an ordinary attribute just after. The two
                // literals must change together, or the prefix would point to no namespace.
                writer.WriteStartElement("catalogocuentas:Catalogo");

                writer.WriteStartAttribute("xmlns:catalogocuentas");
                writer.WriteString("http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/CatalogoCuentas");
                writer.WriteEndAttribute();

                writer.WriteStartAttribute("xmlns:xsi");
                writer.WriteString("http://www.w3.org/2001/XMLSchema-instance");
                writer.WriteEndAttribute();

                // The literal pairs the namespace URI with its schema file, separated by one
                // space. Trim removes only the leading space and leaves the inner separator
                // intact.
                string schemaLocation = " http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/CatalogoCuentas http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/CatalogoCuentas/CatalogoCuentas_1_3.xsd";
                writer.WriteStartAttribute("xsi:schemaLocation");
                writer.WriteString(schemaLocation.Trim());
                writer.WriteEndAttribute();

                // Each header attribute is written only when its value is non-empty, so a missing
                // value produces no attribute rather than an empty one. The order of these blocks
                // is the attribute order in the output document.
                if (!string.IsNullOrEmpty(Catalogo.Version))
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

                if (!string.IsNullOrEmpty(Catalogo.Mes))
                {
                    writer.WriteStartAttribute("Mes");
                    // Mes goes through WriteValue while Version and RFC use WriteString. For a
                    // string argument both emit the same escaped text, so the output does not
                    // depend on which call is used.
                    writer.WriteValue(Catalogo.Mes);
                    writer.WriteEndAttribute();
                }

                // The year is turned into text only for the emptiness test. WriteValue then writes
                // the value through the writer's own conversion, not through the ToString used in
                // the test.
                if (!string.IsNullOrEmpty(Catalogo.Ano.ToString()))
                {
                    writer.WriteStartAttribute("Anio");
                    writer.WriteValue(Catalogo.Ano);
                    writer.WriteEndAttribute();
                }

                // Sello, noCertificado and Certificado follow the period attributes. When this
                // method is called from GeneraContabilidadElectronicaCatalogo, they carry the seal
                // and the certificate set just before.
                if (!string.IsNullOrEmpty(Catalogo.Sello))
                {
                    writer.WriteStartAttribute("Sello");
                    writer.WriteValue(Catalogo.Sello);
                    writer.WriteEndAttribute();
                }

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

                // A null or empty account list leaves a root with attributes only. Otherwise each
                // account opens a Ctas element that is closed at the end of its own iteration, so
                // the nesting stays balanced for any number of accounts.
                if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                {
                    foreach (CLS_CtasEntity cuenta in Catalogo.Ctas)
                    {
                        writer.WriteStartElement("catalogocuentas:Ctas");

                        // Account attributes follow the header rule, and empty strings are left
                        // out. The order CodAgrup, NumCta, Desc, SubCtaDe, Nivel, Natur is the
                        // same order GeneraCadenaCatalogo uses for each account's part of the
                        // string.
                        if (!string.IsNullOrEmpty(cuenta.CodAgrup))
                        {
                            writer.WriteStartAttribute("CodAgrup");
                            writer.WriteString(cuenta.CodAgrup);
                            writer.WriteEndAttribute();
                        }

                        if (!string.IsNullOrEmpty(cuenta.NumCta))
                        {
                            writer.WriteStartAttribute("NumCta");
                            writer.WriteString(cuenta.NumCta);
                            writer.WriteEndAttribute();
                        }

                        if (!string.IsNullOrEmpty(cuenta.Desc))
                        {
                            writer.WriteStartAttribute("Desc");
                            writer.WriteString(cuenta.Desc);
                            writer.WriteEndAttribute();
                        }

                        // SubCtaDe is optional in both the XML and the original string. An account
                        // without it simply has one value fewer, five instead of six, in its share
                        // of the string.
                        if (!string.IsNullOrEmpty(cuenta.SubCtaDe))
                        {
                            writer.WriteStartAttribute("SubCtaDe");
                            writer.WriteString(cuenta.SubCtaDe);
                            writer.WriteEndAttribute();
                        }

                        // Nivel is tested through its text form and written with WriteValue, so
                        // the attribute comes from the writer's conversion of the value itself.
                        if (!string.IsNullOrEmpty(cuenta.Nivel.ToString()))
                        {
                            writer.WriteStartAttribute("Nivel");
                            writer.WriteValue(cuenta.Nivel);
                            writer.WriteEndAttribute();
                        }

                        if (!string.IsNullOrEmpty(cuenta.Natur))
                        {
                            writer.WriteStartAttribute("Natur");
                            writer.WriteString(cuenta.Natur);
                            writer.WriteEndAttribute();
                        }

                        // Closes this account's Ctas element before the next account opens its
                        // own, so accounts are siblings under the root.
                        writer.WriteEndElement();
                    }
                }
                // Closes the root. Close then flushes the writer's buffer into the MemoryStream
                // and closes it. ToArray still works on a closed MemoryStream, so the bytes are
                // copied afterwards; reading them before Close could miss buffered text.
                writer.WriteEndElement();
                writer.Close();
                bXMLResult = ms.ToArray();
            }
            catch (Exception ex)
            {
                // Any writer failure is rethrown to the caller, and bXMLResult is not returned in
                // that case.
                throw ex;
            }

            return bXMLResult;
        }

        /// <summary>
        /// Cleans the catalog's strings in place with EliminaCaracteresEspeciales and returns the
        /// same object, so the caller's reference and the returned one point to one entity. A null
        /// catalog is returned unchanged.
        /// </summary>
        public CLS_CatalogoEntity VerificaCaracteresEspecialesCatalogo(CLS_CatalogoEntity Catalogo)
        {
            if (Catalogo != null)
            {
                // Header fields are passed even when null or empty, because
                // EliminaCaracteresEspeciales returns such values unchanged. Mes and the year are
                // not passed through the cleaner at all.
                Catalogo.Version = EliminaCaracteresEspeciales(Catalogo.Version);
                Catalogo.noCertificado = EliminaCaracteresEspeciales(Catalogo.noCertificado);
                Catalogo.Certificado = EliminaCaracteresEspeciales(Catalogo.Certificado);
                Catalogo.RFC = EliminaCaracteresEspeciales(Catalogo.RFC);

                if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                {
                    // Every non-empty account string is cleaned; Nivel is left alone. Cleaning can
                    // shrink a value to empty, for instance a Desc made only of pipes. Such a
                    // value is then dropped from both the string and the XML, because both skip
                    // empty values.
                    foreach (CLS_CtasEntity cuenta in Catalogo.Ctas)
                    {
                        if (!string.IsNullOrEmpty(cuenta.CodAgrup))
                        {
                            cuenta.CodAgrup = EliminaCaracteresEspeciales(cuenta.CodAgrup);
                        }
                        if (!string.IsNullOrEmpty(cuenta.NumCta))
                        {
                            cuenta.NumCta = EliminaCaracteresEspeciales(cuenta.NumCta);
                        }
                        if (!string.IsNullOrEmpty(cuenta.Desc))
                        {
                            cuenta.Desc = EliminaCaracteresEspeciales(cuenta.Desc);
                        }
                        if (!string.IsNullOrEmpty(cuenta.SubCtaDe))
                        {
                            cuenta.SubCtaDe = EliminaCaracteresEspeciales(cuenta.SubCtaDe);
                        }
                        if (!string.IsNullOrEmpty(cuenta.Natur))
                        {
                            cuenta.Natur = EliminaCaracteresEspeciales(cuenta.Natur);
                        }
                    }
                }
            }
            return Catalogo;
        }

        /// <summary>
        /// Builds the catalog's original string: the header values, then each account's values in
        /// XML attribute order, joined with pipes and framed by double pipes. Example: Version 1.3,
        /// RFC XYZ, Mes 07, year Y and one account with CodAgrup 100, NumCta 1101, Desc Caja, Nivel
        /// 1, Natur D give ||1.3|XYZ|07|Y|100|1101|Caja|1|D||.
        /// </summary>
        public string GeneraCadenaCatalogo(CLS_CatalogoEntity Catalogo)
        {
            string sResult;

            try
            {
                // A fresh list is needed because _fields is an instance field. Without this reset,
                // the values of an earlier build on the same instance would be prefixed to this
                // string, and the seal would cover them too.
                _fields = new List<string>();

                // HEADER INFO DEL CATALOGO
                if (!string.IsNullOrEmpty(Catalogo.Version))
                {
                    // AddToList trims each value before adding it, so outer spaces never reach the
                    // seal, even though the XML writer for the catalog writes the untrimmed value.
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

                // CTAS
                if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                {
                    // Accounts are appended in list order. Reordering Ctas changes the string and
                    // therefore the seal, even when the content is identical, so the XML must be
                    // written from the same list order.
                    foreach (CLS_CtasEntity cuenta in Catalogo.Ctas)
                    {
                        if (!string.IsNullOrEmpty(cuenta.CodAgrup))
                        {
                            AddToList(cuenta.CodAgrup);
                        }
                        if (!string.IsNullOrEmpty(cuenta.NumCta))
                        {
                            AddToList(cuenta.NumCta);
                        }
                        if (!string.IsNullOrEmpty(cuenta.Desc))
                        {
                            AddToList(cuenta.Desc);
                        }
                        if (!string.IsNullOrEmpty(cuenta.SubCtaDe))
                        {
                            AddToList(cuenta.SubCtaDe);
                        }
                        if (!string.IsNullOrEmpty(cuenta.Nivel.ToString()))
                        {
                            AddToList(cuenta.Nivel.ToString());
                        }
                        if (!string.IsNullOrEmpty(cuenta.Natur))
                        {
                            AddToList(cuenta.Natur);
                        }
                    }
                }
                // Join puts single pipes between values, and the framing adds two at each end.
                // With no values at all the result is ||||, and with one value A it is ||A||.
                sResult = "||" + string.Join("|", _fields.ToArray()) + "||";
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return sResult;
        }
        /// <summary>
        /// Collects every missing mandatory value into one list and throws a single exception
        /// naming them, so the caller sees all gaps at once. A null catalog is reported as
        /// Catalogo, and a null or empty account list as Ctas.
        /// </summary>
        public void VerificarCamposMandatoriosCatalogo(CLS_CatalogoEntity Catalogo)
        {
            try
            {
                List<string> camposMandatorios = new List<string>();
                if (Catalogo != null)
                {
                    // The header checks do not stop at the first gap. Each missing name is
                    // appended in the order Version, Mes, Año, RFC, and that order shows up in the
                    // message.
                    if (Catalogo.Version == String.Empty) camposMandatorios.Add("Version");
                    if (Catalogo.Mes == String.Empty) camposMandatorios.Add("Mes");
                    if (Catalogo.Ano.ToString() == String.Empty) camposMandatorios.Add("Año");
                    if (Catalogo.RFC == String.Empty) camposMandatorios.Add("RFC");

                    if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                    {
                        foreach (CLS_CtasEntity cuenta in Catalogo.Ctas)
                        {
                            // The first account without NumCta adds one general message, and break
                            // ends the account loop. Accounts after it are not checked, and no
                            // per-account messages are added for that account.
                            if (cuenta.NumCta == String.Empty)
                            {
                                camposMandatorios.Add("Dentro de Ctas existen algunos sin NumCta");
                                break;
                            }
                            // Messages for the other account fields name the account by NumCta,
                            // for example "CodAgrup de la cuenta 1101" when that account lacks
                            // CodAgrup. SubCtaDe is not required.
                            if (cuenta.CodAgrup == String.Empty) camposMandatorios.Add(string.Format("CodAgrup de la cuenta {0}", cuenta.NumCta));
                            if (cuenta.Desc == String.Empty) camposMandatorios.Add(string.Format("La Descripción de la cuenta {0}", cuenta.NumCta));
                            if (cuenta.Nivel.ToString() == String.Empty) camposMandatorios.Add(string.Format("Nivel de la cuenta {0}", cuenta.NumCta));
                            if (cuenta.Natur.ToString() == String.Empty) camposMandatorios.Add(string.Format("Naturaleza de la cuenta {0}", cuenta.NumCta));
                        }
                    }
                    else camposMandatorios.Add("Ctas");
                }
                else camposMandatorios.Add("Catalogo");

                // Example of the thrown text with two gaps: "Faltan Campos mandatorios para el
                // Catálogo de cuentas: Mes, RFC". Nothing is thrown when the list stays empty, and
                // the method then simply returns.
                if (camposMandatorios.Count > 0)
                {
                    string strResult = "Faltan Campos mandatorios para el Catálogo de cuentas: " + string.Join(", ", camposMandatorios.ToArray());
                    throw new Exception(strResult);
                }
            }
            catch (Exception ex)
            {
                // Rethrowing passes the validation exception, or any other failure raised while
                // checking, straight to the caller.
                throw ex;
            }
        }
        #endregion

        #region Metodos Balanza         
        /// <summary>
        /// Runs the same certificate, validation, cleaning and sealing sequence as the catalog,
        /// applied to a trial balance. The entity is modified in place, and the XML bytes are
        /// returned.
        /// </summary>
        public byte[] GeneraContabilidadElectronicaBalanza(CLS_BalanzaEntity Balanza)
        {
            CLS_CertificadoInfo SATCert = null;
            FirebirdCryptography fbCrypto;
            DateTime FechaVigencia;
            bool prosigue = false;

            try
            {
                CLS_CertificadoBAL certBAL = new CLS_CertificadoBAL();
                // When no active certificate is returned, prosigue stays false, and the balance is
                // serialized without validation or a new seal.
                SATCert = certBAL.GetCertificadoActivo(DateTime.Today);
                fbCrypto = new FirebirdCryptography();

                if (SATCert != null)
                {
                    fbCrypto.PrivateKeySize = SATCert.PrivateKeyLength;
                    SATCert.ResultKeyFile = certBAL.RestoreCertificadoFileFromDb(SATCert);
                    // The expiry comes from the restored key file, the same file later used for
                    // the seal.
                    FechaVigencia = fbCrypto.GetDateOfExpiry(SATCert.ResultKeyFile);

                    // An expired certificate aborts before any field of the balance is touched, so
                    // the entity reaches the caller unchanged.
                    if (DateTime.Today >= FechaVigencia)
                    {
                        throw new Exception("Certificado Expiro");
                    }
                    else
                    {
                        prosigue = true;
                    }
                }

                if (prosigue)
                {
                    // The certificate number and data are written only to the XML. They are not
                    // among the values GeneraCadenaBalanza appends.
                    Balanza.noCertificado = SATCert.SerialNumber;
                    Balanza.Certificado = SATCert.Data;

                    VerificarCamposMandatoriosBalanza(Balanza);
                    // Cleaning runs before the string, so pipes inside NumCta or RFC cannot change
                    // how the sealed string is split into fields.
                    Balanza = VerificaCaracteresEspecialesBalanza(Balanza);
                    Balanza.CadenaOriginal = GeneraCadenaBalanza(Balanza);
                    // Sello has to be set before GeneraXMLBalanza runs, because the writer reads
                    // it from the entity.
                    Balanza.Sello = fbCrypto.EncryptDataSHA1(Balanza.CadenaOriginal, SATCert.ResultKeyFile);
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }

            // Runs after the try, whether or not the balance was sealed.
            return GeneraXMLBalanza(Balanza);
        }

        /// <summary>
        /// Writes the trial balance as indented XML with one Ctas child per account. It does not
        /// validate or seal; seal and certificate attributes come from the entity as given.
        /// </summary>
        public byte[] GeneraXMLBalanza(CLS_BalanzaEntity Balanza)
        {
            byte[] bXMLResult = null;

            try
            {
                MemoryStream ms = new MemoryStream();
                // UTF8Encoding(false) keeps a byte order mark out of the output, so the bytes
                // start with the XML declaration itself.
                XmlTextWriter writer = new XmlTextWriter(ms, new UTF8Encoding(false));

                writer.WriteStartDocument();
                writer.Formatting = Formatting.Indented;
                // The prefixed root name and its hand-written namespace declaration must stay
                // matched, as in the catalog writer.
                writer.WriteStartElement("BCE:Balanza");

                writer.WriteStartAttribute("xmlns:BCE");
                writer.WriteString("http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/BalanzaComprobacion");
                writer.WriteEndAttribute();

                writer.WriteStartAttribute("xmlns:xsi");
                writer.WriteString("http://www.w3.org/2001/XMLSchema-instance");
                writer.WriteEndAttribute();

                // Trim removes only the leading space of the literal; the space between the
                // namespace URI and the schema file remains.
                string schemaLocation = " http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/BalanzaComprobacion http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/BalanzaComprobacion/BalanzaComprobacion_1_3.xsd";
                writer.WriteStartAttribute("xsi:schemaLocation");
                writer.WriteString(schemaLocation.Trim());
                writer.WriteEndAttribute();

                if (!string.IsNullOrEmpty(Balanza.Version))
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

                // TipoEnvio is written whenever present, and it also decides whether FechaModBal
                // appears just below.
                if (!string.IsNullOrEmpty(Balanza.TipoEnvio))
                {
                    writer.WriteStartAttribute("TipoEnvio");
                    writer.WriteValue(Balanza.TipoEnvio);
                    writer.WriteEndAttribute();
                }

                // FechaModBal is written only when TipoEnvio equals C, ignoring case, and the date
                // is later than the fixed cutoff in the condition. string.Compare treats a null
                // TipoEnvio as unequal, so no date is written then. The yyyy-MM-dd pattern keeps
                // only year, month and day.
                if (string.Compare(Balanza.TipoEnvio, "C", true) == 0 && !string.IsNullOrEmpty(Balanza.FechaModBal.ToString()) && Balanza.FechaModBal > new DateTime(1900, 1, 1))
                {
                    writer.WriteStartAttribute("FechaModBal");
                    writer.WriteValue(Balanza.FechaModBal.ToString("yyyy-MM-dd"));
                    writer.WriteEndAttribute();
                }

                // Seal and certificate attributes come after the period and send-type attributes.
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

                // Each balance account is a Ctas element whose attributes are NumCta, SaldoIni,
                // Debe, Haber and SaldoFin in this order. That is the same order
                // GeneraCadenaBalanza appends them to the sealed string.
                if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                {
                    foreach (CLS_BCECuentasEntity cuenta in Balanza.BCECtas)
                    {
                        writer.WriteStartElement("BCE:Ctas");

                        if (!string.IsNullOrEmpty(cuenta.NumCta))
                        {
                            writer.WriteStartAttribute("NumCta");
                            writer.WriteString(cuenta.NumCta);
                            writer.WriteEndAttribute();
                        }

                        // Amounts are tested through their text form and written with WriteValue,
                        // which converts the value itself rather than reusing the text from the
                        // test.
                        if (!string.IsNullOrEmpty(cuenta.SaldoIni.ToString()))
                        {
                            writer.WriteStartAttribute("SaldoIni");
                            writer.WriteValue(cuenta.SaldoIni);
                            writer.WriteEndAttribute();
                        }

                        if (!string.IsNullOrEmpty(cuenta.Debe.ToString()))
                        {
                            writer.WriteStartAttribute("Debe");
                            writer.WriteValue(cuenta.Debe);
                            writer.WriteEndAttribute();
                        }

                        if (!string.IsNullOrEmpty(cuenta.Haber.ToString()))
                        {
                            writer.WriteStartAttribute("Haber");
                            writer.WriteValue(cuenta.Haber);
                            writer.WriteEndAttribute();
                        }

                        if (!string.IsNullOrEmpty(cuenta.SaldoFin.ToString()))
                        {
                            writer.WriteStartAttribute("SaldoFin");
                            writer.WriteValue(cuenta.SaldoFin);
                            writer.WriteEndAttribute();
                        }

                        // Closes this account's element so the next account becomes a sibling.
                        writer.WriteEndElement();
                    }
                }
                // Closing the root, flushing and copying the bytes follow the catalog pattern.
                // Close must come before ToArray so buffered text reaches the stream.
                writer.WriteEndElement();
                writer.Close();
                bXMLResult = ms.ToArray();
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return bXMLResult;
        }

        /// <summary>
        /// Cleans the balance header strings and each account's NumCta in place; the amounts are
        /// not passed through the cleaner. Returns the same instance, or null for a null balance.
        /// </summary>
        public CLS_BalanzaEntity VerificaCaracteresEspecialesBalanza(CLS_BalanzaEntity Balanza)
        {
            if (Balanza != null)
            {
                // TipoEnvio and Mes are not cleaned here, so they enter the string as given,
                // trimmed only by AddToList.
                Balanza.Version = EliminaCaracteresEspeciales(Balanza.Version);
                Balanza.noCertificado = EliminaCaracteresEspeciales(Balanza.noCertificado);
                Balanza.Certificado = EliminaCaracteresEspeciales(Balanza.Certificado);
                Balanza.RFC = EliminaCaracteresEspeciales(Balanza.RFC);

                if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                {
                    foreach (CLS_BCECuentasEntity cuenta in Balanza.BCECtas)
                    {
                        if (!string.IsNullOrEmpty(cuenta.NumCta))
                        {
                            cuenta.NumCta = EliminaCaracteresEspeciales(cuenta.NumCta);
                        }
                    }
                }
            }
            return Balanza;
        }

        /// <summary>
        /// Builds the balance's original string: Version, RFC, Mes, year, TipoEnvio and the
        /// optional FechaModBal, then for each account NumCta, SaldoIni, Debe, Haber and SaldoFin.
        /// Example with TipoEnvio N and one account 1101 with amounts 10, 5, 3 and 12:
        /// ||1.3|XYZ|07|Y|N|1101|10|5|3|12||.
        /// </summary>
        public string GeneraCadenaBalanza(CLS_BalanzaEntity Balanza)
        {
            string sResult;

            try
            {
                // Reset so that values from earlier builds on the same instance do not leak into
                // this string.
                _fields = new List<string>();

                // HEADER INFO DE LA BALANZA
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
                // This condition is identical to the one in GeneraXMLBalanza, so the date appears
                // in the string exactly when it appears in the XML. With TipoEnvio C and a date
                // past the cutoff, the date text follows the C in the string.
                if (string.Compare(Balanza.TipoEnvio, "C", true) == 0 && !string.IsNullOrEmpty(Balanza.FechaModBal.ToString()) && Balanza.FechaModBal > new DateTime(1900, 1, 1))
                {
                    AddToList(Balanza.FechaModBal.ToString("yyyy-MM-dd"));
                }

                //BCECtas
                if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                {
                    // Accounts are appended in list order, so the sealed string depends on the
                    // order of BCECtas.
                    foreach (CLS_BCECuentasEntity cuenta in Balanza.BCECtas)
                    {
                        if (!string.IsNullOrEmpty(cuenta.NumCta))
                        {
                            AddToList(cuenta.NumCta);
                        }
                        // Amounts enter the string through their default ToString, with no fixed
                        // number of decimals.
                        if (!string.IsNullOrEmpty(cuenta.SaldoIni.ToString()))
                        {
                            AddToList(cuenta.SaldoIni.ToString());
                        }
                        if (!string.IsNullOrEmpty(cuenta.Debe.ToString()))
                        {
                            AddToList(cuenta.Debe.ToString());
                        }
                        if (!string.IsNullOrEmpty(cuenta.Haber.ToString()))
                        {
                            AddToList(cuenta.Haber.ToString());
                        }
                        if (!string.IsNullOrEmpty(cuenta.SaldoFin.ToString()))
                        {
                            AddToList(cuenta.SaldoFin.ToString());
                        }
                    }
                }
                // The same framing as the catalog: pipes between values and two at each end.
                sResult = "||" + string.Join("|", _fields.ToArray()) + "||";
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return sResult;
        }

        /// <summary>
        /// Validates the balance and throws one exception listing every gap. A null entity is
        /// reported as Balanza, and a null or empty account list as BCECtas.
        /// </summary>
        public void VerificarCamposMandatoriosBalanza(CLS_BalanzaEntity Balanza)
        {
            try
            {
                List<string> camposMandatorios = new List<string>();
                if (Balanza != null)
                {
                    // The header checks run independently, so several missing names can be
                    // reported together.
                    if (Balanza.Version == String.Empty) camposMandatorios.Add("Version");
                    if (Balanza.Mes == String.Empty) camposMandatorios.Add("Mes");
                    if (Balanza.Ano.ToString() == String.Empty) camposMandatorios.Add("Año");
                    if (Balanza.TipoEnvio == String.Empty) camposMandatorios.Add("TipoEnvio");
                    // FechaModBal is checked only for TipoEnvio C; for any other send type this
                    // check adds nothing.
                    if (Balanza.FechaModBal.ToString() == String.Empty && string.Compare(Balanza.TipoEnvio, "C", true) == 0) camposMandatorios.Add("FechaModBal");
                    if (Balanza.RFC == String.Empty) camposMandatorios.Add("RFC");

                    if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                    {
                        foreach (CLS_BCECuentasEntity cuenta in Balanza.BCECtas)
                        {
                            // The first account without NumCta adds a general message, and break
                            // ends the loop, so later accounts are not inspected.
                            if (cuenta.NumCta == String.Empty)
                            {
                                camposMandatorios.Add("Dentro de BCECtas existen algunos sin NumCta");
                                break;
                            }
                            // Per-account messages name the account, for example "SaldoIni de la
                            // cuenta 1101".
                            if (cuenta.SaldoIni.ToString() == String.Empty) camposMandatorios.Add(string.Format("SaldoIni de la cuenta {0}", cuenta.NumCta));
                            if (cuenta.Debe.ToString() == String.Empty) camposMandatorios.Add(string.Format("Debe de la cuenta {0}", cuenta.NumCta));
                            if (cuenta.Haber.ToString() == String.Empty) camposMandatorios.Add(string.Format("Haber de la cuenta {0}", cuenta.NumCta));
                            if (cuenta.SaldoFin.ToString() == String.Empty) camposMandatorios.Add(string.Format("SaldoFin de la cuenta {0}", cuenta.NumCta));
                        }
                    }
                    else camposMandatorios.Add("BCECtas");
                }
                else camposMandatorios.Add("Balanza");

                if (camposMandatorios.Count > 0)
                {
                    // Example of the thrown text: "Faltan Campos mandatorios para la balanza:
                    // TipoEnvio, BCECtas".
                    string strResult = "Faltan Campos mandatorios para la balanza: " + string.Join(", ", camposMandatorios.ToArray());
                    throw new Exception(strResult);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion

        #region Metodos Pólizas         
        /// <summary>
        /// Seals and serializes the policies of a period. It follows the same certificate,
        /// validation, cleaning, string and seal sequence as the catalog and balance, and changes
        /// the entity in place.
        /// </summary>
        public byte[] GeneraContabilidadElectronicaPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            CLS_CertificadoInfo SATCert = null;
            FirebirdCryptography fbCrypto;
            DateTime FechaVigencia;
            bool prosigue = false;

            try
            {
                CLS_CertificadoBAL certBAL = new CLS_CertificadoBAL();
                // A null certificate leaves prosigue false, so the policies are serialized without
                // validation or a new seal.
                SATCert = certBAL.GetCertificadoActivo(DateTime.Today);
                fbCrypto = new FirebirdCryptography();

                if (SATCert != null)
                {
                    fbCrypto.PrivateKeySize = SATCert.PrivateKeyLength;
                    SATCert.ResultKeyFile = certBAL.RestoreCertificadoFileFromDb(SATCert);
                    FechaVigencia = fbCrypto.GetDateOfExpiry(SATCert.ResultKeyFile);

                    // An expired certificate stops the process before the entity is changed.
                    if (DateTime.Today >= FechaVigencia)
                    {
                        throw new Exception("Certificado Expiro");
                    }
                    else
                    {
                        prosigue = true;
                    }
                }

                if (prosigue)
                {
                    // The certificate values go on the entity before cleaning, as for the other
                    // documents. They are not part of the policies' original string.
                    Polizas.noCertificado = SATCert.SerialNumber;
                    Polizas.Certificado = SATCert.Data;

                    // The policy validator walks the whole tree down to each payment record and
                    // throws before the string is built, so no partial seal is ever computed.
                    VerificarCamposMandatoriosPolizas(Polizas);
                    // Cleaning comes before the string so a pipe inside a concept or name cannot
                    // add separators to the sealed text.
                    Polizas = VerificaCaracteresEspecialesPolizas(Polizas);
                    Polizas.CadenaOriginal = GeneraCadenaPolizas(Polizas);
                    // CadenaOriginal and Sello are set together; the writer below reads Sello from
                    // the entity.
                    Polizas.Sello = fbCrypto.EncryptDataSHA1(Polizas.CadenaOriginal, SATCert.ResultKeyFile);
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }

            // Runs after the try, using the sealed entity when prosigue was true.
            return GeneraXMLPolizas(Polizas);
        }

        /// <summary>
        /// Writes the policies document: the root header attributes, then a Poliza element per
        /// policy, a Transaccion element per transaction, and inside each transaction any CompNal,
        /// CompNalOtr, CompExt, Cheque, Transferencia and OtrMetodoPago children, in that order. A
        /// null entity yields a root with only namespace and schema attributes.
        /// </summary>
        public byte[] GeneraXMLPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            byte[] bXMLResult = null;


            try
            {
                MemoryStream ms = new MemoryStream();
                XmlTextWriter writer = new XmlTextWriter(ms, new UTF8Encoding(false));

                writer.WriteStartDocument();
                writer.Formatting = Formatting.Indented;
                writer.WriteStartElement("PLZ:Polizas");

                writer.WriteStartAttribute("xmlns:PLZ");
                writer.WriteString("http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/PolizasPeriodo");
                writer.WriteEndAttribute();

                writer.WriteStartAttribute("xmlns:xsi");
                writer.WriteString("http://www.w3.org/2001/XMLSchema-instance");
                writer.WriteEndAttribute();

                string schemaLocation = " http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/PolizasPeriodo http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/PolizasPeriodo/PolizasPeriodo_1_3.xsd";
                writer.WriteStartAttribute("xsi:schemaLocation");
                writer.WriteString(schemaLocation.Trim());
                writer.WriteEndAttribute();
                // Everything after the schema attributes is guarded, so a null Polizas still
                // produces a closed, well-formed root.
                if (Polizas != null)
                {
                    if (!string.IsNullOrEmpty(Polizas.Version))
                    {
                        writer.WriteStartAttribute("Version");
                        // String attributes are trimmed again when written, so the XML carries the
                        // same trimmed text that AddToList puts into the original string.
                        writer.WriteString(Polizas.Version.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(Polizas.RFC))
                    {
                        writer.WriteStartAttribute("RFC");
                        writer.WriteString(Polizas.RFC.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(Polizas.Mes))
                    {
                        writer.WriteStartAttribute("Mes");
                        writer.WriteString(Polizas.Mes.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(Polizas.Anio.ToString()))
                    {
                        writer.WriteStartAttribute("Anio");
                        writer.WriteString(Polizas.Anio.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    // TipoSolicitud, NumOrden and NumTramite are written when present. The
                    // validator requires TipoSolicitud but checks neither NumOrden nor NumTramite.
                    if (!string.IsNullOrEmpty(Polizas.TipoSolicitud))
                    {
                        writer.WriteStartAttribute("TipoSolicitud");
                        writer.WriteString(Polizas.TipoSolicitud.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(Polizas.NumOrden))
                    {
                        writer.WriteStartAttribute("NumOrden");
                        writer.WriteString(Polizas.NumOrden.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(Polizas.NumTramite))
                    {
                        writer.WriteStartAttribute("NumTramite");
                        writer.WriteString(Polizas.NumTramite.ToString().Trim());
                        writer.WriteEndAttribute();
                    }

                    // Seal and certificate come after the request attributes and are written
                    // without trimming.
                    if (!string.IsNullOrEmpty(Polizas.Sello))
                    {
                        writer.WriteStartAttribute("Sello");
                        writer.WriteValue(Polizas.Sello);
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(Polizas.noCertificado))
                    {
                        writer.WriteStartAttribute("noCertificado");
                        writer.WriteValue(Polizas.noCertificado);
                        writer.WriteEndAttribute();
                    }

                    if (!string.IsNullOrEmpty(Polizas.Certificado))
                    {
                        writer.WriteStartAttribute("Certificado");
                        writer.WriteValue(Polizas.Certificado);
                        writer.WriteEndAttribute();
                    }

                    // Policies are written in list order. Each Poliza element opens here and
                    // closes only after all its transactions.
                    if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                    {
                        foreach (CLS_PLZ_PolizaEntity poliza in Polizas.Poliza)
                        {
                            writer.WriteStartElement("PLZ:Poliza");

                            if (!string.IsNullOrEmpty(poliza.NumUnidenPol))
                            {
                                // The attribute name NumUnIdenPol differs in case from the
                                // property NumUnidenPol; the string passed to WriteStartAttribute
                                // is the name in the XML.
                                writer.WriteStartAttribute("NumUnIdenPol");
                                writer.WriteString(poliza.NumUnidenPol.ToString().Trim());
                                writer.WriteEndAttribute();
                            }
                            // Fecha is written as yyyy-MM-dd, so any time part of the value is
                            // dropped. The same pattern is used in the original string.
                            if (!string.IsNullOrEmpty(poliza.Fecha.ToString()))
                            {
                                writer.WriteStartAttribute("Fecha");
                                writer.WriteString(poliza.Fecha.ToString("yyyy-MM-dd").Trim());
                                writer.WriteEndAttribute();
                            }
                            if (!string.IsNullOrEmpty(poliza.Concepto))
                            {
                                writer.WriteStartAttribute("Concepto");
                                writer.WriteString(poliza.Concepto.ToString().Trim());
                                writer.WriteEndAttribute();
                            }

                            // Each transaction opens a Transaccion element that closes only after
                            // all its voucher and payment children, so those children belong to
                            // that transaction.
                            if (poliza.Transaccion != null && poliza.Transaccion.Count > 0)
                            {
                                foreach (CLS_PLZ_Transaccion transaccion in poliza.Transaccion)
                                {
                                    writer.WriteStartElement("PLZ:Transaccion");
                                    if (!string.IsNullOrEmpty(transaccion.NumCta))
                                    {
                                        writer.WriteStartAttribute("NumCta");
                                        writer.WriteString(transaccion.NumCta.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    // DesCta is written to the XML but is not part of the original
                                    // string built by GeneraCadenaPolizas.
                                    if (!string.IsNullOrEmpty(transaccion.DesCta))
                                    {
                                        writer.WriteStartAttribute("DesCta");
                                        writer.WriteString(transaccion.DesCta.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(transaccion.Concepto))
                                    {
                                        writer.WriteStartAttribute("Concepto");
                                        writer.WriteString(transaccion.Concepto.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(transaccion.Debe.ToString()))
                                    {
                                        writer.WriteStartAttribute("Debe");
                                        // Debe and Haber use format F2, two decimal places, so a
                                        // value of 1500 is written with two zero decimals.
                                        // GeneraCadenaPolizas uses the same format, so the sealed
                                        // text and the attribute agree.
                                        writer.WriteString(transaccion.Debe.ToString("F2").Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    if (!string.IsNullOrEmpty(transaccion.Haber.ToString()))
                                    {
                                        writer.WriteStartAttribute("Haber");
                                        writer.WriteString(transaccion.Haber.ToString("F2").Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    // Domestic vouchers of the transaction. Each becomes a CompNal
                                    // child carrying UUID_CFDI, RFC, MontoTotal, Moneda and
                                    // TipCamb when present.
                                    if (transaccion.CompNal != null && transaccion.CompNal.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompNal comprobanteFiscal in transaccion.CompNal)
                                        {
                                            writer.WriteStartElement("PLZ:CompNal");
                                            if (!string.IsNullOrEmpty(comprobanteFiscal.UUID_CFDI))
                                            {
                                                writer.WriteStartAttribute("UUID_CFDI");
                                                writer.WriteString(comprobanteFiscal.UUID_CFDI.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(comprobanteFiscal.RFC))
                                            {
                                                writer.WriteStartAttribute("RFC");
                                                writer.WriteString(comprobanteFiscal.RFC.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(comprobanteFiscal.MontoTotal.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("MontoTotal");
                                                // MontoTotal uses F2 like the other amounts, while
                                                // TipCamb uses the default ToString with no fixed
                                                // number of decimals.
                                                writer.WriteString(comprobanteFiscal.MontoTotal.ToString("F2").Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(comprobanteFiscal.Moneda))
                                            {
                                                writer.WriteStartAttribute("Moneda");
                                                writer.WriteString(comprobanteFiscal.Moneda.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(comprobanteFiscal.TipCambio.ToString().Trim()))
                                            {
                                                // The property is TipCambio, but the attribute
                                                // written is TipCamb.
                                                writer.WriteStartAttribute("TipCamb");
                                                writer.WriteString(comprobanteFiscal.TipCambio.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            writer.WriteEndElement();
                                        }
                                    }
                                    // Other domestic vouchers are written as CompNalOtr children,
                                    // identified by series and folio.
                                    if (transaccion.CompNalOtr != null && transaccion.CompNalOtr.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompNalOtr comprobanteFiscalOtro in transaccion.CompNalOtr)
                                        {
                                            writer.WriteStartElement("PLZ:CompNalOtr");
                                            if (!string.IsNullOrEmpty(comprobanteFiscalOtro.CFD_CBB_Serie))
                                            {
                                                writer.WriteStartAttribute("CFD_CBB_Serie");
                                                writer.WriteString(comprobanteFiscalOtro.CFD_CBB_Serie.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(comprobanteFiscalOtro.CFD_CBB_NumFol))
                                            {
                                                writer.WriteStartAttribute("CFD_CBB_NumFol");
                                                writer.WriteString(comprobanteFiscalOtro.CFD_CBB_NumFol.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(comprobanteFiscalOtro.RFC))
                                            {
                                                writer.WriteStartAttribute("RFC");
                                                writer.WriteString(comprobanteFiscalOtro.RFC.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(comprobanteFiscalOtro.MontoTotal.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("MontoTotal");
                                                // MontoTotal is formatted with two decimals, as in
                                                // the domestic voucher block.
                                                writer.WriteString(comprobanteFiscalOtro.MontoTotal.ToString("F2").Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(comprobanteFiscalOtro.Moneda))
                                            {
                                                writer.WriteStartAttribute("Moneda");
                                                writer.WriteString(comprobanteFiscalOtro.Moneda.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(comprobanteFiscalOtro.TipCamb.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("TipCamb");
                                                writer.WriteString(comprobanteFiscalOtro.TipCamb.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            writer.WriteEndElement();
                                        }
                                    }
                                    // Foreign vouchers are written as CompExt children carrying
                                    // the invoice number, tax ID, amount, currency and rate.
                                    if (transaccion.CompExt != null && transaccion.CompExt.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompExt comprobanteExtranjero in transaccion.CompExt)
                                        {
                                            writer.WriteStartElement("PLZ:CompExt");
                                            if (!string.IsNullOrEmpty(comprobanteExtranjero.NumFactExt))
                                            {
                                                writer.WriteStartAttribute("NumFactExt");
                                                writer.WriteString(comprobanteExtranjero.NumFactExt.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(comprobanteExtranjero.TaxID))
                                            {
                                                writer.WriteStartAttribute("TaxID");
                                                writer.WriteString(comprobanteExtranjero.TaxID.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(comprobanteExtranjero.MontoTotal.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("MontoTotal");
                                                writer.WriteString(comprobanteExtranjero.MontoTotal.ToString("F2").Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(comprobanteExtranjero.Moneda))
                                            {
                                                writer.WriteStartAttribute("Moneda");
                                                writer.WriteString(comprobanteExtranjero.Moneda.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(comprobanteExtranjero.TipCamb.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("TipCamb");
                                                writer.WriteString(comprobanteExtranjero.TipCamb.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            writer.WriteEndElement();
                                        }
                                    }
                                    // Cheques are written as Cheque children. Each attribute is
                                    // optional here; which ones must be present is decided by
                                    // VerificarCamposMandatoriosPolizas.
                                    if (transaccion.Cheque != null && transaccion.Cheque.Count > 0)
                                    {
                                        foreach (CLS_PLZ_Cheque cheque in transaccion.Cheque)
                                        {
                                            writer.WriteStartElement("PLZ:Cheque");
                                            if (!string.IsNullOrEmpty(cheque.Num))
                                            {
                                                writer.WriteStartAttribute("Num");
                                                writer.WriteString(cheque.Num.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.BanEmisNal))
                                            {
                                                writer.WriteStartAttribute("BanEmisNal");
                                                writer.WriteString(cheque.BanEmisNal.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.BanEmisExt))
                                            {
                                                writer.WriteStartAttribute("BanEmisExt");
                                                writer.WriteString(cheque.BanEmisExt.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.CtaOri))
                                            {
                                                writer.WriteStartAttribute("CtaOri");
                                                writer.WriteString(cheque.CtaOri.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.Fecha.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("Fecha");
                                                // The cheque date uses the same yyyy-MM-dd pattern
                                                // as the original string.
                                                writer.WriteString(cheque.Fecha.ToString("yyyy-MM-dd").Trim());
                                                writer.WriteEndAttribute();

                                            }
                                            if (!string.IsNullOrEmpty(cheque.Benef))
                                            {
                                                writer.WriteStartAttribute("Benef");
                                                writer.WriteString(cheque.Benef.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.RFC))
                                            {
                                                writer.WriteStartAttribute("RFC");
                                                writer.WriteString(cheque.RFC.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.Monto.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("Monto");
                                                // Cheque amounts use F2, matching the cheque amount
                                                // text in the original string.
                                                writer.WriteString(cheque.Monto.ToString("F2").Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.Moneda))
                                            {
                                                writer.WriteStartAttribute("Moneda");
                                                writer.WriteString(cheque.Moneda.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(cheque.TipCamb.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("TipCamb");
                                                writer.WriteString(cheque.TipCamb.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            writer.WriteEndElement();
                                        }
                                    }
                                    // Transfers are written as Transferencia children with origin
                                    // and destination accounts and banks, date, beneficiary, RFC,
                                    // amount, currency and rate.
                                    if (transaccion.Transferencia != null && transaccion.Transferencia.Count > 0)
                                    {
                                        foreach (CLS_PLZ_Transferencia transferencia in transaccion.Transferencia)
                                        {
                                            writer.WriteStartElement("PLZ:Transferencia");
                                            if (!string.IsNullOrEmpty(transferencia.CtaOri))
                                            {
                                                writer.WriteStartAttribute("CtaOri");
                                                writer.WriteString(transferencia.CtaOri.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.BancoOriNal))
                                            {
                                                writer.WriteStartAttribute("BancoOriNal");
                                                writer.WriteString(transferencia.BancoOriNal.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.BancoOriExt))
                                            {
                                                writer.WriteStartAttribute("BancoOriExt");
                                                writer.WriteString(transferencia.BancoOriExt.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.CtaDest))
                                            {
                                                writer.WriteStartAttribute("CtaDest");
                                                writer.WriteString(transferencia.CtaDest.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.BancoDestNal))
                                            {
                                                writer.WriteStartAttribute("BancoDestNal");
                                                writer.WriteString(transferencia.BancoDestNal.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.BancoDestExt))
                                            {
                                                writer.WriteStartAttribute("BancoDestExt");
                                                writer.WriteString(transferencia.BancoDestExt.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.Fecha.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("Fecha");
                                                writer.WriteString(transferencia.Fecha.ToString("yyyy-MM-dd").Trim());
                                                writer.WriteEndAttribute();

                                            }
                                            if (!string.IsNullOrEmpty(transferencia.Benef))
                                            {
                                                writer.WriteStartAttribute("Benef");
                                                writer.WriteString(transferencia.Benef.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.RFC))
                                            {
                                                writer.WriteStartAttribute("RFC");
                                                writer.WriteString(transferencia.RFC.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.Monto.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("Monto");
                                                writer.WriteString(transferencia.Monto.ToString("F2").Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.Moneda))
                                            {
                                                writer.WriteStartAttribute("Moneda");
                                                writer.WriteString(transferencia.Moneda.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            // The property here is TipoCamb, written under the
                                            // attribute name TipCamb.
                                            if (!string.IsNullOrEmpty(transferencia.TipoCamb.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("TipCamb");
                                                writer.WriteString(transferencia.TipoCamb.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            writer.WriteEndElement();
                                        }
                                    }
                                    // Other payment methods are written as OtrMetodoPago children.
                                    if (transaccion.OtrMetodoPago != null && transaccion.OtrMetodoPago.Count > 0)
                                    {
                                        foreach (CLS_PLZ_OtrMetodoPago metodoPago in transaccion.OtrMetodoPago)
                                        {
                                            writer.WriteStartElement("PLZ:OtrMetodoPago");
                                            if (!string.IsNullOrEmpty(metodoPago.MetoPagoPol))
                                            {
                                                // The property MetoPagoPol is written as the
                                                // attribute MetPagoPol.
                                                writer.WriteStartAttribute("MetPagoPol");
                                                writer.WriteString(metodoPago.MetoPagoPol.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(metodoPago.Fecha.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("Fecha");
                                                writer.WriteString(metodoPago.Fecha.ToString("yyyy-MM-dd").Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(metodoPago.Benef))
                                            {
                                                writer.WriteStartAttribute("Benef");
                                                writer.WriteString(metodoPago.Benef.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(metodoPago.RFC))
                                            {
                                                writer.WriteStartAttribute("RFC");
                                                writer.WriteString(metodoPago.RFC.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(metodoPago.Monto.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("Monto");
                                                // The amount uses F2, like every other policy
                                                // amount.
                                                writer.WriteString(metodoPago.Monto.ToString("F2").Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(metodoPago.Moneda))
                                            {
                                                writer.WriteStartAttribute("Moneda");
                                                writer.WriteString(metodoPago.Moneda.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            if (!string.IsNullOrEmpty(metodoPago.TipCamb.ToString().Trim()))
                                            {
                                                writer.WriteStartAttribute("TipCamb");
                                                writer.WriteString(metodoPago.TipCamb.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                            writer.WriteEndElement();

                                        }
                                    }
                                    // Closes the Transaccion opened at the top of this iteration,
                                    // after all six child groups.
                                    writer.WriteEndElement();
                                }
                            }
                            // Closes the Poliza element after its transactions.
                            writer.WriteEndElement();
                        }
                    }
                }
                // Closes the root. Close then flushes into the MemoryStream, and ToArray copies
                // the finished bytes.
                writer.WriteEndElement();
                writer.Close();
                bXMLResult = ms.ToArray();
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return bXMLResult;
        }

        /// <summary>
        /// Cleans every text and code string in the policy tree in place, from the header down to
        /// each payment record. Dates, amounts and exchange rates are left untouched. Returns the
        /// same instance, or null for null input.
        /// </summary>
        public CLS_PLZ_PolizasEntity VerificaCaracteresEspecialesPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            if (Polizas != null)
            {
                // Each value is cleaned only when non-empty, which matches the cleaner's own guard
                // and leaves nulls as nulls.
                if (!string.IsNullOrEmpty(Polizas.Version))
                {
                    Polizas.Version = EliminaCaracteresEspeciales(Polizas.Version);
                }
                if (!string.IsNullOrEmpty(Polizas.RFC))
                {
                    Polizas.RFC = EliminaCaracteresEspeciales(Polizas.RFC);
                }
                if (!string.IsNullOrEmpty(Polizas.Mes))
                {
                    Polizas.Mes = EliminaCaracteresEspeciales(Polizas.Mes);
                }
                if (!string.IsNullOrEmpty(Polizas.TipoSolicitud))
                {
                    Polizas.TipoSolicitud = EliminaCaracteresEspeciales(Polizas.TipoSolicitud);
                }
                if (!string.IsNullOrEmpty(Polizas.NumOrden))
                {
                    Polizas.NumOrden = EliminaCaracteresEspeciales(Polizas.NumOrden);
                }
                if (!string.IsNullOrEmpty(Polizas.NumTramite))
                {
                    Polizas.NumTramite = EliminaCaracteresEspeciales(Polizas.NumTramite);
                }
                if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                {
                    // Policies and their nested records are visited in the same order the string
                    // builder uses, though the order does not matter for cleaning.
                    foreach (CLS_PLZ_PolizaEntity poliza in Polizas.Poliza)
                    {
                        if (!string.IsNullOrEmpty(poliza.NumUnidenPol))
                        {
                            poliza.NumUnidenPol = EliminaCaracteresEspeciales(poliza.NumUnidenPol);
                        }
                        if (!string.IsNullOrEmpty(poliza.Concepto))
                        {
                            poliza.Concepto = EliminaCaracteresEspeciales(poliza.Concepto);
                        }

                        if (poliza.Transaccion != null && poliza.Transaccion.Count > 0)
                        {
                            foreach (CLS_PLZ_Transaccion transaccion in poliza.Transaccion)
                            {
                                // DesCta is cleaned even though it only appears in the XML; this
                                // keeps the XML free of the characters removed elsewhere.
                                if (!string.IsNullOrEmpty(transaccion.NumCta))
                                {
                                    transaccion.NumCta = EliminaCaracteresEspeciales(transaccion.NumCta);
                                }
                                if (!string.IsNullOrEmpty(transaccion.DesCta))
                                {
                                    transaccion.DesCta = EliminaCaracteresEspeciales(transaccion.DesCta);
                                }
                                if (!string.IsNullOrEmpty(transaccion.Concepto))
                                {
                                    transaccion.Concepto = EliminaCaracteresEspeciales(transaccion.Concepto);
                                }
                                // Within CompNal, only UUID_CFDI, RFC and Moneda are strings to
                                // clean; MontoTotal and TipCambio are left as they are.
                                if (transaccion.CompNal != null && transaccion.CompNal.Count > 0)
                                {
                                    foreach (CLS_PLZ_CompNal comprobanteFiscal in transaccion.CompNal)
                                    {
                                        if (!string.IsNullOrEmpty(comprobanteFiscal.UUID_CFDI))
                                        {
                                            comprobanteFiscal.UUID_CFDI = EliminaCaracteresEspeciales(comprobanteFiscal.UUID_CFDI);
                                        }
                                        if (!string.IsNullOrEmpty(comprobanteFiscal.RFC))
                                        {
                                            comprobanteFiscal.RFC = EliminaCaracteresEspeciales(comprobanteFiscal.RFC);
                                        }
                                        if (!string.IsNullOrEmpty(comprobanteFiscal.Moneda))
                                        {
                                            comprobanteFiscal.Moneda = EliminaCaracteresEspeciales(comprobanteFiscal.Moneda);
                                        }
                                    }
                                }
                                if (transaccion.CompNalOtr != null && transaccion.CompNalOtr.Count > 0)
                                {
                                    foreach (CLS_PLZ_CompNalOtr comprobanteFiscalOtro in transaccion.CompNalOtr)
                                    {
                                        if (!string.IsNullOrEmpty(comprobanteFiscalOtro.CFD_CBB_Serie))
                                        {
                                            comprobanteFiscalOtro.CFD_CBB_Serie = EliminaCaracteresEspeciales(comprobanteFiscalOtro.CFD_CBB_Serie);
                                        }
                                        if (!string.IsNullOrEmpty(comprobanteFiscalOtro.CFD_CBB_NumFol))
                                        {
                                            comprobanteFiscalOtro.CFD_CBB_NumFol = EliminaCaracteresEspeciales(comprobanteFiscalOtro.CFD_CBB_NumFol);
                                        }
                                        if (!string.IsNullOrEmpty(comprobanteFiscalOtro.RFC))
                                        {
                                            comprobanteFiscalOtro.RFC = EliminaCaracteresEspeciales(comprobanteFiscalOtro.RFC);
                                        }
                                        if (!string.IsNullOrEmpty(comprobanteFiscalOtro.Moneda))
                                        {
                                            comprobanteFiscalOtro.Moneda = EliminaCaracteresEspeciales(comprobanteFiscalOtro.Moneda);
                                        }
                                    }
                                }
                                if (transaccion.CompExt != null && transaccion.CompExt.Count > 0)
                                {
                                    foreach (CLS_PLZ_CompExt comprobanteExtranjero in transaccion.CompExt)
                                    {
                                        if (!string.IsNullOrEmpty(comprobanteExtranjero.NumFactExt))
                                        {
                                            comprobanteExtranjero.NumFactExt = EliminaCaracteresEspeciales(comprobanteExtranjero.NumFactExt);
                                        }
                                        if (!string.IsNullOrEmpty(comprobanteExtranjero.TaxID))
                                        {
                                            comprobanteExtranjero.TaxID = EliminaCaracteresEspeciales(comprobanteExtranjero.TaxID);
                                        }
                                        if (!string.IsNullOrEmpty(comprobanteExtranjero.Moneda))
                                        {
                                            // Moneda is trimmed here before cleaning. The cleaner
                                            // trims as well, so the result is the same as for the
                                            // other Moneda fields.
                                            comprobanteExtranjero.Moneda = EliminaCaracteresEspeciales(comprobanteExtranjero.Moneda.ToString().Trim());
                                        }
                                    }
                                }
                                // Every cheque text field is cleaned; Fecha, Monto and TipCamb are
                                // not.
                                if (transaccion.Cheque != null && transaccion.Cheque.Count > 0)
                                {
                                    foreach (CLS_PLZ_Cheque cheque in transaccion.Cheque)
                                    {
                                        if (!string.IsNullOrEmpty(cheque.Num))
                                        {
                                            cheque.Num = EliminaCaracteresEspeciales(cheque.Num);
                                        }
                                        if (!string.IsNullOrEmpty(cheque.BanEmisNal))
                                        {
                                            cheque.BanEmisNal = EliminaCaracteresEspeciales(cheque.BanEmisNal);
                                        }
                                        if (!string.IsNullOrEmpty(cheque.BanEmisExt))
                                        {
                                            cheque.BanEmisExt = EliminaCaracteresEspeciales(cheque.BanEmisExt);
                                        }
                                        if (!string.IsNullOrEmpty(cheque.CtaOri))
                                        {
                                            cheque.CtaOri = EliminaCaracteresEspeciales(cheque.CtaOri);
                                        }
                                        if (!string.IsNullOrEmpty(cheque.Benef))
                                        {
                                            cheque.Benef = EliminaCaracteresEspeciales(cheque.Benef);
                                        }
                                        if (!string.IsNullOrEmpty(cheque.RFC))
                                        {
                                            cheque.RFC = EliminaCaracteresEspeciales(cheque.RFC);
                                        }
                                        if (!string.IsNullOrEmpty(cheque.Moneda))
                                        {
                                            cheque.Moneda = EliminaCaracteresEspeciales(cheque.Moneda);
                                        }
                                    }
                                }
                                // Every transfer text field is cleaned; Fecha, Monto and TipoCamb
                                // are not.
                                if (transaccion.Transferencia != null && transaccion.Transferencia.Count > 0)
                                {
                                    foreach (CLS_PLZ_Transferencia transferencia in transaccion.Transferencia)
                                    {
                                        if (!string.IsNullOrEmpty(transferencia.CtaOri))
                                        {
                                            transferencia.CtaOri = EliminaCaracteresEspeciales(transferencia.CtaOri);
                                        }
                                        if (!string.IsNullOrEmpty(transferencia.BancoOriNal))
                                        {
                                            transferencia.BancoOriNal = EliminaCaracteresEspeciales(transferencia.BancoOriNal);
                                        }
                                        if (!string.IsNullOrEmpty(transferencia.BancoOriExt))
                                        {
                                            transferencia.BancoOriExt = EliminaCaracteresEspeciales(transferencia.BancoOriExt);
                                        }
                                        if (!string.IsNullOrEmpty(transferencia.CtaDest))
                                        {
                                            transferencia.CtaDest = EliminaCaracteresEspeciales(transferencia.CtaDest);
                                        }
                                        if (!string.IsNullOrEmpty(transferencia.BancoDestNal))
                                        {
                                            transferencia.BancoDestNal = EliminaCaracteresEspeciales(transferencia.BancoDestNal);
                                        }
                                        if (!string.IsNullOrEmpty(transferencia.BancoDestExt))
                                        {
                                            transferencia.BancoDestExt = EliminaCaracteresEspeciales(transferencia.BancoDestExt);
                                        }
                                        if (!string.IsNullOrEmpty(transferencia.Benef))
                                        {
                                            transferencia.Benef = EliminaCaracteresEspeciales(transferencia.Benef);
                                        }
                                        if (!string.IsNullOrEmpty(transferencia.RFC))
                                        {
                                            transferencia.RFC = EliminaCaracteresEspeciales(transferencia.RFC);
                                        }
                                        if (!string.IsNullOrEmpty(transferencia.Moneda))
                                        {
                                            transferencia.Moneda = EliminaCaracteresEspeciales(transferencia.Moneda);
                                        }

                                    }
                                }
                                // Payment method, beneficiary, RFC and currency are cleaned; date,
                                // amount and rate are not.
                                if (transaccion.OtrMetodoPago != null && transaccion.OtrMetodoPago.Count > 0)
                                {
                                    foreach (CLS_PLZ_OtrMetodoPago metodoPago in transaccion.OtrMetodoPago)
                                    {
                                        if (!string.IsNullOrEmpty(metodoPago.MetoPagoPol))
                                        {
                                            metodoPago.MetoPagoPol = EliminaCaracteresEspeciales(metodoPago.MetoPagoPol);
                                        }
                                        if (!string.IsNullOrEmpty(metodoPago.Benef))
                                        {
                                            metodoPago.Benef = EliminaCaracteresEspeciales(metodoPago.Benef);
                                        }
                                        if (!string.IsNullOrEmpty(metodoPago.RFC))
                                        {
                                            metodoPago.RFC = EliminaCaracteresEspeciales(metodoPago.RFC);
                                        }
                                        if (!string.IsNullOrEmpty(metodoPago.Moneda))
                                        {
                                            metodoPago.Moneda = EliminaCaracteresEspeciales(metodoPago.Moneda);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return Polizas;
        }

        /// <summary>
        /// Builds the policies' original string. For each policy it appends NumUnidenPol, Fecha and
        /// Concepto, then for each transaction NumCta, Concepto, Debe and Haber, then voucher and
        /// payment values. From CompNal only UUID_CFDI is taken, from CompNalOtr only series and
        /// folio, and from CompExt only NumFactExt. Cheques, transfers and other payments
        /// contribute all their fields, and the transaction's DesCta is not included.
        /// </summary>
        public string GeneraCadenaPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            string sResult;

            try
            {
                // Reset so that the string holds only this build's values.
                _fields = new List<string>();

                // HEADER INFO DE POLIZAS
                if (Polizas != null)
                {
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

                    // POLIZAS
                    if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                    {
                        foreach (CLS_PLZ_PolizaEntity poliza in Polizas.Poliza)
                        {
                            if (!string.IsNullOrEmpty(poliza.NumUnidenPol))
                            {
                                AddToList(poliza.NumUnidenPol.ToString().Trim());
                            }

                            if (!string.IsNullOrEmpty(poliza.Fecha.ToString()))
                            {
                                // Dates use the same yyyy-MM-dd pattern as the XML, so the string
                                // and the attribute carry identical text.
                                AddToList(poliza.Fecha.ToString("yyyy-MM-dd").Trim());
                            }

                            if (!string.IsNullOrEmpty(poliza.Concepto))
                            {
                                AddToList(poliza.Concepto.ToString().Trim());
                            }

                            // TRANSACCIONES POR POLIZA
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
                                        // Debe and Haber use F2, as in the XML. With header 1.3,
                                        // XYZ, 07, Y, AF, a policy P1 dated D with concept Pago,
                                        // and one transaction 1101 with concept Cobro, the string
                                        // starts ||1.3|XYZ|07|Y|AF|P1|D|Pago|1101|Cobro| followed
                                        // by the two amount texts.
                                        AddToList(transaccion.Debe.ToString("F2").Trim());
                                    }

                                    if (!string.IsNullOrEmpty(transaccion.Haber.ToString()))
                                    {
                                        AddToList(transaccion.Haber.ToString("F2").Trim());
                                    }

                                    // Only the UUID of each domestic voucher enters the string;
                                    // its RFC, amount, currency and rate appear only in the XML.
                                    if (transaccion.CompNal != null && transaccion.CompNal.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompNal comprobanteFiscal in transaccion.CompNal)
                                        {
                                            if (!string.IsNullOrEmpty(comprobanteFiscal.UUID_CFDI))
                                            {
                                                AddToList(comprobanteFiscal.UUID_CFDI.ToString().Trim());
                                            }
                                        }
                                    }
                                    // Series and folio are appended in that order for each other
                                    // domestic voucher.
                                    if (transaccion.CompNalOtr != null && transaccion.CompNalOtr.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompNalOtr comprobanteFiscalOtro in transaccion.CompNalOtr)
                                        {
                                            if (!string.IsNullOrEmpty(comprobanteFiscalOtro.CFD_CBB_Serie))
                                            {
                                                AddToList(comprobanteFiscalOtro.CFD_CBB_Serie.ToString().Trim());
                                            }
                                            if (!string.IsNullOrEmpty(comprobanteFiscalOtro.CFD_CBB_NumFol))
                                            {
                                                AddToList(comprobanteFiscalOtro.CFD_CBB_NumFol.ToString().Trim());
                                            }
                                        }
                                    }
                                    // For foreign vouchers only NumFactExt is appended.
                                    if (transaccion.CompExt != null && transaccion.CompExt.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompExt comprobanteExtranjero in transaccion.CompExt)
                                        {
                                            if (!string.IsNullOrEmpty(comprobanteExtranjero.NumFactExt))
                                            {
                                                AddToList(comprobanteExtranjero.NumFactExt.ToString().Trim());
                                            }
                                        }
                                    }
                                    if (transaccion.Cheque != null && transaccion.Cheque.Count > 0)
                                    {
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
                                            // The cheque date text matches the one written in the
                                            // XML.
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
                                            if (!string.IsNullOrEmpty(cheque.Monto.ToString().Trim()))
                                            {
                                                AddToList(cheque.Monto.ToString("F2").Trim());
                                            }
                                            if (!string.IsNullOrEmpty(cheque.Moneda))
                                            {
                                                AddToList(cheque.Moneda.ToString().Trim());
                                            }
                                            if (!string.IsNullOrEmpty(cheque.TipCamb.ToString().Trim()))
                                            {
                                                // TipCamb enters with its default ToString, the same
                                                // form the XML writer uses for it.
                                                AddToList(cheque.TipCamb.ToString().Trim());
                                            }
                                        }
                                    }

                                    // A transfer appends all its fields in the order the XML
                                    // writes them.
                                    if (transaccion.Transferencia != null && transaccion.Transferencia.Count > 0)
                                    {
                                        foreach (CLS_PLZ_Transferencia transferencia in transaccion.Transferencia)
                                        {
                                            if (!string.IsNullOrEmpty(transferencia.CtaOri))
                                            {
                                                AddToList(transferencia.CtaOri.ToString().Trim());
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.BancoOriNal))
                                            {
                                                AddToList(transferencia.BancoOriNal.ToString().Trim());
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.BancoOriExt))
                                            {
                                                AddToList(transferencia.BancoOriExt.ToString().Trim());
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.CtaDest))
                                            {
                                                AddToList(transferencia.CtaDest.ToString().Trim());
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.BancoDestNal))
                                            {
                                                AddToList(transferencia.BancoDestNal.ToString().Trim());
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.BancoDestExt))
                                            {
                                                AddToList(transferencia.BancoDestExt.ToString().Trim());
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.Fecha.ToString().Trim()))
                                            {
                                                AddToList(transferencia.Fecha.ToString("yyyy-MM-dd").Trim());

                                            }
                                            if (!string.IsNullOrEmpty(transferencia.Benef))
                                            {
                                                AddToList(transferencia.Benef.ToString().Trim());
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.RFC))
                                            {
                                                AddToList(transferencia.RFC.ToString().Trim());
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.Monto.ToString().Trim()))
                                            {
                                                AddToList(transferencia.Monto.ToString("F2").Trim());
                                            }
                                            if (!string.IsNullOrEmpty(transferencia.Moneda))
                                            {
                                                AddToList(transferencia.Moneda.ToString().Trim());
                                            }

                                            // TipoCamb enters with its default ToString, matching
                                            // the XML.
                                            if (!string.IsNullOrEmpty(transferencia.TipoCamb.ToString().Trim()))
                                            {
                                                AddToList(transferencia.TipoCamb.ToString().Trim());
                                            }
                                        }
                                    }
                                    // An other payment method appends method, date, beneficiary,
                                    // RFC, amount, currency and rate, in that order.
                                    if (transaccion.OtrMetodoPago != null && transaccion.OtrMetodoPago.Count > 0)
                                    {
                                        foreach (CLS_PLZ_OtrMetodoPago metodoPago in transaccion.OtrMetodoPago)
                                        {
                                            if (!string.IsNullOrEmpty(metodoPago.MetoPagoPol))
                                            {
                                                AddToList(metodoPago.MetoPagoPol.ToString().Trim());
                                            }
                                            if (!string.IsNullOrEmpty(metodoPago.Fecha.ToString().Trim()))
                                            {
                                                AddToList(metodoPago.Fecha.ToString("yyyy-MM-dd").Trim());
                                            }
                                            if (!string.IsNullOrEmpty(metodoPago.Benef))
                                            {
                                                AddToList(metodoPago.Benef.ToString().Trim());
                                            }
                                            if (!string.IsNullOrEmpty(metodoPago.RFC))
                                            {
                                                AddToList(metodoPago.RFC.ToString().Trim());
                                            }
                                            if (!string.IsNullOrEmpty(metodoPago.Monto.ToString().Trim()))
                                            {
                                                AddToList(metodoPago.Monto.ToString("F2").Trim());
                                            }
                                            if (!string.IsNullOrEmpty(metodoPago.Moneda))
                                            {
                                                AddToList(metodoPago.Moneda.ToString().Trim());
                                            }
                                            if (!string.IsNullOrEmpty(metodoPago.TipCamb.ToString().Trim()))
                                            {
                                                AddToList(metodoPago.TipCamb.ToString().Trim());
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                // The same framing as the other documents: single pipes between values and two at
                // each end.
                sResult = "||" + string.Join("|", _fields.ToArray()) + "||";
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return sResult;
        }

        /// <summary>
        /// Validates the policy tree and throws one exception listing every gap. Records are keyed
        /// by an identifying value; when that value is missing, one message is added and the rest
        /// of that record is skipped, because the later messages would name the record by it.
        /// </summary>
        public void VerificarCamposMandatoriosPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            try
            {
                List<string> camposMandatorios = new List<string>();
                if (Polizas != null)
                {
                    // The header requires Version, RFC, Mes, the year and TipoSolicitud; NumOrden
                    // and NumTramite are not checked.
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
                    if (string.IsNullOrEmpty(Polizas.TipoSolicitud))
                    {
                        camposMandatorios.Add("TipoSolicitud");
                    }

                    if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                    {
                        foreach (CLS_PLZ_PolizaEntity poliza in Polizas.Poliza)
                        {
                            // A policy without NumUnidenPol adds one message, and continue skips
                            // the rest of its checks, including all of its transactions.
                            if (string.IsNullOrEmpty(poliza.NumUnidenPol))
                            {
                                camposMandatorios.Add("NumUnidenPol de alguna poliza");
                                continue;
                            }
                            if (string.IsNullOrEmpty(poliza.Fecha.ToString()))
                            {
                                camposMandatorios.Add(string.Format("Fecha de la poliza {0}", poliza.NumUnidenPol));
                            }
                            if (string.IsNullOrEmpty(poliza.Concepto))
                            {
                                camposMandatorios.Add(string.Format("Concepto en la poliza {0}", poliza.NumUnidenPol));
                            }
                            // A policy with no transactions adds the bare word Transaccion through
                            // the else branch. Two such policies add it twice, since duplicates
                            // are not removed.
                            if (poliza.Transaccion != null && poliza.Transaccion.Count > 0)
                            {
                                foreach (CLS_PLZ_Transaccion transaccion in poliza.Transaccion)
                                {
                                    // A missing NumCta replaces the four transaction-field checks
                                    // with one message. The voucher and payment collections of the
                                    // same transaction are still checked below.
                                    if (string.IsNullOrEmpty(transaccion.NumCta))
                                    {
                                        camposMandatorios.Add(string.Format("NumCta de la cuenta afectada por la Transaccion en la poliza {0}", poliza.NumUnidenPol));
                                    }
                                    else
                                    {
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
                                    if (transaccion.CompNal != null && transaccion.CompNal.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompNal comprobanteFiscal in transaccion.CompNal)
                                        {
                                            // A CompNal without a UUID adds one message and moves
                                            // to the next voucher. Its RFC and MontoTotal are not
                                            // checked, since their messages identify the voucher
                                            // by UUID.
                                            if (string.IsNullOrEmpty(comprobanteFiscal.UUID_CFDI))
                                            {
                                                camposMandatorios.Add(string.Format("UUID_CFDI del CompNal en la poliza {0}", poliza.NumUnidenPol));
                                                continue;
                                            }
                                            if (string.IsNullOrEmpty(comprobanteFiscal.RFC))
                                            {
                                                camposMandatorios.Add(string.Format("RFC en el CompNal con UUID {0} en la poliza {1}", comprobanteFiscal.UUID_CFDI, poliza.NumUnidenPol));
                                            }
                                            if (string.IsNullOrEmpty(comprobanteFiscal.MontoTotal.ToString().Trim()))
                                            {
                                                camposMandatorios.Add(string.Format("MontoTotal en el CompNal con UUID {0} en la poliza {1}", comprobanteFiscal.UUID_CFDI, poliza.NumUnidenPol));
                                            }
                                        }
                                    }
                                    if (transaccion.CompNalOtr != null && transaccion.CompNalOtr.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompNalOtr comprobanteFiscalOtro in transaccion.CompNalOtr)
                                        {
                                            // CompNalOtr is keyed by folio: CFD_CBB_NumFol is
                                            // required and names the record in later messages,
                                            // while the series is not required.
                                            if (string.IsNullOrEmpty(comprobanteFiscalOtro.CFD_CBB_NumFol))
                                            {
                                                camposMandatorios.Add(string.Format("CFD_CBB_NumFol del CompNalOtr en la poliza {0}", poliza.NumUnidenPol));
                                                continue;
                                            }
                                            if (string.IsNullOrEmpty(comprobanteFiscalOtro.RFC))
                                            {
                                                camposMandatorios.Add(string.Format("RFC en el CompNalOtr con CFD_CBB_NumFol {0} en la poliza {1}", comprobanteFiscalOtro.CFD_CBB_NumFol, poliza.NumUnidenPol));
                                            }
                                            if (string.IsNullOrEmpty(comprobanteFiscalOtro.MontoTotal.ToString().Trim()))
                                            {
                                                camposMandatorios.Add(string.Format("MontoTotal en el CompNalOtr con CFD_CBB_NumFol {0} en la poliza {1}", comprobanteFiscalOtro.CFD_CBB_NumFol, poliza.NumUnidenPol));
                                            }
                                        }
                                    }
                                    if (transaccion.CompExt != null && transaccion.CompExt.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompExt comprobanteExtranjero in transaccion.CompExt)
                                        {
                                            // CompExt is keyed by NumFactExt, and only MontoTotal
                                            // is required besides it; TaxID, Moneda and TipCamb
                                            // are not checked.
                                            if (string.IsNullOrEmpty(comprobanteExtranjero.NumFactExt))
                                            {
                                                camposMandatorios.Add(string.Format("NumFactExt del CompExt en la poliza {0}", poliza.NumUnidenPol));
                                                continue;
                                            }
                                            if (string.IsNullOrEmpty(comprobanteExtranjero.MontoTotal.ToString().Trim()))
                                            {
                                                camposMandatorios.Add(string.Format("MontoTotal en el CompExt con NumFactExt {0} en la poliza {1}", comprobanteExtranjero.NumFactExt, poliza.NumUnidenPol));
                                            }
                                        }
                                    }
                                    if (transaccion.Cheque != null && transaccion.Cheque.Count > 0)
                                    {
                                        foreach (CLS_PLZ_Cheque cheque in transaccion.Cheque)
                                        {
                                            // Cheques are keyed by Num. BanEmisExt, Moneda and
                                            // TipCamb are not required; the other cheque fields
                                            // each add their own message.
                                            if (string.IsNullOrEmpty(cheque.Num))
                                            {
                                                camposMandatorios.Add(string.Format("Num de Cheque en la poliza {0}", poliza.NumUnidenPol));
                                                continue;
                                            }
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
                                    if (transaccion.Transferencia != null && transaccion.Transferencia.Count > 0)
                                    {
                                        foreach (CLS_PLZ_Transferencia transferencia in transaccion.Transferencia)
                                        {

                                            // Transfers have no key check and no continue, so each
                                            // missing value adds its own message naming only the
                                            // policy. CtaOri, BancoOriExt, BancoDestExt, Moneda
                                            // and TipoCamb are not required.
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
                                        foreach (CLS_PLZ_OtrMetodoPago metodoPago in transaccion.OtrMetodoPago)
                                        {
                                            // Other payment methods are keyed by MetoPagoPol;
                                            // Moneda and TipCamb are not required.
                                            if (string.IsNullOrEmpty(metodoPago.MetoPagoPol))
                                            {
                                                camposMandatorios.Add(string.Format("MetoPagoPol en OtrMetodoPago en la poliza {0}", poliza.NumUnidenPol));
                                                continue;
                                            }
                                            if (string.IsNullOrEmpty(metodoPago.Fecha.ToString().Trim()))
                                            {
                                                camposMandatorios.Add(string.Format("Fecha del MetoPagoPol {0} en OtrMetodoPago en la poliza {1}", metodoPago.MetoPagoPol, poliza.NumUnidenPol));
                                            }
                                            if (string.IsNullOrEmpty(metodoPago.Benef))
                                            {
                                                camposMandatorios.Add(string.Format("Benef del MetoPagoPol {0} en OtrMetodoPago en la poliza {1}", metodoPago.MetoPagoPol, poliza.NumUnidenPol));
                                            }
                                            if (string.IsNullOrEmpty(metodoPago.RFC))
                                            {
                                                camposMandatorios.Add(string.Format("RFC del MetoPagoPol {0} en OtrMetodoPago en la poliza {1}", metodoPago.MetoPagoPol, poliza.NumUnidenPol));
                                            }
                                            if (string.IsNullOrEmpty(metodoPago.Monto.ToString().Trim()))
                                            {
                                                camposMandatorios.Add(string.Format("Monto del MetoPagoPol {0} en OtrMetodoPago en la poliza {1}", metodoPago.MetoPagoPol, poliza.NumUnidenPol));
                                            }
                                        }
                                    }
                                }
                            }
                            else camposMandatorios.Add("Transaccion");
                        }
                    }
                    else camposMandatorios.Add("Poliza");
                }
                else camposMandatorios.Add("Polizas");

                // Example of the thrown text: "Faltan Campos mandatorios para la generación del
                // XML de Pólizas: RFC, Fecha de la poliza P1".
                if (camposMandatorios.Count > 0)
                {
                    string strResult = "Faltan Campos mandatorios para la generación del XML de Pólizas: " + string.Join(", ", camposMandatorios.ToArray());
                    throw new Exception(strResult);
                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Writes the auxiliary report by folio: the header from RepAux, then one DetAuxFol element
        /// per detail row with its date and policy number, holding that row's domestic, other
        /// domestic and foreign voucher elements. No validation, cleaning or sealing happens here;
        /// Sello, noCertificado and Certificado are copied from the entity.
        /// </summary>
        public byte[] GeneraXMLRepAux(CLS_RepAux_RepAuxFol RepAux)
        {
            byte[] bXMLResult = null;

            try
            {
                MemoryStream ms = new MemoryStream();
                XmlTextWriter writer = new XmlTextWriter(ms, new UTF8Encoding(false));

                writer.WriteStartDocument();
                writer.Formatting = Formatting.Indented;
                writer.WriteStartElement("RepAux:RepAuxFol");

                writer.WriteStartAttribute("xmlns:RepAux");
                writer.WriteString("http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarFolios");
                writer.WriteEndAttribute();

                writer.WriteStartAttribute("xmlns:xsi");
                writer.WriteString("http://www.w3.org/2001/XMLSchema-instance");
                writer.WriteEndAttribute();

                // This literal has no leading space, so Trim leaves it unchanged.
                string schemaLocation = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarFolios http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarFolios/AuxiliarFolios_1_3.xsd";
                writer.WriteStartAttribute("xsi:schemaLocation");
                writer.WriteString(schemaLocation.Trim());
                writer.WriteEndAttribute();
                if (RepAux != null)
                {
                    // Every header value is tested through ToString().Trim(), so a value made only
                    // of spaces counts as absent and no attribute is written.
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

                    // Each detail row becomes its own DetAuxFol element, opened inside the loop
                    // and closed after its three voucher groups.
                    if (RepAux.DetAuxFol != null && RepAux.DetAuxFol.Count > 0)
                    {
                        //Nodo de Det Aux Fol
                        foreach (CLS_RepAux_DetAuxFol detAux in RepAux.DetAuxFol)
                        {
                            //Inicio Nodo
                            writer.WriteStartElement("RepAux:DetAuxFol");
                            //Atributo NumUnidenPol
                            if (!string.IsNullOrEmpty(detAux.NumUnIdenPol.ToString().Trim()))
                            {
                                writer.WriteStartAttribute("NumUnIdenPol");
                                writer.WriteString(detAux.NumUnIdenPol.ToString().Trim());
                                writer.WriteEndAttribute();
                            }
                            //Atributo Fecha
                            if (!string.IsNullOrEmpty(detAux.Fecha.ToString().Trim()))
                            {
                                writer.WriteStartAttribute("Fecha");
                                // The row date is written as yyyy-MM-dd.
                                writer.WriteString(detAux.Fecha.ToString("yyyy-MM-dd"));
                                writer.WriteEndAttribute();
                            }

                            //Nodo Comprobante Nacional
                            if (detAux.CompNal != null && detAux.CompNal.Count > 0)
                            {
                                // Each entry whose NumPoliza matches this DetAuxFol is written
                                // as its own ComprNal element.
                                foreach (CLS_RepAux_CompNal comprNal in detAux.CompNal)
                                {
                                    //Filtrar por Poliza aqui para que se agregue el atributo en esta seccion
                                    if (comprNal.NumPoliza.ToString().Trim() == detAux.NumUnIdenPol.ToString().Trim())
                                    {
                                        // The match is an exact, case-sensitive comparison of the
                                        // trimmed texts, so P1 and p1 do not match. Unmatched
                                        // entries produce nothing under this row.
                                        writer.WriteStartElement("RepAux:ComprNal");
                                        //Atributo UUID_CFDI
                                        if (!string.IsNullOrEmpty(comprNal.UUID_CFDI.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("UUID_CFDI");
                                            writer.WriteString(comprNal.UUID_CFDI.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        //Atributo MontoTotal
                                        if (!string.IsNullOrEmpty(comprNal.MontoTotal.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("MontoTotal");
                                            // Amounts here use the default ToString with no F2
                                            // formatting, unlike the policies writer.
                                            writer.WriteString(comprNal.MontoTotal.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        //Atributo RFC
                                        if (!string.IsNullOrEmpty(comprNal.RFC.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("RFC");
                                            writer.WriteString(comprNal.RFC.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        //Atributo MetPagoAux
                                        if (!string.IsNullOrEmpty(comprNal.MetPagoAux.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("MetPagoAux");
                                            writer.WriteString(comprNal.MetPagoAux.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        //Atributo Moneda
                                        if (!string.IsNullOrEmpty(comprNal.Moneda.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("Moneda");
                                            writer.WriteString(comprNal.Moneda.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        //Atributo TipCambio
                                        if (!string.IsNullOrEmpty(comprNal.TipCambio.ToString().Trim()))
                                        {
                                            // The property TipCambio is written as the attribute
                                            // TipCamb.
                                            writer.WriteStartAttribute("TipCamb");
                                            writer.WriteString(comprNal.TipCambio.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        writer.WriteEndElement();
                                    }
                                }
                            }

                            //Nodo Comprobante Nacional Otro
                            if (detAux.ComprNalOtr != null && detAux.ComprNalOtr.Count > 0)
                            {
                                // Other domestic vouchers are not filtered by policy number; every
                                // entry in the row's list is written.
                                foreach (CLS_RepAux_ComprNalOtr comprNalOtr in detAux.ComprNalOtr)
                                {
                                    writer.WriteStartElement("RepAux:ComprNalOtr");
                                    //Atributo CFD_CBB_Serie
                                    if (!string.IsNullOrEmpty(comprNalOtr.CFD_CBB_Serie.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("CFD_CBB_Serie");
                                        writer.WriteString(comprNalOtr.CFD_CBB_Serie.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    //Atributo CFD_CBB_NumFol
                                    if (!string.IsNullOrEmpty(comprNalOtr.CFD_CBB_NumFol.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("CFD_CBB_NumFol");
                                        writer.WriteString(comprNalOtr.CFD_CBB_NumFol.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    //Atributo MontoTotal
                                    if (!string.IsNullOrEmpty(comprNalOtr.MontoTotal.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("MontoTotal");
                                        writer.WriteString(comprNalOtr.MontoTotal.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    //Atributo RFC
                                    if (!string.IsNullOrEmpty(comprNalOtr.RFC.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("RFC");
                                        writer.WriteString(comprNalOtr.RFC.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    //Atributo MetPagoAux
                                    if (!string.IsNullOrEmpty(comprNalOtr.MetPagoAux.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("MetPagoAux");
                                        writer.WriteString(comprNalOtr.MetPagoAux.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    //Atributo Moneda
                                    if (!string.IsNullOrEmpty(comprNalOtr.Moneda.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("Moneda");
                                        writer.WriteString(comprNalOtr.Moneda.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    //Atributo TipCambio
                                    if (!string.IsNullOrEmpty(comprNalOtr.TipCamb.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("TipCamb");
                                        writer.WriteString(comprNalOtr.TipCamb.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    writer.WriteEndElement();
                                }
                            }

                            //Nodo Comprobante Externo
                            if (detAux.CompExt != null && detAux.CompExt.Count > 0)
                            {
                                // Foreign vouchers are not filtered either; every entry becomes a
                                // ComprExt element under the current row.
                                foreach (CLS_RepAux_CompExt comprExt in detAux.CompExt)
                                {
                                    writer.WriteStartElement("RepAux:ComprExt");
                                    //Atributo NumFactExt
                                    if (!string.IsNullOrEmpty(comprExt.NumFactExt.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("NumFactExt");
                                        writer.WriteString(comprExt.NumFactExt.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    //Atributo TaxID
                                    if (!string.IsNullOrEmpty(comprExt.TaxID.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("TaxID");
                                        writer.WriteString(comprExt.TaxID.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    //Atributo MontoTotal
                                    if (!string.IsNullOrEmpty(comprExt.MontoTotal.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("MontoTotal");
                                        writer.WriteString(comprExt.MontoTotal.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    //Atributo MetPagoAux
                                    if (!string.IsNullOrEmpty(comprExt.MetPagoAux.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("MetPagoAux");
                                        writer.WriteString(comprExt.MetPagoAux.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    //Atributo Moneda
                                    if (!string.IsNullOrEmpty(comprExt.Moneda.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("Moneda");
                                        writer.WriteString(comprExt.Moneda.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    //Atributo TipCambio
                                    if (!string.IsNullOrEmpty(comprExt.TipCamb.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("TipCamb");
                                        writer.WriteString(comprExt.TipCamb.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    writer.WriteEndElement();
                                }
                            }
                            // Closes the row's DetAuxFol element so the next row starts a sibling.
                            writer.WriteEndElement();
                        }
                    }
                }
                // Closes the root, then flushes and copies the bytes, as in the other writers.
                writer.WriteEndElement();
                writer.Close();
                bXMLResult = ms.ToArray();
            }
            catch (Exception e)
            {
                throw e;
            }

            return bXMLResult;
        }

        /// <summary>
        /// Writes a folio report where the domestic vouchers come from the second argument,
        /// RepAuxEspirit, not from each row. For every row of RepAux.DetAuxFol, the whole
        /// RepAuxEspirit.CompNal list is scanned, and entries whose NumPoliza matches the row's
        /// NumUnIdenPol are written under it. Other voucher kinds are not written. Both arguments
        /// must be non-null for anything beyond the root's namespace attributes to appear.
        /// </summary>
        public byte[] GeneraXMLRepAuxEspirit(CLS_RepAux_RepAuxFol RepAux, CLS_RepAux_DetAuxFol RepAuxEspirit)
        {
            byte[] bXMLResult = null;

            try
            {
                MemoryStream ms = new MemoryStream();
                XmlTextWriter writer = new XmlTextWriter(ms, new UTF8Encoding(false));

                writer.WriteStartDocument();
                writer.Formatting = Formatting.Indented;
                writer.WriteStartElement("RepAux:RepAuxFol");

                writer.WriteStartAttribute("xmlns:RepAux");
                writer.WriteString("http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarFolios");
                writer.WriteEndAttribute();

                writer.WriteStartAttribute("xmlns:xsi");
                writer.WriteString("http://www.w3.org/2001/XMLSchema-instance");
                writer.WriteEndAttribute();

                // Here schemaLocation holds a single URI.
                string schemaLocation = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarFolios/AuxiliarFolios_1_3.xsd";
                writer.WriteStartAttribute("xsi:schemaLocation");
                writer.WriteString(schemaLocation.Trim());
                writer.WriteEndAttribute();
                if (RepAux != null && RepAuxEspirit != null)
                {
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

                    if (RepAux.DetAuxFol != null && RepAux.DetAuxFol.Count > 0)
                    {
                        // Opens and closes stay equal: one element is opened before the loop and
                        // one in each later iteration, and every iteration closes one at its end.
                        // For three rows that makes three opens and three closes.
                        bool primerDetAuxFol = true;

                        //Inicio Nodo DetAuxFol - Mascara
                        writer.WriteStartElement("RepAux:DetAuxFol");
                        //Nodo de Det Aux Fol - Datos Polizas
                        foreach (CLS_RepAux_DetAuxFol detAux in RepAux.DetAuxFol)
                        {
                            // Only the first row writes into the element opened before the loop,
                            // whether or not it has a policy number. Each later row opens its own
                            // element.
                            if (primerDetAuxFol)
                            {
                                // Cleared at once, so every later row takes the else branch.
                                primerDetAuxFol = false;
                                //Atributo NumUnidenPol
                                if (!string.IsNullOrEmpty(detAux.NumUnIdenPol.ToString().Trim()))
                                {
                                    writer.WriteStartAttribute("NumUnIdenPol");
                                    writer.WriteString(detAux.NumUnIdenPol.ToString().Trim());
                                    writer.WriteEndAttribute();
                                }
                                //Atributo Fecha
                                if (!string.IsNullOrEmpty(detAux.Fecha.ToString().Trim()))
                                {
                                    writer.WriteStartAttribute("Fecha");
                                    writer.WriteString(detAux.Fecha.ToString("yyyy-MM-dd"));
                                    writer.WriteEndAttribute();
                                }
                            }
                            else
                            {
                                //Inicio Nodo DetAuxFol - Mascara
                                writer.WriteStartElement("RepAux:DetAuxFol");

                                //Atributo NumUnidenPol
                                if (!string.IsNullOrEmpty(detAux.NumUnIdenPol.ToString().Trim()))
                                {
                                    writer.WriteStartAttribute("NumUnIdenPol");
                                    writer.WriteString(detAux.NumUnIdenPol.ToString().Trim());
                                    writer.WriteEndAttribute();
                                }
                                //Atributo Fecha
                                if (!string.IsNullOrEmpty(detAux.Fecha.ToString().Trim()))
                                {
                                    writer.WriteStartAttribute("Fecha");
                                    writer.WriteString(detAux.Fecha.ToString("yyyy-MM-dd"));
                                    writer.WriteEndAttribute();
                                }
                            }

                            //Nodo Comprobante Nacional
                            if (RepAuxEspirit.CompNal != null && RepAuxEspirit.CompNal.Count > 0)
                            {
                                // The list is scanned once per row, so with r rows and c entries
                                // it is read r times c times. An entry matching several rows with
                                // the same number is written under each of them.
                                foreach (CLS_RepAux_CompNal comprNal in RepAuxEspirit.CompNal)
                                {
                                    // The same exact, case-sensitive comparison of trimmed texts
                                    // as in GeneraXMLRepAux.
                                    if (comprNal.NumPoliza.ToString().Trim() == detAux.NumUnIdenPol.ToString().Trim())
                                    {
                                        //Inicio Nodo - Comprobante Nacional
                                        writer.WriteStartElement("RepAux:CompNal");

                                        //Atributo UUID_CFDI
                                        if (!string.IsNullOrEmpty(comprNal.UUID_CFDI.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("UUID_CFDI");
                                            writer.WriteString(comprNal.UUID_CFDI.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        //Atributo MontoTotal
                                        if (!string.IsNullOrEmpty(comprNal.MontoTotal.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("MontoTotal");
                                            writer.WriteString(comprNal.MontoTotal.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        //Atributo RFC
                                        if (!string.IsNullOrEmpty(comprNal.RFC.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("RFC");
                                            writer.WriteString(comprNal.RFC.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        //Atributo MetPagoAux
                                        if (!string.IsNullOrEmpty(comprNal.MetPagoAux.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("MetPagoAux");
                                            writer.WriteString(comprNal.MetPagoAux.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        //Atributo Moneda
                                        if (!string.IsNullOrEmpty(comprNal.Moneda.ToString().Trim()))
                                        {
                                            writer.WriteStartAttribute("Moneda");
                                            writer.WriteString(comprNal.Moneda.ToString().Trim());
                                            writer.WriteEndAttribute();
                                        }
                                        //Atributo TipCambio
                                        if (!string.IsNullOrEmpty(comprNal.TipCambio.ToString().Trim()))
                                        {
                                            //No Aceptar registros en 0
                                            if (comprNal.TipCambio.ToString().Trim() != "0")
                                            {
                                                // A TipCambio whose trimmed text is exactly 0 is
                                                // left out; a text such as 0.00 is not equal to 0
                                                // and is still written.
                                                writer.WriteStartAttribute("TipCamb");
                                                writer.WriteString(comprNal.TipCambio.ToString().Trim());
                                                writer.WriteEndAttribute();
                                            }
                                        }
                                        //Cierre del Nodo
                                        writer.WriteEndElement();
                                    }
                                }
                            }
                            //Termino de Forma ordenada y bien estructurada las polizas, Cierro el nodo antes de nueva iteracion
                            writer.WriteEndElement();
                        }
                    }
                }
                // Closes the root after all rows.
                writer.WriteEndElement();
                writer.Close();
                bXMLResult = ms.ToArray();
            }
            catch (Exception e)
            {
                throw e;
            }

            return bXMLResult;
        }

        /// <summary>
        /// Writes the auxiliary accounts report: header attributes, then one Cuenta element per
        /// account with NumCta, DesCta, SaldoIni and SaldoFin, each holding DetalleAux children
        /// with Fecha, NumUnIdenPol, Concepto, Debe and Haber. No validation, cleaning or sealing
        /// is done, and the seal fields of the header are copied as given.
        /// </summary>
        public byte[] GeneraXMLRepAuxCuentas(CLS_AuxCts_AuxiliarCtas RepAuxCtas)
        {
            byte[] bXMLResult = null;

            try
            {
                MemoryStream ms = new MemoryStream();
                XmlTextWriter writer = new XmlTextWriter(ms, new UTF8Encoding(false));

                writer.WriteStartDocument();
                writer.Formatting = Formatting.Indented;
                writer.WriteStartElement("AuxiliarCtas:AuxiliarCtas");

                writer.WriteStartAttribute("xmlns:AuxiliarCtas");
                writer.WriteString("http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarCtas");
                writer.WriteEndAttribute();

                writer.WriteStartAttribute("xmlns:xsi");
                writer.WriteString("http://www.w3.org/2001/XMLSchema-instance");
                writer.WriteEndAttribute();

                // The namespace URI and its schema file are paired in one space-separated value.
                string schemaLocation = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarCtas http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarCtas/AuxiliarCtas_1_3.xsd";
                writer.WriteStartAttribute("xsi:schemaLocation");
                writer.WriteString(schemaLocation.Trim());
                writer.WriteEndAttribute();

                if (RepAuxCtas != null)
                {
                    // Header values made only of spaces count as absent after Trim, and their
                    // attributes are skipped.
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

                    // Accounts are written in list order; a null or empty list leaves the root
                    // without children.
                    if (RepAuxCtas.Cuenta != null && RepAuxCtas.Cuenta.Count > 0)
                    {
                        foreach (CLS_AuxCts_Cuenta itemCuenta in RepAuxCtas.Cuenta)
                        {
                            writer.WriteStartElement("AuxiliarCtas:Cuenta");

                            if (!string.IsNullOrEmpty(itemCuenta.NumCta.ToString().Trim()))
                            {
                                writer.WriteStartAttribute("NumCta");
                                writer.WriteString(itemCuenta.NumCta.ToString().Trim());
                                writer.WriteEndAttribute();
                            }

                            if (!string.IsNullOrEmpty(itemCuenta.DesCta.ToString().Trim()))
                            {
                                writer.WriteStartAttribute("DesCta");
                                writer.WriteString(itemCuenta.DesCta.ToString().Trim());
                                writer.WriteEndAttribute();
                            }

                            // Balances are written with their default ToString, without a fixed
                            // number of decimals.
                            if (!string.IsNullOrEmpty(itemCuenta.SaldoIni.ToString().Trim()))
                            {
                                writer.WriteStartAttribute("SaldoIni");
                                writer.WriteString(itemCuenta.SaldoIni.ToString().Trim());
                                writer.WriteEndAttribute();
                            }

                            if (!string.IsNullOrEmpty(itemCuenta.SaldoFin.ToString().Trim()))
                            {
                                writer.WriteStartAttribute("SaldoFin");
                                writer.WriteString(itemCuenta.SaldoFin.ToString().Trim());
                                writer.WriteEndAttribute();
                            }

                            // Each detail opens and closes its own DetalleAux element inside the
                            // current Cuenta.
                            if (itemCuenta.DetalleAux != null && itemCuenta.DetalleAux.Count > 0)
                            {
                                //Nodo de Detalle Aux
                                foreach (CLS_AuxCts_DetalleAux detAux in itemCuenta.DetalleAux)
                                {
                                    writer.WriteStartElement("AuxiliarCtas:DetalleAux");

                                    //Atributo Fecha
                                    if (!string.IsNullOrEmpty(detAux.Fecha.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("Fecha");
                                        // The detail date uses yyyy-MM-dd, so any time part is
                                        // dropped.
                                        writer.WriteString(detAux.Fecha.ToString("yyyy-MM-dd").Trim());
                                        writer.WriteEndAttribute();
                                    }

                                    //Atributo NumUnidenPol
                                    if (!string.IsNullOrEmpty(detAux.NumUnIdenPol.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("NumUnIdenPol");
                                        writer.WriteString(detAux.NumUnIdenPol.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }

                                    //Atributo Concepto
                                    if (!string.IsNullOrEmpty(detAux.Concepto.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("Concepto");
                                        writer.WriteString(detAux.Concepto.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    //Atributo Debe
                                    if (!string.IsNullOrEmpty(detAux.Debe.ToString().Trim()))
                                    {
                                        // Debe and Haber use the default ToString, as the balances
                                        // do.
                                        writer.WriteStartAttribute("Debe");
                                        writer.WriteString(detAux.Debe.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }
                                    //Atributo Haber
                                    if (!string.IsNullOrEmpty(detAux.Haber.ToString().Trim()))
                                    {
                                        writer.WriteStartAttribute("Haber");
                                        writer.WriteString(detAux.Haber.ToString().Trim());
                                        writer.WriteEndAttribute();
                                    }

                                    writer.WriteEndElement();
                                }
                            }
                            // Closes the Cuenta element after all its details.
                            writer.WriteEndElement();
                        }
                    }
                }
                // Closes the root, then flushes and copies the bytes.
                writer.WriteEndElement();
                writer.Close();
                bXMLResult = ms.ToArray();
            }
            catch (Exception e)
            {
                throw e;
            }

            return bXMLResult;
        }

        #endregion

        #region Metodos is generic

        /// <summary>
        /// Appends a trimmed value to _fields and drops null or empty input, so callers can pass
        /// optional values without their own check. For example, a value " XYZ " adds XYZ, and an
        /// empty string adds nothing.
        /// </summary>
        private void AddToList(string field)
        {
            if (!string.IsNullOrEmpty(field))
            {
                _fields.Add(field.Trim());
            }
        }

        /// <summary>
        /// Prepares text for the pipe-separated original string and the XML. Pipes are deleted;
        /// each tab, vertical tab, line feed, carriage return, form feed and null character becomes
        /// a space; the ends are trimmed; and runs of spaces collapse to one. Null or empty input
        /// is returned as is.
        /// </summary>
        public string EliminaCaracteresEspeciales(string Field)
        {
            if (!string.IsNullOrEmpty(Field))
            {
                // Pipes are deleted rather than replaced by spaces, so a|b becomes ab. Removing
                // them keeps a value from adding separators to the sealed string.
                Field = Field.Replace("|", "");
                // Control characters become spaces instead of being deleted, which keeps words
                // apart. A line break between two words leaves a single space once runs are
                // collapsed.
                Field = Field.Replace("\t", " ");
                Field = Field.Replace("\v", " ");
                Field = Field.Replace("\n", " ");
                Field = Field.Replace("\r", " ");
                Field = Field.Replace("\f", " ");
                Field = Field.Replace("\0", " ");
                // Trim runs before collapsing, so leading and trailing runs disappear entirely
                // instead of shrinking to one space.
                Field = Field.Trim();

                // Each pass replaces pairs, so a run of four spaces needs two passes and the loop
                // repeats until no double space remains. Example: "a|b", two tabs, "c" and a
                // trailing space become "ab", two spaces, "c" and a space; then Trim drops the
                // trailing space, and collapsing gives "ab c".
                while (Field.Contains("  "))
                {
                    Field = Field.Replace("  ", " ");
                }
            }

            return Field;
        }
        #endregion

    }
}

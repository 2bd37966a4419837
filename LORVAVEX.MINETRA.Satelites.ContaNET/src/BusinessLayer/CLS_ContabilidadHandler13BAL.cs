/*
 * Builds the electronic accounting XML files as byte arrays: a chart of accounts, a trial balance,
 * journal entries, two auxiliary folio reports and an auxiliary accounts report. The catalog,
 * balance and journal entries follow one pipeline. It fetches the certificate active today,
 * rejects it if expired, checks mandatory fields, strips pipes and control characters in place,
 * joins the values into a chain wrapped in '||', seals that chain with the certificate key, and
 * then writes the XML from the same entity. The three chain builders share the _fields list, which
 * each one resets at its start and fills only through AddToList, so one instance can build only
 * one chain at a time. The report writers take entities that are already filled and write them
 * without any checking, cleaning or sealing. Each writer emits only attributes whose values are
 * non-empty, so the chain and the XML must skip the same empty fields to stay in step.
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
    /// Clase <c cref="CLS_ContabilidadHandler13BAL">CLS_ContabilidadHandler13BAL</c>
    /// Cumple con lo establecido en el Anexo 24 del SAT
    /// http://www.sat.gob.mx/informacion_fiscal/factura_electronica/Paginas/anexo_24.aspx
    /// http://check.sat.gob.mx/
    /// https://defensoravirtual.gob.mx/es/DefensoraVirtual/Contabilidad_Electronica_STRATO#.XeUGBFkzY2w
    /// http://omawww.sat.gob.mx/informacion_fiscal/factura_electronica/Documents/Esquema_contabilidad_electronica_sintesis.pdf
    /// https://www.sat.gob.mx/administracion/29619/preguntas-frecuentes-contabilidad-electronica
    /// http://www.sat.gob.mx/informacion_fiscal/factura_electronica/Paginas/documentos.aspx
    /// </summary>
    public class CLS_ContabilidadHandler13BAL
    {
        /// <summary>
        /// Holds the chain values in order, from the reset at the top of a chain builder until its
        /// final Join. AddToList is the only method that appends to it, and each GeneraCadena
        /// method replaces the list before using it, so after a call it holds exactly that call's
        /// values.
        /// </summary>
        private List<String> _fields;
        /// <summary>
        /// The constructor only prepares an empty list. No certificate, stream or writer is kept on
        /// the instance, so _fields is the only state that calls share.
        /// </summary>
        public CLS_ContabilidadHandler13BAL()
        {
            // Because the list exists from construction, AddToList cannot fail on a missing list.
            // Each chain builder still replaces it with a fresh one before adding values.
            _fields = new List<String>();
        }

        /// <summary>
        /// Crea la Cadena Original y el Sello del Catálogo, y genera su XML
        /// </summary>
        /// <param name="Catalogo">CLS_CatalogoEntity</param>
        /// <returns>byte[]</returns>
        public byte[] GeneraContabilidadElectronicaCatalogo(CLS_CatalogoEntity Catalogo)
        {
            // Stays false when no active certificate is found, so signing is skipped and the XML
            // is still built, just without Sello.
            bool _signed = false;
            // Anything that fails below leaves through the catch and its rethrow, so the return
            // after this block is not reached and the call produces no XML. This covers the
            // certificate lookup, the expiry check, the mandatory check, the cleaning and the
            // sealing.
            try
            {
                // A new certificate helper is made on each call. Nothing about the certificate is
                // cached in this class, so every catalog looks up the active certificate again.
                CLS_CertificadoBAL _brlCert = new CLS_CertificadoBAL();
                // Only the certificate active for today's date is used to seal the file.
                CLS_CertificadoInfo _cert = _brlCert.GetCertificadoActivo(DateTime.Today);
                // The crypto object is created even when no certificate is found. It receives a
                // key size, and is used to read the expiry and compute the seal, only when a
                // certificate exists.
                FirebirdCryptography _crypt = new FirebirdCryptography();
                // A missing active certificate is not an error here. The method falls through with
                // _signed still false and returns an XML without a seal.
                if (_cert != null)
                {
                    // The stored key length is set on the same crypto object that later reads the
                    // expiry and computes the seal, so it is in place before either of those
                    // calls.
                    _crypt.PrivateKeySize = _cert.PrivateKeyLength;
                    //This is to set Certificate
                    _cert.ResultKeyFile = _brlCert.RestoreCertificadoFileFromDb(_cert);
                    // The expiry date is read from the restored key file, so the file must be
                    // restored first.
                    DateTime _dteExpiry = _crypt.GetDateOfExpiry(_cert.ResultKeyFile);
                    // An expiry equal to today already counts as expired, so a certificate is
                    // rejected on its last day.
                    if (DateTime.Today >= _dteExpiry)
                    {
                        // This throw is inside the try, so the catch below rethrows it and the
                        // caller receives this message instead of a file. For example, an expiry
                        // date equal to today makes Today >= expiry true, so this line runs.
                        throw new Exception("Certificado Expiro");
                    }
                    else
                    {
                        // This is the only place where _signed becomes true. The block below
                        // therefore runs only when _cert is non-null and unexpired, so the _cert
                        // members read there are available.
                        _signed = true;
                    }
                }
                //Verificar que no haya problema con los certificados
                if (_signed)
                {
                    // The serial number and certificate are set before the mandatory check and the
                    // cleaning, so both go through the same character cleaning as the other
                    // fields.
                    Catalogo.noCertificado = _cert.SerialNumber;
                    // Certificado is written as an XML attribute but is never added to the chain.
                    // GeneraCadenaCatalogo reads only Version, RFC, Mes, Ano and the account
                    // fields, so the certificate values do not change the sealed text.
                    Catalogo.Certificado = _cert.Data;
                    // Runs before cleaning, so a field that is only blanks or pipes passes this
                    // check and may end up empty after cleaning.
                    VerificarCamposMandatoriosCatalogo(Catalogo);
                    // Cleaning has to come before the chain is built. A '|' left inside a value
                    // would add a field separator and change the chain that gets signed.
                    Catalogo = VerificaCaracteresEspecialesCatalogo(Catalogo);
                    // The chain is built from the cleaned entity, and the XML below is written
                    // from the same entity, so the signed values and the written values match.
                    Catalogo.CadenaOriginal = GeneraCadenaCatalogo(Catalogo);
                    //Obtener el Sello
                    Catalogo.Sello = _crypt.EncryptDataSHA1(Catalogo.CadenaOriginal, _cert.ResultKeyFile);
                }
            }
            catch (Exception ex)
            {
                // Passes on whatever failed above, such as the expiry message or the list of
                // missing fields, so GeneraXMLCatalogo is not called for that input.
                throw ex;
            }
            // Runs even when nothing was signed. The XML is then written without Sello, and only
            // noCertificado or Certificado values the caller already set are included.
            return GeneraXMLCatalogo(Catalogo);
        }

        /// <summary>
        /// Writes the chart of accounts XML. Each attribute is written only when it has a value, so
        /// an empty field is left out instead of being written as an empty attribute.
        /// </summary>
        public byte[] GeneraXMLCatalogo(LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.CLS_CatalogoEntity Catalogo)
        {
            // Stays null until the whole document is written. The method either returns the
            // complete document or throws; it never returns a partly filled buffer.
            byte[] _buffer = null;
            try
            {
                // The document is built entirely in memory. Its bytes are copied out with ToArray
                // only after the writer has been closed.
                MemoryStream m = new MemoryStream();
                // Encoding.UTF8 makes the writer emit a byte order mark. The other generators pass
                // UTF8Encoding(false) and emit none, so this file's first bytes differ from
                // theirs.
                XmlTextWriter w = new XmlTextWriter(m, System.Text.Encoding.UTF8);

                // Writes the XML declaration, which names the writer's encoding. It has to come
                // before any element is started.
                w.WriteStartDocument();
                // Set before the first element so the whole document is indented. Indentation
                // falls between elements, not inside attribute values, so it does not touch the
                // signed values.
                w.Formatting = Formatting.Indented;

                // The prefixed name and the xmlns attribute below are written as plain text, so
                // the prefix and the namespace URI must be changed together.
                w.WriteStartElement("catalogocuentas:Catalogo");
                // The namespace declarations are written as ordinary attributes with literal
                // names, right after the root opens and before any data attribute, so they come
                // first on the root element.
                w.WriteStartAttribute("xmlns:catalogocuentas");
                w.WriteString(@"http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/CatalogoCuentas");
                w.WriteEndAttribute();
                // Declares the xsi prefix, so the xsi:schemaLocation attribute written next uses a
                // prefix that is bound.
                w.WriteStartAttribute("xmlns:xsi");
                w.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                w.WriteEndAttribute();
                // The leading space is removed by Trim below. The value is a namespace URI
                // followed by its schema file, separated by one space.
                String _xsi = @" http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/CatalogoCuentas http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/CatalogoCuentas/CatalogoCuentas_1_3.xsd";
                w.WriteStartAttribute("xsi:schemaLocation");
                // After Trim the value begins with the namespace URI and ends with the schema
                // file, which is the pair form that XML Schema expects in schemaLocation.
                w.WriteString(_xsi.Trim());
                w.WriteEndAttribute();

                // Attributes are written in the same order as the fields in GeneraCadenaCatalogo.
                // If one changes, the other must change too.
                if (!String.IsNullOrEmpty(Catalogo.Version))
                {
                    // Version is the first data attribute and also the first value in the chain.
                    // An empty or null Version leaves out both the attribute and its slot in the
                    // chain.
                    w.WriteStartAttribute("Version");
                    w.WriteString(Catalogo.Version);
                    w.WriteEndAttribute();
                }

                if (!String.IsNullOrEmpty(Catalogo.RFC))
                {
                    // RFC is second in both the XML and the chain. Cleaning has removed pipes and
                    // control characters from it, and WriteString escapes characters such as '&'
                    // or '<' in the attribute text.
                    w.WriteStartAttribute("RFC");
                    w.WriteString(Catalogo.RFC);
                    w.WriteEndAttribute();
                }

                if (!String.IsNullOrEmpty(Catalogo.Mes))
                {
                    w.WriteStartAttribute("Mes");
                    // Mes is a string, and WriteValue with a string writes the same text that
                    // WriteString would, so this attribute matches the Mes value that the chain
                    // uses.
                    w.WriteValue(Catalogo.Mes);
                    w.WriteEndAttribute();
                }

                if (!String.IsNullOrEmpty(Catalogo.Ano.ToString()))
                {
                    // The attribute is named Anio while the property is Ano. Only the name
                    // differs; the value comes from Ano, and the chain adds Ano's text in the same
                    // position.
                    w.WriteStartAttribute("Anio");
                    w.WriteValue(Catalogo.Ano);
                    w.WriteEndAttribute();
                }

                // Sello is empty when no certificate was found, and then the attribute is left
                // out.
                if (!String.IsNullOrEmpty(Catalogo.Sello))
                {
                    // Sello is the text that EncryptDataSHA1 returned for CadenaOriginal. It
                    // follows the header values and is not itself part of the chain it seals.
                    w.WriteStartAttribute("Sello");
                    w.WriteValue(Catalogo.Sello);
                    w.WriteEndAttribute();
                }

                if (!String.IsNullOrEmpty(Catalogo.noCertificado))
                {
                    // noCertificado holds the serial number copied from the active certificate. It
                    // went through the same cleaning as the text fields before it reaches this
                    // attribute.
                    w.WriteStartAttribute("noCertificado");
                    w.WriteValue(Catalogo.noCertificado);
                    w.WriteEndAttribute();
                }

                if (!String.IsNullOrEmpty(Catalogo.Certificado))
                {
                    // Certificado carries the data copied from _cert.Data. Like Sello, it is
                    // written only when it is non-empty, so an unsigned catalog usually has
                    // neither attribute.
                    w.WriteStartAttribute("Certificado");
                    w.WriteValue(Catalogo.Certificado);
                    w.WriteEndAttribute();
                }

                // A catalog with no accounts gives a root element with no children. The mandatory
                // check rejects that case before signing.
                if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                {
                    // Accounts are written in list order, which is the same order
                    // GeneraCadenaCatalogo walks. The n-th Ctas element therefore matches the n-th
                    // group of account values in the chain.
                    foreach (CLS_CtasEntity _ctas in Catalogo.Ctas)
                    {
                        // One Ctas element per account, each closed at the end of the loop body
                        // before the next one opens.
                        w.WriteStartElement("catalogocuentas:Ctas");

                        // Each account attribute follows the same skip rule as the chain. An empty
                        // CodAgrup is left out here, and AddToList leaves it out of the chain, so
                        // neither side carries an empty slot.
                        if (!String.IsNullOrEmpty(_ctas.CodAgrup))
                        {
                            w.WriteStartAttribute("CodAgrup");
                            w.WriteString(_ctas.CodAgrup);
                            w.WriteEndAttribute();
                        }

                        // The mandatory check uses NumCta to name the account in its messages.
                        // Here it is the second account attribute and the second chain value of
                        // each account.
                        if (!String.IsNullOrEmpty(_ctas.NumCta))
                        {
                            w.WriteStartAttribute("NumCta");
                            w.WriteString(_ctas.NumCta);
                            w.WriteEndAttribute();
                        }

                        // Desc is free text. After cleaning it has no line breaks and only single
                        // spaces, and the writer escapes any markup characters in it.
                        if (!String.IsNullOrEmpty(_ctas.Desc))
                        {
                            w.WriteStartAttribute("Desc");
                            w.WriteString(_ctas.Desc);
                            w.WriteEndAttribute();
                        }

                        // SubCtaDe is optional: the mandatory check never tests it. An account
                        // without a parent simply has no SubCtaDe attribute and no chain slot for
                        // it.
                        if (!String.IsNullOrEmpty(_ctas.SubCtaDe))
                        {
                            w.WriteStartAttribute("SubCtaDe");
                            w.WriteString(_ctas.SubCtaDe);
                            w.WriteEndAttribute();
                        }

                        // Nivel goes through WriteValue, so it is written in the writer's XML form
                        // and not through the current culture.
                        if (!String.IsNullOrEmpty(_ctas.Nivel.ToString()))
                        {
                            w.WriteStartAttribute("Nivel");
                            w.WriteValue(_ctas.Nivel);
                            w.WriteEndAttribute();
                        }

                        if (!String.IsNullOrEmpty(_ctas.Natur))
                        {
                            // Natur is the last attribute of each account and also the last chain
                            // value for that account, before the next account's CodAgrup.
                            w.WriteStartAttribute("Natur");
                            w.WriteString(_ctas.Natur);
                            w.WriteEndAttribute();
                        }

                        // Closes this account before the next pass opens another one, so the
                        // accounts are siblings under the root and never nested.
                        w.WriteEndElement();
                    }
                }
                // Closes the root catalog element after the header attributes and all the
                // accounts.
                w.WriteEndElement();

                // Closing flushes the writer into the stream. ToArray still works on a closed
                // MemoryStream, so the buffer is read after this.
                w.Close();

                // The returned bytes are the whole document, including any byte order mark from
                // the chosen encoding.
                _buffer = m.ToArray();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // On success _buffer was assigned inside the try just before this line, so a completed
            // call never returns null here.
            return _buffer;
        }

        /// <summary>
        /// Remueve los Caracteres No Validos para el XML SAT/DIAN
        /// </summary>
        /// <param name="Catalogo">CLS_CatalogoEntity</param>
        /// <returns>CLS_CatalogoEntity</returns>
        public CLS_CatalogoEntity VerificaCaracteresEspecialesCatalogo(CLS_CatalogoEntity Catalogo)
        {
            // A null catalog is returned unchanged. The mandatory check run earlier reports it
            // instead.
            if (Catalogo != null)
            {
                // These four fields are passed even when empty, because
                // EliminaCaracteresEspeciales returns null or empty input unchanged.
                Catalogo.Version = EliminaCaracteresEspeciales(Catalogo.Version);
                // The serial number is cleaned too. Any blanks at its ends are trimmed, and runs
                // of inner spaces are reduced to one.
                Catalogo.noCertificado = EliminaCaracteresEspeciales(Catalogo.noCertificado);
                // Certificate data with line breaks changes here. For example, "AB\r\nCD" first
                // becomes "AB  CD" with two spaces and then "AB CD" after the spaces are
                // collapsed.
                Catalogo.Certificado = EliminaCaracteresEspeciales(Catalogo.Certificado);
                // RFC is cleaned last of the header fields, but all four are cleaned before any
                // account is processed.
                Catalogo.RFC = EliminaCaracteresEspeciales(Catalogo.RFC);

                // Mes and the numeric fields are not cleaned here, so the chain uses them as they
                // are.
                if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                {
                    foreach (CLS_CtasEntity _ctas in Catalogo.Ctas)
                    {
                        if (!String.IsNullOrEmpty(_ctas.CodAgrup))
                        {
                            // Each account field is guarded with IsNullOrEmpty. The guard only
                            // skips calls that would return the value unchanged anyway, so a field
                            // is left exactly as it was when it is null or empty.
                            _ctas.CodAgrup = EliminaCaracteresEspeciales(_ctas.CodAgrup);
                        }

                        if (!String.IsNullOrEmpty(_ctas.NumCta))
                        {
                            // NumCta is cleaned after the mandatory check has already used its raw
                            // value in messages, so those messages show the value as the caller
                            // set it.
                            _ctas.NumCta = EliminaCaracteresEspeciales(_ctas.NumCta);
                        }

                        if (!String.IsNullOrEmpty(_ctas.Desc))
                        {
                            // Desc is where line breaks and repeated spaces are most likely to
                            // occur, and they become single spaces here.
                            _ctas.Desc = EliminaCaracteresEspeciales(_ctas.Desc);
                        }

                        if (!String.IsNullOrEmpty(_ctas.SubCtaDe))
                        {
                            // SubCtaDe follows the same rules. For example, "10 | 2" loses its
                            // pipe to give "10  2", and the double space then collapses to "10 2".
                            _ctas.SubCtaDe = EliminaCaracteresEspeciales(_ctas.SubCtaDe);
                        }

                        if (!String.IsNullOrEmpty(_ctas.Natur))
                        {
                            // Natur is cleaned like the others. Nivel is not a string here and is
                            // left untouched.
                            _ctas.Natur = EliminaCaracteresEspeciales(_ctas.Natur);
                        }
                    }
                }

            }
            // The same object that was passed in is returned after being changed in place. The
            // callers assign the result back, which keeps the same reference.
            return Catalogo;
        }

        /// <summary>
        /// Metodo que genera la Cadena Original del Catálogo de cuentas
        /// </summary>
        /// <param name="Catalogo">CLS_CatalogoEntity</param>
        /// <returns>String</returns>
        public string GeneraCadenaCatalogo(CLS_CatalogoEntity Catalogo)
        {
            // Starts empty and is replaced only by the final join. If an exception occurs while
            // building, nothing half-built is returned.
            string _chain = "";
            try
            {
                // The shared list is reset on every call so no value from an earlier chain carries
                // over. Two calls on one instance must not overlap.
                _fields = new List<string>();

                //Datos del Nodo
                if (!String.IsNullOrEmpty(Catalogo.Version))
                {
                    // Version opens the chain. For example, Version "1.3", RFC "X" and Mes "05"
                    // make the chain start with "||1.3|X|05|".
                    AddToList(Catalogo.Version);
                }

                if (!String.IsNullOrEmpty(Catalogo.RFC))
                {
                    // RFC is the second chain value, in the same position as the RFC attribute in
                    // GeneraXMLCatalogo.
                    AddToList(Catalogo.RFC);
                }

                if (!String.IsNullOrEmpty(Catalogo.Mes))
                {
                    // Mes follows RFC. Because AddToList trims, a Mes of " 05 " still gives "05"
                    // in the chain.
                    AddToList(Catalogo.Mes);
                }

                if (!String.IsNullOrEmpty(Catalogo.Ano.ToString()))
                {
                    // Ano enters the chain through ToString(), so its text is whatever the default
                    // formatting of its type produces.
                    AddToList(Catalogo.Ano.ToString());
                }

                // Account values follow the header values in the chain, account by account and
                // field by field, in the same order as the Ctas attributes.
                if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                {
                    foreach (CLS_CtasEntity _ctas in Catalogo.Ctas)
                    {
                        if (!String.IsNullOrEmpty(_ctas.CodAgrup))
                        {
                            // Account values follow the header values with no separate marker
                            // between accounts. Accounts are told apart only by their position in
                            // the chain.
                            AddToList(_ctas.CodAgrup);
                        }

                        if (!String.IsNullOrEmpty(_ctas.NumCta))
                        {
                            // NumCta is the second value of each account group, in the same
                            // position as the NumCta attribute.
                            AddToList(_ctas.NumCta);
                        }

                        if (!String.IsNullOrEmpty(_ctas.Desc))
                        {
                            // Desc follows NumCta. Its spaces were already collapsed during
                            // cleaning, so the chain carries single spaces only.
                            AddToList(_ctas.Desc);
                        }

                        if (!String.IsNullOrEmpty(_ctas.SubCtaDe))
                        {
                            // SubCtaDe is skipped when empty, so accounts with and without a
                            // parent give groups of different lengths in the chain.
                            AddToList(_ctas.SubCtaDe);
                        }

                        if (!String.IsNullOrEmpty(_ctas.Nivel.ToString()))
                        {
                            // Nivel enters the chain through ToString(), while the XML writes it
                            // through WriteValue. The two texts are expected to match for the same
                            // value.
                            AddToList(_ctas.Nivel.ToString());
                        }

                        if (!String.IsNullOrEmpty(_ctas.Natur))
                        {
                            // Natur closes each account group in the chain.
                            AddToList(_ctas.Natur);
                        }
                    }
                }

                // Regresa Cadena Original
                _chain = "||" + string.Join("|", _fields.ToArray()) + "||";
            }
            catch (Exception ex)
            {
                // Passes on any exception raised while reading the entity, such as a null
                // Catalogo, which fails at the first property access.
                throw ex;
            }
            // Example: the header 1.3, X and 05, the Ano text, and one account with CodAgrup 100,
            // NumCta 1, Desc Caja, Nivel 1 and Natur D, with no SubCtaDe, give "||1.3|X|05|" then
            // the Ano text, then "|100|1|Caja|1|D||". If no value is added at all, the chain is
            // "||||".
            return _chain;
        }

        /// <summary>
        /// Metodo que verifica Cuales son los Campos Mandatorios de acuerdo a la estructura comun requerida en el Anexo
        /// </summary>
        /// <param name="Catalogo">CLS_CatalogoEntity</param>
        /// <returns>void</returns>
        public void VerificarCamposMandatoriosCatalogo(CLS_CatalogoEntity Catalogo)
        {
            // This try only rethrows, so the mandatory-fields exception raised inside reaches the
            // caller with its message unchanged.
            try
            {
                // Collects every missing name before throwing, so one exception lists all of them
                // instead of stopping at the first one.
                List<string> _obligatory = new List<string>();

                if (Catalogo != null)
                {
                    // Compares with String.Empty, so a null Version does not count as missing
                    // here. Only the Polizas check uses IsNullOrEmpty.
                    if (Catalogo.Version == String.Empty)
                    {
                        _obligatory.Add("Version");
                    }

                    if (Catalogo.Mes == String.Empty)
                    {
                        // Reported under the name "Mes". Only an exactly empty string is caught
                        // here, not a string made only of spaces.
                        _obligatory.Add("Mes");
                    }

                    if (Catalogo.Ano.ToString() == String.Empty)
                    {
                        // The message uses "Año", while the XML attribute is Anio and the property
                        // is Ano.
                        _obligatory.Add("Año");
                    }

                    if (Catalogo.RFC == String.Empty)
                    {
                        // RFC is tested after Año, so in a combined message it appears after the
                        // period fields.
                        _obligatory.Add("RFC");
                    }

                    // Having no accounts, or a null list, is itself reported as a missing field.
                    if (Catalogo.Ctas != null && Catalogo.Ctas.Count > 0)
                    {
                        // Accounts are checked in list order, so the messages appear in the same
                        // order as the accounts.
                        foreach (CLS_CtasEntity _ctas in Catalogo.Ctas)
                        {
                            // Stops at the first account without NumCta. Later accounts are not
                            // checked, because the messages below name the account by its NumCta.
                            if (_ctas.NumCta == string.Empty)
                            {
                                _obligatory.Add("Dentro de Ctas existen algunos sin NumCta");
                                break;
                            }
                            else
                            {
                                // Each message names the account by NumCta. For example, an
                                // account with NumCta "105" and an empty Desc adds "La Descripción
                                // de la cuenta 105". SubCtaDe is not checked.
                                if (_ctas.CodAgrup == string.Empty) _obligatory.Add("CodAgrup de la cuenta " + _ctas.NumCta);
                                if (_ctas.Desc == string.Empty) _obligatory.Add("La Descripción de la cuenta " + _ctas.NumCta);
                                if (_ctas.Nivel.ToString() == string.Empty) _obligatory.Add("Nivel de la cuenta " + _ctas.NumCta);
                                // Natur is a string, so ToString() returns it unchanged. A null
                                // Natur throws NullReferenceException at this point instead of
                                // being reported as missing.
                                if (_ctas.Natur.ToString() == string.Empty) _obligatory.Add("Naturaleza de la cuenta " + _ctas.NumCta);
                            }
                        }
                    }
                    else
                    {
                        // The names "Ctas" and "Dentro de Ctas…" exclude each other. A catalog
                        // without accounts gets only "Ctas".
                        _obligatory.Add("Ctas");
                    }
                }
                else
                {
                    // With no catalog at all, this is the only name in the message, because every
                    // other test sits inside the non-null branch.
                    _obligatory.Add("Catalogo");
                }

                // The message joins the missing names with ", ", for example "Version, RFC".
                if (_obligatory.Count > 0)
                {
                    // Names are listed in the order the tests run: Version, Mes, Año, RFC, then
                    // the accounts. For example, an empty Mes and no accounts give "…Catálogo de
                    // cuentas: Mes, Ctas".
                    throw new Exception("Faltan Campos mandatorios para el Catálogo de cuentas: " + String.Join(", ", _obligatory.ToArray()));
                }
            }
            catch (Exception ex)
            {
                // Passes the exception on with its message, which is the only way this method
                // reports failure. Returning normally means the catalog passed every test.
                throw ex;
            }
        }

        /// <summary>
        /// Same flow as the catalog: find the certificate, check expiry, check mandatory fields,
        /// clean, build the chain, sign, then write the XML.
        /// </summary>
        public byte[] GeneraContabilidadElectronicaBalanza(CLS_BalanzaEntity Balanza)
        {
            // Plays the same role as in the catalog method. If it stays false, the balance is
            // written without Sello.
            bool _signed = false;
            try
            {
                // A new certificate helper is made per call, so each balance looks up its
                // certificate again.
                CLS_CertificadoBAL _brlCert = new CLS_CertificadoBAL();
                // The certificate is chosen by today's date, not by the balance's Mes or Ano, so
                // an older period is sealed with the certificate active today.
                CLS_CertificadoInfo _cert = _brlCert.GetCertificadoActivo(DateTime.Today);
                // Created even when no certificate is found; it is used only inside the branch
                // below.
                FirebirdCryptography _crypt = new FirebirdCryptography();
                // When no certificate is active the method does not fail, and the balance is
                // written unsealed.
                if (_cert != null)
                {
                    // The key length is set before the expiry read and the sealing call that use
                    // the same crypto object.
                    _crypt.PrivateKeySize = _cert.PrivateKeyLength;
                    //This is to set Certificate
                    _cert.ResultKeyFile = _brlCert.RestoreCertificadoFileFromDb(_cert);
                    // The expiry date comes from the restored key file, so the restore must run
                    // first.
                    DateTime _dteExpiry = _crypt.GetDateOfExpiry(_cert.ResultKeyFile);
                    // A certificate whose expiry is today is already rejected.
                    if (DateTime.Today >= _dteExpiry)
                    {
                        // Like the catalog, this throw is rethrown by the catch below, so an
                        // expired certificate produces no file at all.
                        throw new Exception("Certificado Expiro");
                    }
                    else
                    {
                        // Only an unexpired certificate reaches this point. That guarantees _cert
                        // is non-null in the block below.
                        _signed = true;
                    }
                }
                //Verificar que no haya problema con los certificados
                if (_signed)
                {
                    // The serial number goes into the XML but not into the chain, because
                    // GeneraCadenaBalanza does not read noCertificado.
                    Balanza.noCertificado = _cert.SerialNumber;
                    // The certificate data is likewise written only as an attribute, after Sello.
                    Balanza.Certificado = _cert.Data;
                    // The mandatory check runs before cleaning, so a value made only of blanks or
                    // pipes can still end up empty.
                    VerificarCamposMandatoriosBalanza(Balanza);
                    // Cleaning must come before the chain so no '|' inside a value splits a field.
                    Balanza = VerificaCaracteresEspecialesBalanza(Balanza);
                    // The chain is stored on the entity so that it can be read after the call. The
                    // XML writer does not write it as an attribute.
                    Balanza.CadenaOriginal = GeneraCadenaBalanza(Balanza);
                    //Obtener el Sello
                    Balanza.Sello = _crypt.EncryptDataSHA1(Balanza.CadenaOriginal, _cert.ResultKeyFile);
                }
            }
            catch (Exception ex)
            {
                // Rethrows failures from the lookup, expiry, checking or sealing, so
                // GeneraXMLBalanza is not reached.
                throw ex;
            }
            // Runs whether or not the balance was signed. Without a certificate, Sello is left
            // out.
            return GeneraXMLBalanza(Balanza);
        }

        /// <summary>
        /// Writes the trial balance XML in UTF-8 with no byte order mark. Attribute order follows
        /// GeneraCadenaBalanza.
        /// </summary>
        public byte[] GeneraXMLBalanza(CLS_BalanzaEntity Balanza)
        {
            byte[] _buffer = null;
            try
            {
                MemoryStream m = new MemoryStream();
                XmlTextWriter w = new XmlTextWriter(m, new UTF8Encoding(false));
                //UTF8 y sin BOM

                w.WriteStartDocument();
                w.Formatting = Formatting.Indented;

                // The root uses the BCE prefix, which is bound by the xmlns:BCE attribute written
                // next. The two texts must agree.
                w.WriteStartElement("BCE:Balanza");
                w.WriteStartAttribute("xmlns:BCE");
                w.WriteString(@"http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/BalanzaComprobacion");
                w.WriteEndAttribute();
                w.WriteStartAttribute("xmlns:xsi");
                w.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                w.WriteEndAttribute();
                // Trim removes the leading space. What remains is the namespace URI and the schema
                // file separated by one space.
                String _xsi = @" http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/BalanzaComprobacion http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/BalanzaComprobacion/BalanzaComprobacion_1_3.xsd";
                w.WriteStartAttribute("xsi:schemaLocation");
                w.WriteString(_xsi.Trim());
                w.WriteEndAttribute();

                if (!String.IsNullOrEmpty(Balanza.Version))
                {
                    w.WriteStartAttribute("Version");
                    // Version leads both the attributes and the chain for the balance, in the same
                    // way as for the catalog.
                    w.WriteString(Balanza.Version);
                    w.WriteEndAttribute();
                }

                if (!String.IsNullOrEmpty(Balanza.RFC))
                {
                    w.WriteStartAttribute("RFC");
                    // RFC is second. It was cleaned in place before this writer runs, when a
                    // certificate was present.
                    w.WriteString(Balanza.RFC);
                    w.WriteEndAttribute();
                }

                if (!String.IsNullOrEmpty(Balanza.Mes))
                {
                    w.WriteStartAttribute("Mes");
                    // Mes is a string, so WriteValue writes it as plain text, exactly as the chain
                    // adds it.
                    w.WriteValue(Balanza.Mes);
                    w.WriteEndAttribute();
                }

                if (!String.IsNullOrEmpty(Balanza.Ano.ToString()))
                {
                    w.WriteStartAttribute("Anio");
                    // As in the catalog, the attribute is named Anio while the property is Ano.
                    w.WriteValue(Balanza.Ano);
                    w.WriteEndAttribute();
                }

                if (!String.IsNullOrEmpty(Balanza.TipoEnvio))
                {
                    w.WriteStartAttribute("TipoEnvio");
                    // TipoEnvio is written whatever its value is. Only a value equal to "C" also
                    // brings in FechaModBal below.
                    w.WriteValue(Balanza.TipoEnvio);
                    w.WriteEndAttribute();
                }

                // FechaModBal is written only when TipoEnvio is "C", compared without regard to
                // case, so "c" also counts.
                if (String.Compare(Balanza.TipoEnvio, "C", true) == 0)
                {
                    // A date on or before 1900-01-01 is treated as not set and left out. The chain
                    // uses the same test, so the two stay in line.
                    if (!String.IsNullOrEmpty(Balanza.FechaModBal.ToString()) && Balanza.FechaModBal > new DateTime(1900, 1, 1))
                    {
                        // Placed after TipoEnvio and before Sello, so this attribute's position
                        // matches FechaModBal's position in the chain.
                        w.WriteStartAttribute("FechaModBal");
                        // Written as yyyy-MM-dd text, the same string that goes into the chain.
                        w.WriteValue(Balanza.FechaModBal.ToString("yyyy-MM-dd"));
                        w.WriteEndAttribute();
                    }
                }

                if (!String.IsNullOrEmpty(Balanza.Sello))
                {
                    w.WriteStartAttribute("Sello");
                    // The seal covers the values from Version through the last SaldoFin, and it is
                    // written before the certificate attributes.
                    w.WriteValue(Balanza.Sello);
                    w.WriteEndAttribute();
                }

                if (!String.IsNullOrEmpty(Balanza.noCertificado))
                {
                    w.WriteStartAttribute("noCertificado");
                    // Holds the serial number set when the balance was sealed. If nothing was
                    // sealed, it holds whatever the caller set, or nothing at all.
                    w.WriteValue(Balanza.noCertificado);
                    w.WriteEndAttribute();
                }

                if (!String.IsNullOrEmpty(Balanza.Certificado))
                {
                    w.WriteStartAttribute("Certificado");
                    // Carries the certificate data. It is written only when non-empty, like every
                    // other header attribute.
                    w.WriteValue(Balanza.Certificado);
                    w.WriteEndAttribute();
                }

                // One Ctas element per account. Its four amounts go through WriteValue and are
                // written in XML numeric form.
                if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                {
                    foreach (CLS_BCECuentasEntity _bce in Balanza.BCECtas)
                    {
                        // Each account becomes a BCE:Ctas element with only attributes. The
                        // elements are siblings in list order, matching the account groups in the
                        // chain.
                        w.WriteStartElement("BCE:Ctas");

                        if (!String.IsNullOrEmpty(_bce.NumCta))
                        {
                            w.WriteStartAttribute("NumCta");
                            // NumCta is the only account field that is cleaned, so it is the only
                            // one whose text may have been changed before it is written.
                            w.WriteString(_bce.NumCta);
                            w.WriteEndAttribute();
                        }

                        if (!String.IsNullOrEmpty(_bce.SaldoIni.ToString()))
                        {
                            w.WriteStartAttribute("SaldoIni");
                            // WriteValue formats the number for XML, while the chain uses
                            // ToString(). The two strings can differ for the same amount,
                            // depending on the number type and the culture.
                            w.WriteValue(_bce.SaldoIni);
                            w.WriteEndAttribute();
                        }

                        if (!String.IsNullOrEmpty(_bce.Debe.ToString()))
                        {
                            w.WriteStartAttribute("Debe");
                            // Debe follows SaldoIni and is written in XML numeric form, while the
                            // chain uses the ToString() text of the same value.
                            w.WriteValue(_bce.Debe);
                            w.WriteEndAttribute();
                        }

                        if (!String.IsNullOrEmpty(_bce.Haber.ToString()))
                        {
                            w.WriteStartAttribute("Haber");
                            // Haber is third of the four amounts, in the same place as in the
                            // chain.
                            w.WriteValue(_bce.Haber);
                            w.WriteEndAttribute();
                        }

                        if (!String.IsNullOrEmpty(_bce.SaldoFin.ToString()))
                        {
                            w.WriteStartAttribute("SaldoFin");
                            // SaldoFin closes the account. Its chain counterpart is the last value
                            // of each account group.
                            w.WriteValue(_bce.SaldoFin);
                            w.WriteEndAttribute();
                        }

                        // Closes this account before the next one opens, so accounts do not nest.
                        w.WriteEndElement();
                    }
                }
                // Closes the BCE:Balanza root after the header attributes and every account.
                w.WriteEndElement();

                // Closing the writer flushes the remaining output into the memory stream before
                // the bytes are read.
                w.Close();

                // Copies the finished document. Without a byte order mark, the first bytes are the
                // XML declaration.
                _buffer = m.ToArray();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Returns the whole document on success. Failures have already been rethrown above.
            return _buffer;
        }

        /// <summary>
        /// Cleans only the header text fields and each NumCta, in place. The amounts are numbers
        /// and need no cleaning.
        /// </summary>
        public CLS_BalanzaEntity VerificaCaracteresEspecialesBalanza(CLS_BalanzaEntity Balanza)
        {
            if (Balanza != null)
            {
                // The header strings are passed without a guard, because
                // EliminaCaracteresEspeciales returns null and empty input unchanged.
                Balanza.Version = EliminaCaracteresEspeciales(Balanza.Version);
                // The serial number is cleaned even though it never enters the chain, so the
                // written attribute is the cleaned form.
                Balanza.noCertificado = EliminaCaracteresEspeciales(Balanza.noCertificado);
                // Certificate data loses any line breaks here, in the same way as in the catalog.
                Balanza.Certificado = EliminaCaracteresEspeciales(Balanza.Certificado);
                // RFC is cleaned. Mes and TipoEnvio are not cleaned in this method, so the XML
                // gets them as they were set.
                Balanza.RFC = EliminaCaracteresEspeciales(Balanza.RFC);

                // Only NumCta is cleaned inside the accounts. The four amounts are numbers and
                // have no text to clean.
                if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                {
                    foreach (CLS_BCECuentasEntity _bce in Balanza.BCECtas)
                    {
                        if (!String.IsNullOrEmpty(_bce.NumCta))
                        {
                            // A NumCta such as "1|2" becomes "12", so the value that reaches the
                            // chain has no inner separator.
                            _bce.NumCta = EliminaCaracteresEspeciales(_bce.NumCta);
                        }
                    }
                }
            }
            // Returns the same instance after changing it in place. A null input returns null.
            return Balanza;
        }

        /// <summary>
        /// Original chain of the trial balance: header values, FechaModBal when it applies, then
        /// each account's NumCta, SaldoIni, Debe, Haber and SaldoFin, joined by '|' and wrapped in
        /// '||'.
        /// </summary>
        public string GeneraCadenaBalanza(CLS_BalanzaEntity Balanza)
        {
            // Stays empty unless the join below runs. On failure the exception is rethrown and
            // this value is never returned.
            string _chain = "";
            try
            {
                // Resets the shared list so the chain starts empty.
                _fields = new List<string>();

                //Datos del Nodo
                if (!String.IsNullOrEmpty(Balanza.Version))
                {
                    // Version is first in the chain, in the same position as the first data
                    // attribute of GeneraXMLBalanza.
                    AddToList(Balanza.Version);
                }

                if (!String.IsNullOrEmpty(Balanza.RFC))
                {
                    // RFC is second, matching the attribute order.
                    AddToList(Balanza.RFC);
                }

                if (!String.IsNullOrEmpty(Balanza.Mes))
                {
                    // Mes is third. AddToList trims it for the chain.
                    AddToList(Balanza.Mes);
                }

                if (!String.IsNullOrEmpty(Balanza.Ano.ToString()))
                {
                    // Ano's text is fourth in the chain and corresponds to the Anio attribute.
                    AddToList(Balanza.Ano.ToString());
                }

                if (!String.IsNullOrEmpty(Balanza.TipoEnvio))
                {
                    // TipoEnvio comes after Ano and before FechaModBal, the same order in which
                    // the attributes are written.
                    AddToList(Balanza.TipoEnvio);
                }

                // Uses the same TipoEnvio and 1900-01-01 test as the XML writer. If one changes,
                // the other must change too, or the sealed chain will not match the file.
                if (String.Compare(Balanza.TipoEnvio, "C", true) == 0)
                {
                    if (!String.IsNullOrEmpty(Balanza.FechaModBal.ToString()) && Balanza.FechaModBal > new DateTime(1900, 1, 1))
                    {
                        // The date is added in the yyyy-MM-dd pattern. The XML writer formats it
                        // the same way, so the sealed text and the attribute hold identical
                        // characters.
                        AddToList(Balanza.FechaModBal.ToString("yyyy-MM-dd"));
                    }
                }

                if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                {
                    foreach (CLS_BCECuentasEntity _bce in Balanza.BCECtas)
                    {
                        if (!String.IsNullOrEmpty(_bce.NumCta))
                        {
                            // Each account group starts with NumCta. An account without one
                            // contributes only its four amounts.
                            AddToList(_bce.NumCta);
                        }

                        if (!String.IsNullOrEmpty(_bce.SaldoIni.ToString()))
                        {
                            // The amounts use ToString() with the current culture, with no fixed
                            // decimals. A value of 1500 gives "1500", not "1500.00".
                            AddToList(_bce.SaldoIni.ToString());
                        }

                        if (!String.IsNullOrEmpty(_bce.Debe.ToString()))
                        {
                            // Debe follows SaldoIni in each account group.
                            AddToList(_bce.Debe.ToString());
                        }

                        if (!String.IsNullOrEmpty(_bce.Haber.ToString()))
                        {
                            // Haber is third in each account group.
                            AddToList(_bce.Haber.ToString());
                        }

                        if (!String.IsNullOrEmpty(_bce.SaldoFin.ToString()))
                        {
                            // SaldoFin ends each account group. No marker separates one account
                            // from the next.
                            AddToList(_bce.SaldoFin.ToString());
                        }
                    }
                }

                // Regresa Cadena Original
                _chain = "||" + string.Join("|", _fields.ToArray()) + "||";
            }
            catch (Exception ex)
            {
                // Passes on any exception, for example a null Balanza, which fails at the first
                // property read.
                throw ex;
            }
            // Example: the header 1.3, X and 05, the Ano text, TipoEnvio "N", and one account
            // NumCta 1 with amounts whose text is 100, 20, 30 and 90 give "||1.3|X|05|" then the
            // Ano text, then "|N|1|100|20|30|90||". FechaModBal is left out because the type is
            // not "C".
            return _chain;
        }

        /// <summary>
        /// Collects every missing field of the balance and throws once with all of them.
        /// </summary>
        public void VerificarCamposMandatoriosBalanza(CLS_BalanzaEntity Balanza)
        {
            try
            {
                // Gathers every missing name so that one exception can report them all.
                List<string> _obligatory = new List<string>();

                // A null balance is reported as "Balanza" and skips every other test.
                if (Balanza != null)
                {
                    if (Balanza.Version == String.Empty)
                    {
                        // Only an exactly empty Version counts as missing here. A Version made
                        // only of spaces passes.
                        _obligatory.Add("Version");
                    }

                    if (Balanza.Mes == String.Empty)
                    {
                        // An empty Mes is reported as "Mes".
                        _obligatory.Add("Mes");
                    }

                    if (Balanza.Ano.ToString() == String.Empty)
                    {
                        // As in the catalog check, the message uses "Año" for the year.
                        _obligatory.Add("Año");
                    }

                    if (Balanza.TipoEnvio == string.Empty)
                    {
                        // TipoEnvio is required for every balance, whatever its kind.
                        _obligatory.Add("TipoEnvio");
                    }

                    // The FechaModBal requirement applies only to TipoEnvio "C", compared without
                    // regard to case.
                    if (String.Compare(Balanza.TipoEnvio, "C", true) == 0)
                    {
                        if (String.IsNullOrEmpty(Balanza.FechaModBal.ToString()))
                        {
                            // This test does not apply the 1900-01-01 limit used by the writer and
                            // the chain. A date that passes here can still be left out of both of
                            // them.
                            _obligatory.Add("FechaModBal");
                        }
                    }

                    if (Balanza.RFC == String.Empty)
                    {
                        // RFC is tested after the TipoEnvio and FechaModBal tests, so it is listed
                        // after them in the message.
                        _obligatory.Add("RFC");
                    }

                    // A null or empty account list is reported as "BCECtas".
                    if (Balanza.BCECtas != null && Balanza.BCECtas.Count > 0)
                    {
                        // Accounts are checked in order until one without NumCta is found.
                        foreach (CLS_BCECuentasEntity _bce in Balanza.BCECtas)
                        {
                            // Stops at the first account without NumCta, because later messages
                            // name accounts by that value.
                            if (_bce.NumCta == string.Empty)
                            {
                                // Only one such message is added, however many accounts lack
                                // NumCta, because of the break below.
                                _obligatory.Add("Dentro de BCECtas existen algunos sin NumCta");
                                break;
                            }
                            else
                            {
                                // The messages name the account by NumCta. For example, a missing
                                // Debe on account "1" adds "Debe de la cuenta 1".
                                if (_bce.SaldoIni.ToString() == string.Empty) _obligatory.Add("SaldoIni de la cuenta " + _bce.NumCta);
                                if (_bce.Debe.ToString() == string.Empty) _obligatory.Add("Debe de la cuenta " + _bce.NumCta);
                                if (_bce.Haber.ToString() == string.Empty) _obligatory.Add("Haber de la cuenta " + _bce.NumCta);
                                if (_bce.SaldoFin.ToString() == string.Empty) _obligatory.Add("SaldoFin de la cuenta " + _bce.NumCta);
                            }
                        }
                    }
                    else
                    {
                        // Having no accounts, or a null account list, adds "BCECtas" instead of
                        // any account message.
                        _obligatory.Add("BCECtas");
                    }
                }
                else
                {
                    _obligatory.Add("Balanza");
                }

                if (_obligatory.Count > 0)
                {
                    // Names follow the test order. For example, an empty TipoEnvio and an empty
                    // RFC give "…para la balanza: TipoEnvio, RFC".
                    throw new Exception("Faltan Campos mandatorios para la balanza: " + String.Join(", ", _obligatory.ToArray()));
                }
            }
            catch (Exception ex)
            {
                // Rethrows, so the caller sees the combined message. A normal return means every
                // test passed.
                throw ex;
            }
        }

        /// <summary>
        /// Same flow as the catalog and the balance, applied to journal entries.
        /// </summary>
        public byte[] GeneraContabilidadElectronicaPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            // Stays false when no certificate is active, and the journal entries are then written
            // without Sello.
            bool _signed = false;
            try
            {
                // A new certificate helper is made per call, and nothing is cached here between
                // calls.
                CLS_CertificadoBAL _brlCert = new CLS_CertificadoBAL();
                // As with the balance, the certificate is chosen by today's date, not by the Mes
                // and Anio of the entries.
                CLS_CertificadoInfo _cert = _brlCert.GetCertificadoActivo(DateTime.Today);
                // Used only inside the certificate branch, to read the expiry and to seal the
                // chain.
                FirebirdCryptography _crypt = new FirebirdCryptography();
                // Without an active certificate, the entries are written unsigned and no exception
                // is raised.
                if (_cert != null)
                {
                    // The key length must be in place on this object before it reads the expiry or
                    // seals the chain.
                    _crypt.PrivateKeySize = _cert.PrivateKeyLength;
                    //This is to set Certificate
                    _cert.ResultKeyFile = _brlCert.RestoreCertificadoFileFromDb(_cert);
                    // The expiry date is read from the restored file, so the restore must come
                    // first.
                    DateTime _dteExpiry = _crypt.GetDateOfExpiry(_cert.ResultKeyFile);
                    // Expiry on today's date counts as expired.
                    if (DateTime.Today >= _dteExpiry)
                    {
                        // Rethrown below, so an expired certificate stops the call before anything
                        // is written.
                        throw new Exception("Certificado Expiro");
                    }
                    else
                    {
                        // Reached only with a non-null, unexpired certificate, which the block
                        // below depends on.
                        _signed = true;
                    }
                }
                //Verificar que no haya problema con los certificados
                if (_signed)
                {
                    // The serial number is written as an attribute but is not read by
                    // GeneraCadenaPolizas, so it stays out of the sealed chain.
                    Polizas.noCertificado = _cert.SerialNumber;
                    // The certificate data is also written only as an attribute.
                    Polizas.Certificado = _cert.Data;
                    // Polizas is the only check that uses IsNullOrEmpty, so here a null field also
                    // counts as missing.
                    VerificarCamposMandatoriosPolizas(Polizas);
                    // Cleaning runs before the chain so no '|' inside a value splits a field.
                    Polizas = VerificaCaracteresEspecialesPolizas(Polizas);
                    // The chain is stored on the entity. The XML writer does not emit it.
                    Polizas.CadenaOriginal = GeneraCadenaPolizas(Polizas);
                    //Obtener el Sello
                    Polizas.Sello = _crypt.EncryptDataSHA1(Polizas.CadenaOriginal, _cert.ResultKeyFile);
                }
            }
            catch (Exception ex)
            {
                // Any failure stops the call here, so GeneraXMLPolizas runs only when everything
                // above succeeded.
                throw ex;
            }
            // Runs whether or not the file was signed.
            return GeneraXMLPolizas(Polizas);
        }

        /// <summary>
        /// Writes the journal entries XML. Poliza, Transaccion and each receipt or payment child
        /// are nested, and each element is closed inside its own loop.
        /// </summary>
        public byte[] GeneraXMLPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            byte[] _buffer = null;
            try
            {
                MemoryStream m = new MemoryStream();
                XmlTextWriter w = new XmlTextWriter(m, new UTF8Encoding(false));
                //UTF8 y sin BOM

                w.WriteStartDocument();
                w.Formatting = Formatting.Indented;

                // The PLZ prefix on every element is literal text, bound by the xmlns:PLZ
                // attribute written next.
                w.WriteStartElement("PLZ:Polizas");
                w.WriteStartAttribute("xmlns:PLZ");
                w.WriteString(@"http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/PolizasPeriodo");
                w.WriteEndAttribute();
                w.WriteStartAttribute("xmlns:xsi");
                w.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                w.WriteEndAttribute();
                // Uses the same pair form as the other writers. The leading blank is removed when
                // Trim runs two lines below.
                String _xsi = @" http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/PolizasPeriodo http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/PolizasPeriodo/PolizasPeriodo_1_3.xsd";
                w.WriteStartAttribute("xsi:schemaLocation");
                w.WriteString(_xsi.Trim());
                w.WriteEndAttribute();

                // With a null Polizas only the root element and its namespace attributes are
                // written.
                if (Polizas != null)
                {
                    if (!String.IsNullOrEmpty(Polizas.Version))
                    {
                        w.WriteStartAttribute("Version");
                        // Values are trimmed here and in GeneraCadenaPolizas, so the XML and the
                        // chain carry the same text.
                        w.WriteString(Polizas.Version.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(Polizas.RFC))
                    {
                        w.WriteStartAttribute("RFC");
                        // RFC is trimmed here. In the chain, AddToList trims the same value, so
                        // both carry the same text.
                        w.WriteString(Polizas.RFC.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(Polizas.Mes))
                    {
                        w.WriteStartAttribute("Mes");
                        // Mes is written as a trimmed string. Unlike the catalog and balance
                        // methods, Mes is cleaned for the journal entries before this point.
                        w.WriteString(Polizas.Mes.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(Polizas.Anio.ToString()))
                    {
                        w.WriteStartAttribute("Anio");
                        // Anio is converted to text and trimmed, which is the same text the chain
                        // adds in fourth position.
                        w.WriteString(Polizas.Anio.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(Polizas.TipoSolicitud))
                    {
                        w.WriteStartAttribute("TipoSolicitud");
                        // TipoSolicitud is the only one of these three request fields that the
                        // mandatory check requires.
                        w.WriteString(Polizas.TipoSolicitud.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(Polizas.NumOrden))
                    {
                        w.WriteStartAttribute("NumOrden");
                        // NumOrden is optional. When it is empty it is absent both here and in the
                        // chain.
                        w.WriteString(Polizas.NumOrden.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(Polizas.NumTramite))
                    {
                        w.WriteStartAttribute("NumTramite");
                        // NumTramite is the last header value in the chain, just before the first
                        // Poliza's values.
                        w.WriteString(Polizas.NumTramite.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(Polizas.Sello))
                    {
                        w.WriteStartAttribute("Sello");
                        // Sello is written with WriteValue and without Trim, unlike the header
                        // values above it.
                        w.WriteValue(Polizas.Sello);
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(Polizas.noCertificado))
                    {
                        w.WriteStartAttribute("noCertificado");
                        // The serial number from the certificate is written as it was after
                        // cleaning.
                        w.WriteValue(Polizas.noCertificado);
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(Polizas.Certificado))
                    {
                        w.WriteStartAttribute("Certificado");
                        // The certificate data is the last root attribute before the Poliza
                        // children.
                        w.WriteValue(Polizas.Certificado);
                        w.WriteEndAttribute();
                    }

                    // For each Poliza, the attributes come first and then its Transaccion
                    // children. Attributes must be written before any child element opens.
                    if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                    {
                        foreach (CLS_PLZ_PolizaEntity _poliza in Polizas.Poliza)
                        {
                            // Each Poliza element sits directly under the root, and each one holds
                            // its own transactions.
                            w.WriteStartElement("PLZ:Poliza");
                            if (!String.IsNullOrEmpty(_poliza.NumUnidenPol))
                            {
                                // The property is NumUnidenPol, but the attribute name written is
                                // NumUnIdenPol, with a capital I.
                                w.WriteStartAttribute("NumUnIdenPol");
                                w.WriteString(_poliza.NumUnidenPol.ToString().Trim());
                                w.WriteEndAttribute();
                            }

                            if (!String.IsNullOrEmpty(_poliza.Fecha.ToString()))
                            {
                                w.WriteStartAttribute("Fecha");
                                // Dates are written as yyyy-MM-dd. The chain uses the same format.
                                w.WriteString(_poliza.Fecha.ToString("yyyy-MM-dd").Trim());
                                w.WriteEndAttribute();
                            }

                            if (!String.IsNullOrEmpty(_poliza.Concepto))
                            {
                                w.WriteStartAttribute("Concepto");
                                // Concepto comes after Fecha, as in the chain. It was cleaned
                                // earlier, so it has no line breaks.
                                w.WriteString(_poliza.Concepto.ToString().Trim());
                                w.WriteEndAttribute();
                            }

                            if (_poliza.Transaccion != null && _poliza.Transaccion.Count > 0)
                            {
                                // Transactions are written in list order inside their Poliza,
                                // matching the order of their chain values.
                                foreach (CLS_PLZ_Transaccion _transaccion in _poliza.Transaccion)
                                {
                                    // Transaccion carries DesCta in the XML, but the chain does
                                    // not include DesCta.
                                    w.WriteStartElement("PLZ:Transaccion");
                                    if (!String.IsNullOrEmpty(_transaccion.NumCta))
                                    {
                                        w.WriteStartAttribute("NumCta");
                                        // NumCta leads each transaction, both here and in the
                                        // chain.
                                        w.WriteString(_transaccion.NumCta.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_transaccion.DesCta))
                                    {
                                        w.WriteStartAttribute("DesCta");
                                        // DesCta is written here and required by the mandatory
                                        // check, yet it is absent from the chain.
                                        w.WriteString(_transaccion.DesCta.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_transaccion.Concepto))
                                    {
                                        w.WriteStartAttribute("Concepto");
                                        // The transaction's Concepto comes after DesCta here,
                                        // while in the chain it comes directly after NumCta.
                                        w.WriteString(_transaccion.Concepto.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_transaccion.Debe.ToString()))
                                    {
                                        w.WriteStartAttribute("Debe");
                                        // "F2" always gives two decimals, so 1234.5 becomes
                                        // "1234.50". The chain uses "F2" too, so the signed text
                                        // matches.
                                        w.WriteString(_transaccion.Debe.ToString("F2").Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_transaccion.Haber.ToString()))
                                    {
                                        w.WriteStartAttribute("Haber");
                                        // Haber uses "F2" like Debe. A zero amount becomes "0.00",
                                        // which is non-empty, so it is still written.
                                        w.WriteString(_transaccion.Haber.ToString("F2").Trim());
                                        w.WriteEndAttribute();
                                    }

                                    // Each receipt list is written only when it has entries. The
                                    // lists appear in a fixed order: CompNal, CompNalOtr, CompExt,
                                    // Cheque, Transferencia, OtrMetodoPago.
                                    if (_transaccion.CompNal != null && _transaccion.CompNal.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompNal _compnal in _transaccion.CompNal)
                                        {
                                            // CompNal elements sit inside their Transaccion, after
                                            // the transaction's attributes.
                                            w.WriteStartElement("PLZ:CompNal");
                                            if (!String.IsNullOrEmpty(_compnal.UUID_CFDI))
                                            {
                                                w.WriteStartAttribute("UUID_CFDI");
                                                // UUID_CFDI is the only CompNal value that the chain
                                                // includes. The other CompNal attributes are written
                                                // but not sealed.
                                                w.WriteString(_compnal.UUID_CFDI.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_compnal.RFC))
                                            {
                                                w.WriteStartAttribute("RFC");
                                                // RFC is written here. The mandatory check requires
                                                // it only when UUID_CFDI is present.
                                                w.WriteString(_compnal.RFC.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_compnal.MontoTotal.ToString().Trim()))
                                            {
                                                w.WriteStartAttribute("MontoTotal");
                                                // MontoTotal uses "F2", while TipCamb below uses the
                                                // default ToString(), so an exchange rate keeps
                                                // whatever decimals its value has.
                                                w.WriteString(_compnal.MontoTotal.ToString("F2").Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_compnal.Moneda))
                                            {
                                                w.WriteStartAttribute("Moneda");
                                                // Moneda is written when non-empty. The mandatory
                                                // check never requires it.
                                                w.WriteString(_compnal.Moneda.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_compnal.TipCambio.ToString().Trim()))
                                            {
                                                // The property is TipCambio, but the attribute name
                                                // written is TipCamb.
                                                w.WriteStartAttribute("TipCamb");
                                                w.WriteString(_compnal.TipCambio.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            // Closes this CompNal so that the next receipt is a
                                            // sibling, not a child.
                                            w.WriteEndElement();
                                        }
                                    }

                                    if (_transaccion.CompNalOtr != null && _transaccion.CompNalOtr.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompNalOtr _compnalotr in _transaccion.CompNalOtr)
                                        {
                                            // CompNalOtr elements follow all the CompNal elements
                                            // of the same transaction.
                                            w.WriteStartElement("PLZ:CompNalOtr");
                                            if (!String.IsNullOrEmpty(_compnalotr.CFD_CBB_Serie))
                                            {
                                                w.WriteStartAttribute("CFD_CBB_Serie");
                                                // The series is included in the chain, but the
                                                // mandatory check does not require it.
                                                w.WriteString(_compnalotr.CFD_CBB_Serie.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_compnalotr.CFD_CBB_NumFol))
                                            {
                                                w.WriteStartAttribute("CFD_CBB_NumFol");
                                                // The folio number identifies this receipt in the
                                                // mandatory messages and is also part of the chain.
                                                w.WriteString(_compnalotr.CFD_CBB_NumFol.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_compnalotr.RFC))
                                            {
                                                w.WriteStartAttribute("RFC");
                                                w.WriteString(_compnalotr.RFC.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_compnalotr.MontoTotal.ToString().Trim()))
                                            {
                                                w.WriteStartAttribute("MontoTotal");
                                                // MontoTotal uses "F2" here too, but it is not part
                                                // of the chain for CompNalOtr.
                                                w.WriteString(_compnalotr.MontoTotal.ToString("F2").Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_compnalotr.Moneda))
                                            {
                                                w.WriteStartAttribute("Moneda");
                                                w.WriteString(_compnalotr.Moneda.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_compnalotr.TipCamb.ToString().Trim()))
                                            {
                                                w.WriteStartAttribute("TipCamb");
                                                // Here the property is already named TipCamb, so the
                                                // property name and the attribute name match, unlike
                                                // in CompNal.
                                                w.WriteString(_compnalotr.TipCamb.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            w.WriteEndElement();
                                        }
                                    }

                                    if (_transaccion.CompExt != null && _transaccion.CompExt.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompExt _compext in _transaccion.CompExt)
                                        {
                                            // CompExt elements come after CompNalOtr within the
                                            // transaction.
                                            w.WriteStartElement("PLZ:CompExt");
                                            if (!String.IsNullOrEmpty(_compext.NumFactExt))
                                            {
                                                w.WriteStartAttribute("NumFactExt");
                                                // NumFactExt is the only CompExt value in the chain.
                                                w.WriteString(_compext.NumFactExt.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_compext.TaxID))
                                            {
                                                w.WriteStartAttribute("TaxID");
                                                // TaxID is written when present. The mandatory check
                                                // never requires it.
                                                w.WriteString(_compext.TaxID.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_compext.MontoTotal.ToString().Trim()))
                                            {
                                                w.WriteStartAttribute("MontoTotal");
                                                // MontoTotal uses "F2", the same as in CompNal and
                                                // CompNalOtr.
                                                w.WriteString(_compext.MontoTotal.ToString("F2").Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_compext.Moneda))
                                            {
                                                w.WriteStartAttribute("Moneda");
                                                w.WriteString(_compext.Moneda.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_compext.TipCamb.ToString().Trim()))
                                            {
                                                w.WriteStartAttribute("TipCamb");
                                                // TipCamb is written with the default ToString(),
                                                // without a fixed number of decimals.
                                                w.WriteString(_compext.TipCamb.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            w.WriteEndElement();
                                        }
                                    }

                                    if (_transaccion.Cheque != null && _transaccion.Cheque.Count > 0)
                                    {
                                        foreach (CLS_PLZ_Cheque _cheque in _transaccion.Cheque)
                                        {
                                            // Cheque elements follow the receipts. Every Cheque
                                            // field written here also enters the chain, in the
                                            // same order.
                                            w.WriteStartElement("PLZ:Cheque");
                                            if (!String.IsNullOrEmpty(_cheque.Num))
                                            {
                                                w.WriteStartAttribute("Num");
                                                // Num identifies the cheque in the mandatory
                                                // messages and opens its group of chain values.
                                                w.WriteString(_cheque.Num.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.BanEmisNal))
                                            {
                                                w.WriteStartAttribute("BanEmisNal");
                                                // A national issuing bank. The mandatory check
                                                // requires it, while BanEmisExt below is optional.
                                                w.WriteString(_cheque.BanEmisNal.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.BanEmisExt))
                                            {
                                                w.WriteStartAttribute("BanEmisExt");
                                                // A foreign issuing bank, which is optional. It is
                                                // written and added to the chain only when
                                                // non-empty.
                                                w.WriteString(_cheque.BanEmisExt.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.CtaOri))
                                            {
                                                w.WriteStartAttribute("CtaOri");
                                                // The origin account is required by the mandatory
                                                // check whenever Num is present.
                                                w.WriteString(_cheque.CtaOri.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.Fecha.ToString().Trim()))
                                            {
                                                w.WriteStartAttribute("Fecha");
                                                // The cheque date uses the same yyyy-MM-dd pattern
                                                // as in the chain.
                                                w.WriteString(_cheque.Fecha.ToString("yyyy-MM-dd").Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.Benef))
                                            {
                                                w.WriteStartAttribute("Benef");
                                                // Benef is free text and was cleaned earlier, so
                                                // inner line breaks became single spaces.
                                                w.WriteString(_cheque.Benef.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.RFC))
                                            {
                                                w.WriteStartAttribute("RFC");
                                                w.WriteString(_cheque.RFC.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.Monto.ToString().Trim()))
                                            {
                                                w.WriteStartAttribute("Monto");
                                                // The attribute is named Monto here, not MontoTotal.
                                                // It is formatted with "F2", and the chain adds the
                                                // same text.
                                                w.WriteString(_cheque.Monto.ToString("F2").Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.Moneda))
                                            {
                                                w.WriteStartAttribute("Moneda");
                                                w.WriteString(_cheque.Moneda.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.TipCamb.ToString().Trim()))
                                            {
                                                w.WriteStartAttribute("TipCamb");
                                                // TipCamb ends the cheque's attributes and also its
                                                // chain values.
                                                w.WriteString(_cheque.TipCamb.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            w.WriteEndElement();
                                        }
                                    }

                                    if (_transaccion.Transferencia != null && _transaccion.Transferencia.Count > 0)
                                    {
                                        foreach (CLS_PLZ_Transferencia _transferencia in _transaccion.Transferencia)
                                        {
                                            // Transferencia elements follow the cheques within the
                                            // same transaction.
                                            w.WriteStartElement("PLZ:Transferencia");
                                            if (!String.IsNullOrEmpty(_transferencia.CtaOri))
                                            {
                                                // CtaOri is optional for transfers, unlike for
                                                // cheques. It is written only when present.
                                                w.WriteStartAttribute("CtaOri");
                                                w.WriteString(_transferencia.CtaOri.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.BancoOriNal))
                                            {
                                                w.WriteStartAttribute("BancoOriNal");
                                                // The national origin bank is required by the
                                                // mandatory check for every transfer.
                                                w.WriteString(_transferencia.BancoOriNal.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.BancoOriExt))
                                            {
                                                w.WriteStartAttribute("BancoOriExt");
                                                w.WriteString(_transferencia.BancoOriExt.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.CtaDest))
                                            {
                                                w.WriteStartAttribute("CtaDest");
                                                // The destination account is required, and it comes
                                                // after the origin fields both here and in the
                                                // chain.
                                                w.WriteString(_transferencia.CtaDest.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.BancoDestNal))
                                            {
                                                w.WriteStartAttribute("BancoDestNal");
                                                w.WriteString(_transferencia.BancoDestNal.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.BancoDestExt))
                                            {
                                                w.WriteStartAttribute("BancoDestExt");
                                                w.WriteString(_transferencia.BancoDestExt.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.Fecha.ToString().Trim()))
                                            {
                                                w.WriteStartAttribute("Fecha");
                                                // The transfer date uses the same pattern as the
                                                // chain.
                                                w.WriteString(_transferencia.Fecha.ToString("yyyy-MM-dd").Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.Benef))
                                            {
                                                w.WriteStartAttribute("Benef");
                                                w.WriteString(_transferencia.Benef.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.RFC))
                                            {
                                                w.WriteStartAttribute("RFC");
                                                w.WriteString(_transferencia.RFC.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.Monto.ToString().Trim()))
                                            {
                                                w.WriteStartAttribute("Monto");
                                                // Monto is formatted with "F2" here and in the
                                                // chain, so 7 becomes "7.00" in both.
                                                w.WriteString(_transferencia.Monto.ToString("F2").Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.Moneda))
                                            {
                                                w.WriteStartAttribute("Moneda");
                                                w.WriteString(_transferencia.Moneda.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.TipoCamb.ToString().Trim()))
                                            {
                                                w.WriteStartAttribute("TipCamb");
                                                // The property is named TipoCamb, but the attribute
                                                // name written is TipCamb.
                                                w.WriteString(_transferencia.TipoCamb.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            w.WriteEndElement();
                                        }
                                    }

                                    if (_transaccion.OtrMetodoPago != null && _transaccion.OtrMetodoPago.Count > 0)
                                    {
                                        foreach (CLS_PLZ_OtrMetodoPago _otrmetodopago in _transaccion.OtrMetodoPago)
                                        {
                                            // OtrMetodoPago elements are the last children of a
                                            // transaction.
                                            w.WriteStartElement("PLZ:OtrMetodoPago");
                                            if (!String.IsNullOrEmpty(_otrmetodopago.MetoPagoPol))
                                            {
                                                // The property is MetoPagoPol, but the attribute
                                                // name written is MetPagoPol.
                                                w.WriteStartAttribute("MetPagoPol");
                                                w.WriteString(_otrmetodopago.MetoPagoPol.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_otrmetodopago.Fecha.ToString().Trim()))
                                            {
                                                w.WriteStartAttribute("Fecha");
                                                // The payment date is formatted as yyyy-MM-dd, the
                                                // same as in the chain.
                                                w.WriteString(_otrmetodopago.Fecha.ToString("yyyy-MM-dd").Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_otrmetodopago.Benef))
                                            {
                                                w.WriteStartAttribute("Benef");
                                                w.WriteString(_otrmetodopago.Benef.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_otrmetodopago.RFC))
                                            {
                                                w.WriteStartAttribute("RFC");
                                                w.WriteString(_otrmetodopago.RFC.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_otrmetodopago.Monto.ToString().Trim()))
                                            {
                                                w.WriteStartAttribute("Monto");
                                                // Monto uses "F2", matching the chain value for this
                                                // payment.
                                                w.WriteString(_otrmetodopago.Monto.ToString("F2").Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_otrmetodopago.Moneda))
                                            {
                                                w.WriteStartAttribute("Moneda");
                                                w.WriteString(_otrmetodopago.Moneda.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            if (!String.IsNullOrEmpty(_otrmetodopago.TipCamb.ToString().Trim()))
                                            {
                                                w.WriteStartAttribute("TipCamb");
                                                // TipCamb is written with the default ToString(),
                                                // matching its chain text.
                                                w.WriteString(_otrmetodopago.TipCamb.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }

                                            w.WriteEndElement();
                                        }
                                    }

                                    // Closes this Transaccion after all its payment and receipt
                                    // children.
                                    w.WriteEndElement();
                                }
                            }
                            // Closes the Poliza after all its transactions.
                            w.WriteEndElement();
                        }
                    }
                }
                // Closes the root PLZ:Polizas element.
                w.WriteEndElement();

                // Closing the writer flushes all nested elements into the memory stream before the
                // bytes are copied.
                w.Close();

                // Copies the whole document. With no byte order mark, it begins with the XML
                // declaration.
                _buffer = m.ToArray();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Returns the finished document. Any failure was rethrown before this point.
            return _buffer;
        }

        /// <summary>
        /// Cleans the text fields of the entries in place, at every level. Amounts, dates and
        /// exchange rates are left as they are.
        /// </summary>
        public CLS_PLZ_PolizasEntity VerificaCaracteresEspecialesPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            // A null Polizas is returned as null.
            if (Polizas != null)
            {
                if (!String.IsNullOrEmpty(Polizas.Version))
                {
                    // Here each header field is guarded before cleaning. The catalog and balance
                    // methods pass theirs unguarded, with the same result.
                    Polizas.Version = EliminaCaracteresEspeciales(Polizas.Version);
                }

                if (!String.IsNullOrEmpty(Polizas.RFC))
                {
                    Polizas.RFC = EliminaCaracteresEspeciales(Polizas.RFC);
                }

                if (!String.IsNullOrEmpty(Polizas.Mes))
                {
                    // Mes is cleaned here, unlike in the catalog and balance methods.
                    Polizas.Mes = EliminaCaracteresEspeciales(Polizas.Mes);
                }

                if (!String.IsNullOrEmpty(Polizas.TipoSolicitud))
                {
                    Polizas.TipoSolicitud = EliminaCaracteresEspeciales(Polizas.TipoSolicitud);
                }

                if (!String.IsNullOrEmpty(Polizas.NumOrden))
                {
                    Polizas.NumOrden = EliminaCaracteresEspeciales(Polizas.NumOrden);
                }

                if (!String.IsNullOrEmpty(Polizas.NumTramite))
                {
                    Polizas.NumTramite = EliminaCaracteresEspeciales(Polizas.NumTramite);
                }

                if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                {
                    foreach (CLS_PLZ_PolizaEntity _poliza in Polizas.Poliza)
                    {
                        if (!String.IsNullOrEmpty(_poliza.NumUnidenPol))
                        {
                            // The Poliza identifier is cleaned after the mandatory check has used
                            // it, so any messages show its raw form.
                            _poliza.NumUnidenPol = EliminaCaracteresEspeciales(_poliza.NumUnidenPol);
                        }

                        if (!String.IsNullOrEmpty(_poliza.Concepto))
                        {
                            // The Poliza's Concepto is cleaned, so text spread over several lines
                            // becomes one line.
                            _poliza.Concepto = EliminaCaracteresEspeciales(_poliza.Concepto);
                        }

                        if (_poliza.Transaccion != null && _poliza.Transaccion.Count > 0)
                        {
                            foreach (CLS_PLZ_Transaccion _transaccion in _poliza.Transaccion)
                            {
                                if (!String.IsNullOrEmpty(_transaccion.NumCta))
                                {
                                    _transaccion.NumCta = EliminaCaracteresEspeciales(_transaccion.NumCta);
                                }

                                if (!String.IsNullOrEmpty(_transaccion.DesCta))
                                {
                                    // DesCta is cleaned although it never enters the chain,
                                    // because it is still written as an attribute.
                                    _transaccion.DesCta = EliminaCaracteresEspeciales(_transaccion.DesCta);
                                }

                                if (!String.IsNullOrEmpty(_transaccion.Concepto))
                                {
                                    _transaccion.Concepto = EliminaCaracteresEspeciales(_transaccion.Concepto);
                                }

                                if (_transaccion.CompNal != null && _transaccion.CompNal.Count > 0)
                                {
                                    foreach (CLS_PLZ_CompNal _compnal in _transaccion.CompNal)
                                    {
                                        if (!String.IsNullOrEmpty(_compnal.UUID_CFDI))
                                        {
                                            // UUID_CFDI is cleaned before it enters the chain. An
                                            // identifier copied with a trailing line break loses
                                            // it here.
                                            _compnal.UUID_CFDI = EliminaCaracteresEspeciales(_compnal.UUID_CFDI);
                                        }

                                        if (!String.IsNullOrEmpty(_compnal.RFC))
                                        {
                                            _compnal.RFC = EliminaCaracteresEspeciales(_compnal.RFC);
                                        }

                                        if (!String.IsNullOrEmpty(_compnal.Moneda))
                                        {
                                            // Moneda is cleaned. The amounts and TipCambio are
                                            // numbers and are left alone.
                                            _compnal.Moneda = EliminaCaracteresEspeciales(_compnal.Moneda);
                                        }
                                    }
                                }

                                if (_transaccion.CompNalOtr != null && _transaccion.CompNalOtr.Count > 0)
                                {
                                    foreach (CLS_PLZ_CompNalOtr _compnalotr in _transaccion.CompNalOtr)
                                    {
                                        if (!String.IsNullOrEmpty(_compnalotr.CFD_CBB_Serie))
                                        {
                                            // The series and the folio below are the two
                                            // CompNalOtr values the chain uses, and both are
                                            // cleaned first.
                                            _compnalotr.CFD_CBB_Serie = EliminaCaracteresEspeciales(_compnalotr.CFD_CBB_Serie);
                                        }

                                        if (!String.IsNullOrEmpty(_compnalotr.CFD_CBB_NumFol))
                                        {
                                            _compnalotr.CFD_CBB_NumFol = EliminaCaracteresEspeciales(_compnalotr.CFD_CBB_NumFol);
                                        }

                                        if (!String.IsNullOrEmpty(_compnalotr.RFC))
                                        {
                                            _compnalotr.RFC = EliminaCaracteresEspeciales(_compnalotr.RFC);
                                        }

                                        if (!String.IsNullOrEmpty(_compnalotr.Moneda))
                                        {
                                            _compnalotr.Moneda = EliminaCaracteresEspeciales(_compnalotr.Moneda);
                                        }
                                    }
                                }

                                if (_transaccion.CompExt != null && _transaccion.CompExt.Count > 0)
                                {
                                    foreach (CLS_PLZ_CompExt _compext in _transaccion.CompExt)
                                    {
                                        if (!String.IsNullOrEmpty(_compext.NumFactExt))
                                        {
                                            _compext.NumFactExt = EliminaCaracteresEspeciales(_compext.NumFactExt);
                                        }

                                        if (!String.IsNullOrEmpty(_compext.TaxID))
                                        {
                                            // TaxID is cleaned even though it is only written as
                                            // an attribute.
                                            _compext.TaxID = EliminaCaracteresEspeciales(_compext.TaxID);
                                        }

                                        if (!String.IsNullOrEmpty(_compext.Moneda))
                                        {
                                            // Moneda is trimmed here before cleaning.
                                            // EliminaCaracteresEspeciales also trims, so the
                                            // result is the same.
                                            _compext.Moneda = EliminaCaracteresEspeciales(_compext.Moneda.ToString().Trim());
                                        }
                                    }
                                }

                                if (_transaccion.Cheque != null && _transaccion.Cheque.Count > 0)
                                {
                                    foreach (CLS_PLZ_Cheque _cheque in _transaccion.Cheque)
                                    {
                                        if (!String.IsNullOrEmpty(_cheque.Num))
                                        {
                                            // Every text field of a cheque is cleaned, because all
                                            // of them are sealed in the chain.
                                            _cheque.Num = EliminaCaracteresEspeciales(_cheque.Num);
                                        }

                                        if (!String.IsNullOrEmpty(_cheque.BanEmisNal))
                                        {
                                            _cheque.BanEmisNal = EliminaCaracteresEspeciales(_cheque.BanEmisNal);
                                        }

                                        if (!String.IsNullOrEmpty(_cheque.BanEmisExt))
                                        {
                                            _cheque.BanEmisExt = EliminaCaracteresEspeciales(_cheque.BanEmisExt);
                                        }

                                        if (!String.IsNullOrEmpty(_cheque.CtaOri))
                                        {
                                            _cheque.CtaOri = EliminaCaracteresEspeciales(_cheque.CtaOri);
                                        }

                                        if (!String.IsNullOrEmpty(_cheque.Benef))
                                        {
                                            _cheque.Benef = EliminaCaracteresEspeciales(_cheque.Benef);
                                        }

                                        if (!String.IsNullOrEmpty(_cheque.RFC))
                                        {
                                            _cheque.RFC = EliminaCaracteresEspeciales(_cheque.RFC);
                                        }

                                        if (!String.IsNullOrEmpty(_cheque.Moneda))
                                        {
                                            _cheque.Moneda = EliminaCaracteresEspeciales(_cheque.Moneda);
                                        }
                                    }
                                }

                                if (_transaccion.Transferencia != null && _transaccion.Transferencia.Count > 0)
                                {
                                    foreach (CLS_PLZ_Transferencia _transferencia in _transaccion.Transferencia)
                                    {
                                        if (!String.IsNullOrEmpty(_transferencia.CtaOri))
                                        {
                                            // Transfer text fields are cleaned in the same order
                                            // in which they are written.
                                            _transferencia.CtaOri = EliminaCaracteresEspeciales(_transferencia.CtaOri);
                                        }

                                        if (!String.IsNullOrEmpty(_transferencia.BancoOriNal))
                                        {
                                            _transferencia.BancoOriNal = EliminaCaracteresEspeciales(_transferencia.BancoOriNal);
                                        }

                                        if (!String.IsNullOrEmpty(_transferencia.BancoOriExt))
                                        {
                                            _transferencia.BancoOriExt = EliminaCaracteresEspeciales(_transferencia.BancoOriExt);
                                        }

                                        if (!String.IsNullOrEmpty(_transferencia.CtaDest))
                                        {
                                            _transferencia.CtaDest = EliminaCaracteresEspeciales(_transferencia.CtaDest);
                                        }

                                        if (!String.IsNullOrEmpty(_transferencia.BancoDestNal))
                                        {
                                            _transferencia.BancoDestNal = EliminaCaracteresEspeciales(_transferencia.BancoDestNal);
                                        }

                                        if (!String.IsNullOrEmpty(_transferencia.BancoDestExt))
                                        {
                                            _transferencia.BancoDestExt = EliminaCaracteresEspeciales(_transferencia.BancoDestExt);
                                        }

                                        if (!String.IsNullOrEmpty(_transferencia.Benef))
                                        {
                                            _transferencia.Benef = EliminaCaracteresEspeciales(_transferencia.Benef);
                                        }

                                        if (!String.IsNullOrEmpty(_transferencia.RFC))
                                        {
                                            _transferencia.RFC = EliminaCaracteresEspeciales(_transferencia.RFC);
                                        }

                                        if (!String.IsNullOrEmpty(_transferencia.Moneda))
                                        {
                                            _transferencia.Moneda = EliminaCaracteresEspeciales(_transferencia.Moneda);
                                        }
                                    }
                                }

                                if (_transaccion.OtrMetodoPago != null && _transaccion.OtrMetodoPago.Count > 0)
                                {
                                    foreach (CLS_PLZ_OtrMetodoPago _otrmetodopago in _transaccion.OtrMetodoPago)
                                    {
                                        if (!String.IsNullOrEmpty(_otrmetodopago.MetoPagoPol))
                                        {
                                            // The payment method code is cleaned in the same way
                                            // as the other text fields.
                                            _otrmetodopago.MetoPagoPol = EliminaCaracteresEspeciales(_otrmetodopago.MetoPagoPol);
                                        }

                                        if (!String.IsNullOrEmpty(_otrmetodopago.Benef))
                                        {
                                            _otrmetodopago.Benef = EliminaCaracteresEspeciales(_otrmetodopago.Benef);
                                        }

                                        if (!String.IsNullOrEmpty(_otrmetodopago.RFC))
                                        {
                                            _otrmetodopago.RFC = EliminaCaracteresEspeciales(_otrmetodopago.RFC);
                                        }

                                        if (!String.IsNullOrEmpty(_otrmetodopago.Moneda))
                                        {
                                            // Moneda is the last text field at the deepest level,
                                            // and the payment amounts are left unchanged.
                                            _otrmetodopago.Moneda = EliminaCaracteresEspeciales(_otrmetodopago.Moneda);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // Returns the same object, now cleaned in place. A null input comes back as null.
            return Polizas;
        }

        /// <summary>
        /// Original chain of the journal entries. It uses fewer fields than the XML: Transaccion
        /// has no DesCta, CompNal has only UUID_CFDI, CompNalOtr only Serie and folio, and CompExt
        /// only NumFactExt. Cheque, Transferencia and OtrMetodoPago carry all their fields.
        /// </summary>
        public string GeneraCadenaPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            // Holds the empty string until the join below replaces it.
            string _chain = "";
            try
            {
                // Resets the shared list so no value from an earlier chain remains.
                _fields = new List<string>();

                //Datos del Nodo
                if (Polizas != null)
                {
                    if (!String.IsNullOrEmpty(Polizas.Version))
                    {
                        // Calling ToString() on a string returns the same string. Trim here and
                        // the trim inside AddToList give the same text as the Version attribute.
                        AddToList(Polizas.Version.ToString().Trim());
                    }

                    if (!String.IsNullOrEmpty(Polizas.RFC))
                    {
                        AddToList(Polizas.RFC.ToString().Trim());
                    }

                    if (!String.IsNullOrEmpty(Polizas.Mes))
                    {
                        AddToList(Polizas.Mes.ToString().Trim());
                    }

                    if (!String.IsNullOrEmpty(Polizas.Anio.ToString()))
                    {
                        // Anio is fourth in the chain, as its text, matching the Anio attribute.
                        AddToList(Polizas.Anio.ToString().Trim());
                    }

                    if (!String.IsNullOrEmpty(Polizas.TipoSolicitud))
                    {
                        // TipoSolicitud follows Anio. The optional NumOrden and NumTramite come
                        // after it only when they are set.
                        AddToList(Polizas.TipoSolicitud.ToString().Trim());
                    }

                    if (!String.IsNullOrEmpty(Polizas.NumOrden))
                    {
                        AddToList(Polizas.NumOrden.ToString().Trim());
                    }

                    if (!String.IsNullOrEmpty(Polizas.NumTramite))
                    {
                        AddToList(Polizas.NumTramite.ToString().Trim());
                    }

                    if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                    {
                        foreach (CLS_PLZ_PolizaEntity _poliza in Polizas.Poliza)
                        {
                            if (!String.IsNullOrEmpty(_poliza.NumUnidenPol))
                            {
                                // Each Poliza group starts with its identifier, in the same order
                                // as the Poliza elements in the XML.
                                AddToList(_poliza.NumUnidenPol.ToString().Trim());
                            }

                            if (!String.IsNullOrEmpty(_poliza.Fecha.ToString()))
                            {
                                // Uses the same yyyy-MM-dd format as the XML, so the signed text
                                // matches the attribute.
                                AddToList(_poliza.Fecha.ToString("yyyy-MM-dd").Trim());
                            }

                            if (!String.IsNullOrEmpty(_poliza.Concepto))
                            {
                                // The Poliza's Concepto closes the Poliza's own values, before its
                                // transactions.
                                AddToList(_poliza.Concepto.ToString().Trim());
                            }

                            if (_poliza.Transaccion != null && _poliza.Transaccion.Count > 0)
                            {
                                foreach (CLS_PLZ_Transaccion _transaccion in _poliza.Transaccion)
                                {
                                    if (!String.IsNullOrEmpty(_transaccion.NumCta))
                                    {
                                        // Each transaction group starts with NumCta. DesCta is
                                        // skipped, unlike in the XML.
                                        AddToList(_transaccion.NumCta.ToString().Trim());
                                    }

                                    if (!String.IsNullOrEmpty(_transaccion.Concepto))
                                    {
                                        // The transaction's Concepto follows NumCta directly in
                                        // the chain.
                                        AddToList(_transaccion.Concepto.ToString().Trim());
                                    }

                                    if (!String.IsNullOrEmpty(_transaccion.Debe.ToString()))
                                    {
                                        // Uses "F2" as the XML does, so 10 becomes "10.00" in both
                                        // places.
                                        AddToList(_transaccion.Debe.ToString("F2").Trim());
                                    }

                                    if (!String.IsNullOrEmpty(_transaccion.Haber.ToString()))
                                    {
                                        // A Haber of zero still gives "0.00" and is added, so
                                        // every transaction contributes both amounts.
                                        AddToList(_transaccion.Haber.ToString("F2").Trim());
                                    }

                                    // The receipt and payment blocks follow the same order as in
                                    // the XML writer. Keep them in step.
                                    if (_transaccion.CompNal != null && _transaccion.CompNal.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompNal _compnal in _transaccion.CompNal)
                                        {
                                            if (!String.IsNullOrEmpty(_compnal.UUID_CFDI))
                                            {
                                                // Only UUID_CFDI enters the chain for each CompNal.
                                                // RFC, MontoTotal, Moneda and TipCambio are written
                                                // to the XML but not sealed.
                                                AddToList(_compnal.UUID_CFDI.ToString().Trim());
                                            }
                                        }
                                    }

                                    if (_transaccion.CompNalOtr != null && _transaccion.CompNalOtr.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompNalOtr _compnalotr in _transaccion.CompNalOtr)
                                        {
                                            if (!String.IsNullOrEmpty(_compnalotr.CFD_CBB_Serie))
                                            {
                                                // The series comes first, followed by the folio
                                                // number. These are the only two CompNalOtr values
                                                // in the chain.
                                                AddToList(_compnalotr.CFD_CBB_Serie.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_compnalotr.CFD_CBB_NumFol))
                                            {
                                                AddToList(_compnalotr.CFD_CBB_NumFol.ToString().Trim());
                                            }
                                        }
                                    }

                                    if (_transaccion.CompExt != null && _transaccion.CompExt.Count > 0)
                                    {
                                        foreach (CLS_PLZ_CompExt _compext in _transaccion.CompExt)
                                        {
                                            if (!String.IsNullOrEmpty(_compext.NumFactExt))
                                            {
                                                // Only NumFactExt is sealed for a foreign receipt.
                                                AddToList(_compext.NumFactExt.ToString().Trim());
                                            }
                                        }
                                    }

                                    if (_transaccion.Cheque != null && _transaccion.Cheque.Count > 0)
                                    {
                                        foreach (CLS_PLZ_Cheque _cheque in _transaccion.Cheque)
                                        {
                                            if (!String.IsNullOrEmpty(_cheque.Num))
                                            {
                                                // Cheque values are added in the same order as the
                                                // cheque attributes, starting with Num.
                                                AddToList(_cheque.Num.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.BanEmisNal))
                                            {
                                                // The national bank and then the foreign bank each
                                                // appear only when set, so the length of a cheque
                                                // group varies.
                                                AddToList(_cheque.BanEmisNal.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.BanEmisExt))
                                            {
                                                AddToList(_cheque.BanEmisExt.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.CtaOri))
                                            {
                                                AddToList(_cheque.CtaOri.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.Fecha.ToString().Trim()))
                                            {
                                                // The cheque date uses the same pattern as its
                                                // attribute.
                                                AddToList(_cheque.Fecha.ToString("yyyy-MM-dd").Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.Benef))
                                            {
                                                AddToList(_cheque.Benef.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.RFC))
                                            {
                                                AddToList(_cheque.RFC.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.Monto.ToString().Trim()))
                                            {
                                                // The amount uses "F2", the same as its Monto
                                                // attribute.
                                                AddToList(_cheque.Monto.ToString("F2").Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.Moneda))
                                            {
                                                AddToList(_cheque.Moneda.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_cheque.TipCamb.ToString().Trim()))
                                            {
                                                // The exchange rate uses the default ToString(), the
                                                // same as its XML attribute.
                                                AddToList(_cheque.TipCamb.ToString().Trim());
                                            }
                                        }
                                    }

                                    if (_transaccion.Transferencia != null && _transaccion.Transferencia.Count > 0)
                                    {
                                        foreach (CLS_PLZ_Transferencia _transferencia in _transaccion.Transferencia)
                                        {
                                            if (!String.IsNullOrEmpty(_transferencia.CtaOri))
                                            {
                                                // Transfer values follow the cheques, in attribute
                                                // order, starting with the origin account.
                                                AddToList(_transferencia.CtaOri.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.BancoOriNal))
                                            {
                                                AddToList(_transferencia.BancoOriNal.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.BancoOriExt))
                                            {
                                                AddToList(_transferencia.BancoOriExt.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.CtaDest))
                                            {
                                                AddToList(_transferencia.CtaDest.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.BancoDestNal))
                                            {
                                                AddToList(_transferencia.BancoDestNal.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.BancoDestExt))
                                            {
                                                AddToList(_transferencia.BancoDestExt.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.Fecha.ToString().Trim()))
                                            {
                                                // The transfer date is added with the same pattern
                                                // used for its attribute.
                                                AddToList(_transferencia.Fecha.ToString("yyyy-MM-dd").Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.Benef))
                                            {
                                                AddToList(_transferencia.Benef.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.RFC))
                                            {
                                                AddToList(_transferencia.RFC.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.Monto.ToString().Trim()))
                                            {
                                                // The transfer amount uses "F2", matching its
                                                // attribute.
                                                AddToList(_transferencia.Monto.ToString("F2").Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.Moneda))
                                            {
                                                AddToList(_transferencia.Moneda.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_transferencia.TipoCamb.ToString().Trim()))
                                            {
                                                // TipoCamb uses the default ToString(), the same as
                                                // its TipCamb attribute.
                                                AddToList(_transferencia.TipoCamb.ToString().Trim());
                                            }
                                        }
                                    }

                                    if (_transaccion.OtrMetodoPago != null && _transaccion.OtrMetodoPago.Count > 0)
                                    {
                                        foreach (CLS_PLZ_OtrMetodoPago _otrmetodopago in _transaccion.OtrMetodoPago)
                                        {
                                            if (!String.IsNullOrEmpty(_otrmetodopago.MetoPagoPol))
                                            {
                                                // Values for other payment methods come last in each
                                                // transaction group.
                                                AddToList(_otrmetodopago.MetoPagoPol.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_otrmetodopago.Fecha.ToString().Trim()))
                                            {
                                                AddToList(_otrmetodopago.Fecha.ToString("yyyy-MM-dd").Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_otrmetodopago.Benef))
                                            {
                                                AddToList(_otrmetodopago.Benef.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_otrmetodopago.RFC))
                                            {
                                                AddToList(_otrmetodopago.RFC.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_otrmetodopago.Monto.ToString().Trim()))
                                            {
                                                // The amount uses "F2", matching its attribute.
                                                AddToList(_otrmetodopago.Monto.ToString("F2").Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_otrmetodopago.Moneda))
                                            {
                                                AddToList(_otrmetodopago.Moneda.ToString().Trim());
                                            }

                                            if (!String.IsNullOrEmpty(_otrmetodopago.TipCamb.ToString().Trim()))
                                            {
                                                // The exchange rate closes each payment's values in
                                                // the chain.
                                                AddToList(_otrmetodopago.TipCamb.ToString().Trim());
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                // Regresa Cadena Original
                _chain = "||" + string.Join("|", _fields.ToArray()) + "||";
            }
            catch (Exception ex)
            {
                // Passes on any exception raised while reading the nested lists.
                throw ex;
            }
            // Example: header values 1.3, X and 05, the Anio text and T1, then one Poliza P1 with
            // its date and Concepto Pago, and one transaction with NumCta 100, Concepto Pago, Debe
            // 10 and Haber 0, give "||1.3|X|05|" then the Anio text, "|T1|P1|" then the date,
            // "|Pago|100|Pago|10.00|0.00||". A null Polizas gives "||||".
            return _chain;
        }

        /// <summary>
        /// Collects every missing field in the entries and throws once. Poliza and NumCta identify
        /// each message, so a missing identifier skips the checks that depend on it.
        /// </summary>
        public void VerificarCamposMandatoriosPolizas(CLS_PLZ_PolizasEntity Polizas)
        {
            try
            {
                // Collects every missing name so that the single exception at the end can list
                // them all.
                List<string> _obligatory = new List<string>();

                // A null entity adds only "Polizas" and skips every other test.
                if (Polizas != null)
                {
                    if (String.IsNullOrEmpty(Polizas.Version))
                    {
                        // Unlike the catalog and balance checks, this test uses IsNullOrEmpty, so
                        // a null Version is reported as well.
                        _obligatory.Add("Version");
                    }

                    if (String.IsNullOrEmpty(Polizas.RFC))
                    {
                        // RFC is tested second here, while the catalog and balance checks test it
                        // after the period fields.
                        _obligatory.Add("RFC");
                    }

                    if (String.IsNullOrEmpty(Polizas.Mes))
                    {
                        _obligatory.Add("Mes");
                    }

                    if (String.IsNullOrEmpty(Polizas.Anio.ToString()))
                    {
                        // The message uses "Anio", where the catalog and balance messages use
                        // "Año".
                        _obligatory.Add("Anio");
                    }

                    if (String.IsNullOrEmpty(Polizas.TipoSolicitud))
                    {
                        // TipoSolicitud is required. NumOrden and NumTramite are never tested.
                        _obligatory.Add("TipoSolicitud");
                    }

                    if (Polizas.Poliza != null && Polizas.Poliza.Count > 0)
                    {
                        foreach (CLS_PLZ_PolizaEntity _poliza in Polizas.Poliza)
                        {
                            // A Poliza without NumUnidenPol is reported once, and its fields and
                            // transactions are not checked.
                            if (String.IsNullOrEmpty(_poliza.NumUnidenPol))
                            {
                                // The loop does not stop here. Two polizas without an identifier
                                // add this same text twice.
                                _obligatory.Add("NumUnidenPol de alguna poliza");
                            }
                            else
                            {
                                if (String.IsNullOrEmpty(_poliza.Fecha.ToString()))
                                {
                                    // A date is reported only when its text is empty. The message
                                    // names the Poliza by NumUnidenPol.
                                    _obligatory.Add("Fecha de la poliza " + _poliza.NumUnidenPol);
                                }

                                if (String.IsNullOrEmpty(_poliza.Concepto))
                                {
                                    // For example, an empty Concepto in Poliza "P1" adds "Concepto
                                    // en la poliza P1".
                                    _obligatory.Add("Concepto en la poliza " + _poliza.NumUnidenPol);
                                }

                                if (_poliza.Transaccion != null && _poliza.Transaccion.Count > 0)
                                {
                                    // Every transaction of the Poliza is checked. No break stops
                                    // the loop.
                                    foreach (CLS_PLZ_Transaccion _transaccion in _poliza.Transaccion)
                                    {
                                        // A Transaccion without NumCta skips its own field checks,
                                        // but its receipt and payment lists are still checked
                                        // below.
                                        if (String.IsNullOrEmpty(_transaccion.NumCta))
                                        {
                                            // The transaction's fields are skipped, but its
                                            // receipt and payment lists below are still checked.
                                            _obligatory.Add("NumCta de la cuenta afectada por la Transaccion en la poliza " + _poliza.NumUnidenPol);
                                        }
                                        else
                                        {
                                            if (String.IsNullOrEmpty(_transaccion.DesCta))
                                            {
                                                // DesCta is required here even though the chain
                                                // leaves it out, because the XML writes it.
                                                _obligatory.Add("DesCta de la cuenta " + _transaccion.NumCta + " afectada por la Transaccion en la poliza " + _poliza.NumUnidenPol);
                                            }

                                            if (String.IsNullOrEmpty(_transaccion.Concepto))
                                            {
                                                // This message puts the Poliza first and the NumCta
                                                // last, an order the other messages here do not use.
                                                _obligatory.Add("Concepto de la Transaccion en la poliza " + _poliza.NumUnidenPol + " con NumCta: " + _transaccion.NumCta);
                                            }

                                            if (String.IsNullOrEmpty(_transaccion.Debe.ToString()))
                                            {
                                                // The amounts are checked through their text, and
                                                // the messages name both the account and the Poliza.
                                                _obligatory.Add("Debe de la cuenta " + _transaccion.NumCta + " afectada por la Transaccion en la poliza " + _poliza.NumUnidenPol);
                                            }

                                            if (String.IsNullOrEmpty(_transaccion.Haber.ToString()))
                                            {
                                                _obligatory.Add("Haber de la cuenta " + _transaccion.NumCta + " afectada por la Transaccion en la poliza " + _poliza.NumUnidenPol);
                                            }
                                        }

                                        if (_transaccion.CompNal != null && _transaccion.CompNal.Count > 0)
                                        {
                                            foreach (CLS_PLZ_CompNal _compnal in _transaccion.CompNal)
                                            {
                                                if (String.IsNullOrEmpty(_compnal.UUID_CFDI))
                                                {
                                                    // RFC and MontoTotal are checked only when UUID_CFDI
                                                    // is present. Moneda and TipCambio are never
                                                    // required.
                                                    _obligatory.Add("UUID_CFDI del CompNal en la poliza " + _poliza.NumUnidenPol);
                                                }
                                                else
                                                {
                                                    if (String.IsNullOrEmpty(_compnal.RFC))
                                                    {
                                                        // For example, a receipt with UUID "U1" and no RFC
                                                        // in Poliza "P1" adds "RFC en el CompNal con UUID U1
                                                        // en la poliza P1".
                                                        _obligatory.Add("RFC en el CompNal con UUID " + _compnal.UUID_CFDI + " en la poliza " + _poliza.NumUnidenPol);
                                                    }

                                                    if (String.IsNullOrEmpty(_compnal.MontoTotal.ToString().Trim()))
                                                    {
                                                        _obligatory.Add("MontoTotal en el CompNal con UUID " + _compnal.UUID_CFDI + " en la poliza " + _poliza.NumUnidenPol);
                                                    }
                                                }
                                            }
                                        }

                                        if (_transaccion.CompNalOtr != null && _transaccion.CompNalOtr.Count > 0)
                                        {
                                            foreach (CLS_PLZ_CompNalOtr _compnalotr in _transaccion.CompNalOtr)
                                            {
                                                if (String.IsNullOrEmpty(_compnalotr.CFD_CBB_NumFol))
                                                {
                                                    // CompNalOtr entries are identified by their folio
                                                    // number. The series is not required.
                                                    _obligatory.Add("CFD_CBB_NumFol del CompNalOtr en la poliza " + _poliza.NumUnidenPol);
                                                }
                                                else
                                                {
                                                    if (String.IsNullOrEmpty(_compnalotr.RFC))
                                                    {
                                                        _obligatory.Add("RFC en el CompNalOtr con CFD_CBB_NumFol " + _compnalotr.CFD_CBB_NumFol + " en la poliza " + _poliza.NumUnidenPol);
                                                    }

                                                    if (String.IsNullOrEmpty(_compnalotr.MontoTotal.ToString().Trim()))
                                                    {
                                                        _obligatory.Add("MontoTotal en el CompNalOtr con CFD_CBB_NumFol " + _compnalotr.CFD_CBB_NumFol + " en la poliza " + _poliza.NumUnidenPol);
                                                    }
                                                }
                                            }
                                        }

                                        if (_transaccion.CompExt != null && _transaccion.CompExt.Count > 0)
                                        {
                                            foreach (CLS_PLZ_CompExt _compext in _transaccion.CompExt)
                                            {
                                                if (String.IsNullOrEmpty(_compext.NumFactExt))
                                                {
                                                    // CompExt entries are identified by NumFactExt.
                                                    // TaxID, Moneda and TipCamb are not required.
                                                    _obligatory.Add("NumFactExt del CompExt en la poliza " + _poliza.NumUnidenPol);
                                                }
                                                else
                                                {
                                                    if (String.IsNullOrEmpty(_compext.MontoTotal.ToString().Trim()))
                                                    {
                                                        _obligatory.Add("MontoTotal en el CompExt con NumFactExt " + _compext.NumFactExt + " en la poliza " + _poliza.NumUnidenPol);
                                                    }
                                                }
                                            }
                                        }

                                        if (_transaccion.Cheque != null && _transaccion.Cheque.Count > 0)
                                        {
                                            foreach (CLS_PLZ_Cheque _cheque in _transaccion.Cheque)
                                            {
                                                if (String.IsNullOrEmpty(_cheque.Num))
                                                {
                                                    // A cheque without Num skips its other tests.
                                                    // BanEmisExt, Moneda and TipCamb are never required.
                                                    _obligatory.Add("Num de Cheque en la poliza " + _poliza.NumUnidenPol);
                                                }
                                                else
                                                {
                                                    if (String.IsNullOrEmpty(_cheque.BanEmisNal))
                                                    {
                                                        _obligatory.Add("BanEmisNal en el Cheque con Num " + _cheque.Num + " en la poliza " + _poliza.NumUnidenPol);
                                                    }

                                                    if (String.IsNullOrEmpty(_cheque.CtaOri))
                                                    {
                                                        _obligatory.Add("CtaOri en el Cheque con Num " + _cheque.Num + " en la poliza " + _poliza.NumUnidenPol);
                                                    }

                                                    if (String.IsNullOrEmpty(_cheque.Fecha.ToString().Trim()))
                                                    {
                                                        _obligatory.Add("Fecha del Cheque con Num " + _cheque.Num + " en la poliza " + _poliza.NumUnidenPol);
                                                    }

                                                    if (String.IsNullOrEmpty(_cheque.Benef))
                                                    {
                                                        _obligatory.Add("Benef del Cheque con Num " + _cheque.Num + " en la poliza " + _poliza.NumUnidenPol);
                                                    }

                                                    if (String.IsNullOrEmpty(_cheque.RFC))
                                                    {
                                                        _obligatory.Add("RFC del Cheque con Num " + _cheque.Num + " en la poliza " + _poliza.NumUnidenPol);
                                                    }

                                                    if (String.IsNullOrEmpty(_cheque.Monto.ToString().Trim()))
                                                    {
                                                        _obligatory.Add("Monto del Cheque con Num " + _cheque.Num + " en la poliza " + _poliza.NumUnidenPol);
                                                    }
                                                }
                                            }
                                        }

                                        if (_transaccion.Transferencia != null && _transaccion.Transferencia.Count > 0)
                                        {
                                            foreach (CLS_PLZ_Transferencia _transferencia in _transaccion.Transferencia)
                                            {
                                                // Transferencia has no identifying field, so each
                                                // missing field is reported by Poliza only. CtaOri
                                                // and BancoOriExt are not required.
                                                if (String.IsNullOrEmpty(_transferencia.BancoOriNal))
                                                {
                                                    // Every missing transfer field adds its own message,
                                                    // because no field identifies the transfer.
                                                    _obligatory.Add("BancoOriNal de la Transferencia en la poliza " + _poliza.NumUnidenPol);
                                                }

                                                if (String.IsNullOrEmpty(_transferencia.CtaDest))
                                                {
                                                    _obligatory.Add("CtaDest de la Transferencia en la poliza " + _poliza.NumUnidenPol);
                                                }

                                                if (String.IsNullOrEmpty(_transferencia.BancoDestNal))
                                                {
                                                    _obligatory.Add("BancoDestNal de la Transferencia en la poliza " + _poliza.NumUnidenPol);
                                                }

                                                if (String.IsNullOrEmpty(_transferencia.Fecha.ToString().Trim()))
                                                {
                                                    _obligatory.Add("Fecha de la Transferencia en la poliza " + _poliza.NumUnidenPol);
                                                }

                                                if (String.IsNullOrEmpty(_transferencia.Benef))
                                                {
                                                    _obligatory.Add("Benef de la Transferencia en la poliza " + _poliza.NumUnidenPol);
                                                }

                                                if (String.IsNullOrEmpty(_transferencia.RFC))
                                                {
                                                    _obligatory.Add("RFC de la Transferencia en la poliza " + _poliza.NumUnidenPol);
                                                }

                                                if (String.IsNullOrEmpty(_transferencia.Monto.ToString().Trim()))
                                                {
                                                    _obligatory.Add("Monto de la Transferencia en la poliza " + _poliza.NumUnidenPol);
                                                }
                                            }
                                        }

                                        if (_transaccion.OtrMetodoPago != null && _transaccion.OtrMetodoPago.Count > 0)
                                        {
                                            foreach (CLS_PLZ_OtrMetodoPago _otrmetodopago in _transaccion.OtrMetodoPago)
                                            {
                                                if (String.IsNullOrEmpty(_otrmetodopago.MetoPagoPol))
                                                {
                                                    // Without a payment method code, the other payment
                                                    // fields are not checked.
                                                    _obligatory.Add("MetoPagoPol en OtrMetodoPago en la poliza " + _poliza.NumUnidenPol);
                                                }
                                                else
                                                {
                                                    if (String.IsNullOrEmpty(_otrmetodopago.Fecha.ToString().Trim()))
                                                    {
                                                        // The messages name the payment by its method code
                                                        // and by the Poliza.
                                                        _obligatory.Add("Fecha del MetoPagoPol " + _otrmetodopago.MetoPagoPol + " en OtrMetodoPago en la poliza " + _poliza.NumUnidenPol);
                                                    }

                                                    if (String.IsNullOrEmpty(_otrmetodopago.Benef))
                                                    {
                                                        _obligatory.Add("Benef del MetoPagoPol " + _otrmetodopago.MetoPagoPol + " en OtrMetodoPago en la poliza " + _poliza.NumUnidenPol);
                                                    }

                                                    if (String.IsNullOrEmpty(_otrmetodopago.RFC))
                                                    {
                                                        _obligatory.Add("RFC del MetoPagoPol " + _otrmetodopago.MetoPagoPol + " en OtrMetodoPago en la poliza " + _poliza.NumUnidenPol);
                                                    }

                                                    if (String.IsNullOrEmpty(_otrmetodopago.Monto.ToString().Trim()))
                                                    {
                                                        _obligatory.Add("Monto del MetoPagoPol " + _otrmetodopago.MetoPagoPol + " en OtrMetodoPago en la poliza " + _poliza.NumUnidenPol);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // A Poliza with no transactions is reported as "Transaccion",
                                    // with no Poliza number.
                                    _obligatory.Add("Transaccion");
                                }
                            }
                        }
                    }
                    else
                    {
                        // A missing or empty Poliza list is reported once.
                        _obligatory.Add("Poliza");
                    }
                }
                else
                {
                    // With no entity at all, this is the only name in the message.
                    _obligatory.Add("Polizas");
                }

                if (_obligatory.Count > 0)
                {
                    // Names follow the test order. For example, an empty TipoSolicitud and a
                    // Poliza "P1" without Concepto give "…de Pólizas: TipoSolicitud, Concepto en
                    // la poliza P1".
                    throw new Exception("Faltan Campos mandatorios para la generación del XML de Pólizas: " + String.Join(", ", _obligatory.ToArray()));
                }
            }
            catch (Exception ex)
            {
                // Rethrows the combined message. A normal return means every test passed.
                throw ex;
            }
        }

        /// <summary>
        /// Writes the auxiliary folio report. This report is not signed in this class. Sello and
        /// the certificate are written only if the caller already set them.
        /// </summary>
        public byte[] GeneraXMLRepAux(LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.CLS_RepAux_RepAuxFol RepAux)
        {
            // Stays null until the document is complete. On success it holds the whole file.
            byte[] _buffer = null;
            try
            {
                // The report is written into memory and copied out once the writer is closed.
                MemoryStream m = new MemoryStream();
                XmlTextWriter w = new XmlTextWriter(m, new UTF8Encoding(false));
                //UTF8 y sin BOM

                w.WriteStartDocument();
                w.Formatting = Formatting.Indented;

                // The root uses the RepAux prefix, which is bound by the xmlns:RepAux attribute
                // written next.
                w.WriteStartElement("RepAux:RepAuxFol");
                w.WriteStartAttribute("xmlns:RepAux");
                w.WriteString(@"http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarFolios");
                w.WriteEndAttribute();
                w.WriteStartAttribute("xmlns:xsi");
                w.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                w.WriteEndAttribute();

                // This schemaLocation has no leading space. Trim has no effect here, but it is
                // kept the same as in the other writers.
                String _xsi = @"http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarFolios http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarFolios/AuxiliarFolios_1_3.xsd";
                w.WriteStartAttribute("xsi:schemaLocation");
                w.WriteString(_xsi.Trim());
                w.WriteEndAttribute();

                // A null report yields a file with only the root element and its namespace
                // attributes.
                if (RepAux != null)
                {
                    // These values are passed through ToString(), so each property must be
                    // non-null. A null value throws before the emptiness test.
                    if (!String.IsNullOrEmpty(RepAux.Version.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Version");
                        // Version is trimmed here. This writer does no cleaning, so any pipes or
                        // line breaks are written as they are.
                        w.WriteString(RepAux.Version.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.RFC.ToString().Trim()))
                    {
                        w.WriteStartAttribute("RFC");
                        // RFC is written trimmed. No mandatory test runs for this report.
                        w.WriteString(RepAux.RFC.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.Mes.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Mes");
                        w.WriteString(RepAux.Mes.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.Anio.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Anio");
                        // Anio is converted to text and trimmed before it is written.
                        w.WriteString(RepAux.Anio.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.TipoSolicitud.ToString().Trim()))
                    {
                        w.WriteStartAttribute("TipoSolicitud");
                        // TipoSolicitud, NumOrden and NumTramite are written whenever their
                        // trimmed text is non-empty.
                        w.WriteString(RepAux.TipoSolicitud.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.NumOrden.ToString().Trim()))
                    {
                        w.WriteStartAttribute("NumOrden");
                        w.WriteString(RepAux.NumOrden.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.NumTramite.ToString().Trim()))
                    {
                        w.WriteStartAttribute("NumTramite");
                        w.WriteString(RepAux.NumTramite.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.Sello.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Sello");
                        // Sello is trimmed here, unlike in the journal writer, which writes Sello
                        // untrimmed.
                        w.WriteString(RepAux.Sello.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.noCertificado.ToString().Trim()))
                    {
                        w.WriteStartAttribute("noCertificado");
                        // The serial number is written as given. This method does not look up a
                        // certificate.
                        w.WriteString(RepAux.noCertificado.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.Certificado.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Certificado");
                        // Certificado is the last root attribute, before the DetAuxFol children.
                        w.WriteString(RepAux.Certificado.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (RepAux.DetAuxFol != null && RepAux.DetAuxFol.Count > 0)
                    {
                        foreach (CLS_RepAux_DetAuxFol _detauxfol in RepAux.DetAuxFol)
                        {
                            // Each DetAuxFol element holds one folio's receipts and is closed
                            // after them.
                            w.WriteStartElement("RepAux:DetAuxFol");
                            if (!String.IsNullOrEmpty(_detauxfol.NumUnIdenPol.ToString().Trim()))
                            {
                                w.WriteStartAttribute("NumUnIdenPol");
                                // NumUnIdenPol is also the key that every CompNal must match to be
                                // written below.
                                w.WriteString(_detauxfol.NumUnIdenPol.ToString().Trim());
                                w.WriteEndAttribute();
                            }

                            if (!String.IsNullOrEmpty(_detauxfol.Fecha.ToString().Trim()))
                            {
                                w.WriteStartAttribute("Fecha");
                                // The date is formatted as yyyy-MM-dd. The pattern contains no
                                // blanks, so no Trim is needed.
                                w.WriteString(_detauxfol.Fecha.ToString("yyyy-MM-dd"));
                                w.WriteEndAttribute();
                            }

                            if (_detauxfol.CompNal != null && _detauxfol.CompNal.Count > 0)
                            {
                                // Every CompNal whose NumPoliza matches this NumUnIdenPol is
                                // written as its own ComprNal element.
                                foreach (CLS_RepAux_CompNal _compnal in _detauxfol.CompNal)
                                {
                                    // Matching compares trimmed strings, so " 12" and "12" are
                                    // equal, while "012" and "12" are not.
                                    if (_compnal.NumPoliza.ToString().Trim() == _detauxfol.NumUnIdenPol.ToString().Trim())
                                    {
                                        // The element is named ComprNal here, while
                                        // GeneraXMLRepAuxEspirit writes the same data as CompNal.
                                        w.WriteStartElement("RepAux:ComprNal");
                                        if (!String.IsNullOrEmpty(_compnal.UUID_CFDI.ToString().Trim()))
                                        {
                                            w.WriteStartAttribute("UUID_CFDI");
                                            // UUID_CFDI is the first receipt attribute and is
                                            // written trimmed.
                                            w.WriteString(_compnal.UUID_CFDI.ToString().Trim());
                                            w.WriteEndAttribute();
                                        }

                                        if (!String.IsNullOrEmpty(_compnal.MontoTotal.ToString().Trim()))
                                        {
                                            w.WriteStartAttribute("MontoTotal");
                                            // Amounts here use the default ToString(), not "F2" as
                                            // in the journal entries.
                                            w.WriteString(_compnal.MontoTotal.ToString().Trim());
                                            w.WriteEndAttribute();
                                        }

                                        if (!String.IsNullOrEmpty(_compnal.RFC.ToString().Trim()))
                                        {
                                            w.WriteStartAttribute("RFC");
                                            // RFC follows MontoTotal in this element, an order
                                            // that differs from the journal writer, where RFC
                                            // comes before MontoTotal.
                                            w.WriteString(_compnal.RFC.ToString().Trim());
                                            w.WriteEndAttribute();
                                        }

                                        if (!String.IsNullOrEmpty(_compnal.MetPagoAux.ToString().Trim()))
                                        {
                                            w.WriteStartAttribute("MetPagoAux");
                                            // MetPagoAux is the payment method attribute for the
                                            // receipt.
                                            w.WriteString(_compnal.MetPagoAux.ToString().Trim());
                                            w.WriteEndAttribute();
                                        }

                                        if (!String.IsNullOrEmpty(_compnal.Moneda.ToString().Trim()))
                                        {
                                            w.WriteStartAttribute("Moneda");
                                            // Moneda is written whenever it is non-empty.
                                            w.WriteString(_compnal.Moneda.ToString().Trim());
                                            w.WriteEndAttribute();
                                        }

                                        if (!String.IsNullOrEmpty(_compnal.TipCambio.ToString().Trim()))
                                        {
                                            // The property is TipCambio, but the attribute name
                                            // written is TipCamb.
                                            w.WriteStartAttribute("TipCamb");
                                            w.WriteString(_compnal.TipCambio.ToString().Trim());
                                            w.WriteEndAttribute();
                                        }
                                        // Closes this receipt, so that receipts are siblings
                                        // inside their DetAuxFol.
                                        w.WriteEndElement();
                                    }
                                }
                            }

                            if (_detauxfol.ComprNalOtr != null && _detauxfol.ComprNalOtr.Count > 0)
                            {
                                // ComprNalOtr is not filtered by poliza. Every entry is written
                                // as its own element.
                                foreach (CLS_RepAux_ComprNalOtr _comprnalotr in _detauxfol.ComprNalOtr)
                                {
                                    // Written as ComprNalOtr, with no matching against the folio
                                    // number.
                                    w.WriteStartElement("RepAux:ComprNalOtr");
                                    if (!String.IsNullOrEmpty(_comprnalotr.CFD_CBB_Serie.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("CFD_CBB_Serie");
                                        w.WriteString(_comprnalotr.CFD_CBB_Serie.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_comprnalotr.CFD_CBB_NumFol.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("CFD_CBB_NumFol");
                                        // The folio number is written trimmed.
                                        w.WriteString(_comprnalotr.CFD_CBB_NumFol.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_comprnalotr.MontoTotal.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("MontoTotal");
                                        // MontoTotal uses the default ToString(), so its decimals
                                        // follow the value.
                                        w.WriteString(_comprnalotr.MontoTotal.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_comprnalotr.RFC.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("RFC");
                                        w.WriteString(_comprnalotr.RFC.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_comprnalotr.MetPagoAux.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("MetPagoAux");
                                        // MetPagoAux is written for this receipt type as well.
                                        w.WriteString(_comprnalotr.MetPagoAux.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_comprnalotr.Moneda.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("Moneda");
                                        w.WriteString(_comprnalotr.Moneda.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_comprnalotr.TipCamb.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("TipCamb");
                                        // TipCamb is written when its text is non-empty, including
                                        // a text of "0".
                                        w.WriteString(_comprnalotr.TipCamb.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }
                                    w.WriteEndElement();
                                }
                            }

                            if (_detauxfol.CompExt != null && _detauxfol.CompExt.Count > 0)
                            {
                                foreach (CLS_RepAux_CompExt _comprext in _detauxfol.CompExt)
                                {
                                    // The CompExt list is written as ComprExt elements.
                                    w.WriteStartElement("RepAux:ComprExt");
                                    if (!String.IsNullOrEmpty(_comprext.NumFactExt.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("NumFactExt");
                                        // NumFactExt is the first attribute of a foreign receipt.
                                        w.WriteString(_comprext.NumFactExt.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_comprext.TaxID.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("TaxID");
                                        // TaxID follows NumFactExt.
                                        w.WriteString(_comprext.TaxID.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_comprext.MontoTotal.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("MontoTotal");
                                        // The amount is written with the default ToString().
                                        w.WriteString(_comprext.MontoTotal.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_comprext.MetPagoAux.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("MetPagoAux");
                                        w.WriteString(_comprext.MetPagoAux.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_comprext.Moneda.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("Moneda");
                                        w.WriteString(_comprext.Moneda.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_comprext.TipCamb.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("TipCamb");
                                        w.WriteString(_comprext.TipCamb.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }
                                    // Closes this foreign receipt before the next one.
                                    w.WriteEndElement();
                                }
                            }
                            // Closes this DetAuxFol after its receipt elements.
                            w.WriteEndElement();
                        }
                    }
                }
                // Closes the root after all the folio entries.
                w.WriteEndElement();

                // Closing the writer flushes everything into the stream.
                w.Close();

                // Copies the bytes out. The file has no byte order mark.
                _buffer = m.ToArray();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Returns the complete report, or the method has already thrown.
            return _buffer;
        }

        /// <summary>
        /// Writes the folio report with the DetAuxFol list from RepAux and the CompNal entries from
        /// the second argument. Each CompNal becomes its own element under the DetAuxFol whose
        /// number it matches.
        /// </summary>
        public byte[] GeneraXMLRepAuxEspirit(LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.CLS_RepAux_RepAuxFol RepAux, LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.CLS_RepAux_DetAuxFol RepAuxEspirit)
        {
            // Stays null until the report has been fully written.
            byte[] _buffer = null;
            try
            {
                MemoryStream m = new MemoryStream();
                XmlTextWriter w = new XmlTextWriter(m, new UTF8Encoding(false));
                //UTF8 y sin BOM

                w.WriteStartDocument();
                w.Formatting = Formatting.Indented;

                // The root element is the same as in GeneraXMLRepAux.
                w.WriteStartElement("RepAux:RepAuxFol");
                w.WriteStartAttribute("xmlns:RepAux");
                w.WriteString(@"http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarFolios");
                w.WriteEndAttribute();
                w.WriteStartAttribute("xmlns:xsi");
                w.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                w.WriteEndAttribute();

                // This schemaLocation holds only the schema file, with no namespace URI before it,
                // unlike the other writers.
                String _xsi = @"http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarFolios/AuxiliarFolios_1_3.xsd";
                w.WriteStartAttribute("xsi:schemaLocation");
                w.WriteString(_xsi.Trim());
                w.WriteEndAttribute();

                // Both arguments must be non-null. Otherwise only the root and its namespace
                // attributes are written.
                if (RepAux != null && RepAuxEspirit != null)
                {
                    // The header attributes are written exactly as in GeneraXMLRepAux, trimmed and
                    // uncleaned.
                    if (!String.IsNullOrEmpty(RepAux.Version.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Version");
                        w.WriteString(RepAux.Version.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.RFC.ToString().Trim()))
                    {
                        w.WriteStartAttribute("RFC");
                        w.WriteString(RepAux.RFC.ToString().Trim());
                        // RFC is written trimmed. Every header property must be non-null here as
                        // well.
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.Mes.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Mes");
                        w.WriteString(RepAux.Mes.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.Anio.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Anio");
                        // Anio is written as trimmed text.
                        w.WriteString(RepAux.Anio.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.TipoSolicitud.ToString().Trim()))
                    {
                        w.WriteStartAttribute("TipoSolicitud");
                        w.WriteString(RepAux.TipoSolicitud.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.NumOrden.ToString().Trim()))
                    {
                        w.WriteStartAttribute("NumOrden");
                        w.WriteString(RepAux.NumOrden.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.NumTramite.ToString().Trim()))
                    {
                        w.WriteStartAttribute("NumTramite");
                        w.WriteString(RepAux.NumTramite.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.Sello.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Sello");
                        // Sello is written trimmed, as given by the caller.
                        w.WriteString(RepAux.Sello.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.noCertificado.ToString().Trim()))
                    {
                        w.WriteStartAttribute("noCertificado");
                        w.WriteString(RepAux.noCertificado.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAux.Certificado.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Certificado");
                        w.WriteString(RepAux.Certificado.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (RepAux.DetAuxFol != null && RepAux.DetAuxFol.Count > 0)
                    {
                        // True until the element opened before the loop has been used.
                        bool _primerDetAuxFol = true;
                        // This element is opened once before the loop, and the first entry takes
                        // its attributes. Each pass of the loop closes
                        // one element, so opens and closes stay balanced.
                        w.WriteStartElement("RepAux:DetAuxFol");
                        // Example with three entries: one DetAuxFol is opened before the loop, two
                        // more are opened inside it, and each of the three passes closes one, so
                        // three opens meet three closes.
                        foreach (CLS_RepAux_DetAuxFol _detauxfol in RepAux.DetAuxFol)
                        {
                            // Only the first entry is written into this element. Later entries
                            // open their own.
                            if (_primerDetAuxFol)
                            {
                                // Clearing the flag on the first pass sends every later entry to
                                // the branch that opens its own element.
                                _primerDetAuxFol = false;

                                if (!String.IsNullOrEmpty(_detauxfol.NumUnIdenPol.ToString().Trim()))
                                {
                                    w.WriteStartAttribute("NumUnIdenPol");
                                    // The first entry's NumUnIdenPol goes onto the element opened
                                    // before the loop.
                                    w.WriteString(_detauxfol.NumUnIdenPol.ToString().Trim());
                                    w.WriteEndAttribute();
                                }

                                if (!String.IsNullOrEmpty(_detauxfol.Fecha.ToString().Trim()))
                                {
                                    w.WriteStartAttribute("Fecha");
                                    // The first entry's date is formatted as yyyy-MM-dd.
                                    w.WriteString(_detauxfol.Fecha.ToString("yyyy-MM-dd"));
                                    w.WriteEndAttribute();
                                }
                            }
                            else
                            {
                                // Later entries each open their own DetAuxFol, closed at the end
                                // of the pass.
                                w.WriteStartElement("RepAux:DetAuxFol");
                                if (!String.IsNullOrEmpty(_detauxfol.NumUnIdenPol.ToString().Trim()))
                                {
                                    w.WriteStartAttribute("NumUnIdenPol");
                                    // Later entries write the same two attributes onto their own
                                    // new element.
                                    w.WriteString(_detauxfol.NumUnIdenPol.ToString().Trim());
                                    w.WriteEndAttribute();
                                }

                                if (!String.IsNullOrEmpty(_detauxfol.Fecha.ToString().Trim()))
                                {
                                    w.WriteStartAttribute("Fecha");
                                    w.WriteString(_detauxfol.Fecha.ToString("yyyy-MM-dd"));
                                    w.WriteEndAttribute();
                                }
                            }

                            // The same CompNal list from RepAuxEspirit is scanned for every
                            // DetAuxFol. The lists on RepAux's own entries are never read, and
                            // ComprNalOtr and CompExt are not written by this method.
                            if (RepAuxEspirit.CompNal != null && RepAuxEspirit.CompNal.Count > 0)
                            {
                                foreach (CLS_RepAux_CompNal _compnal in RepAuxEspirit.CompNal)
                                {
                                    // Only CompNal entries whose trimmed NumPoliza equals this
                                    // entry's trimmed NumUnIdenPol are written under it. Entries
                                    // that match no folio are never written.
                                    if (_compnal.NumPoliza.ToString().Trim() == _detauxfol.NumUnIdenPol.ToString().Trim())
                                    {
                                        // The element is named CompNal here, not ComprNal as in
                                        // GeneraXMLRepAux.
                                        w.WriteStartElement("RepAux:CompNal");

                                        if (!String.IsNullOrEmpty(_compnal.UUID_CFDI.ToString().Trim()))
                                        {
                                            w.WriteStartAttribute("UUID_CFDI");
                                            w.WriteString(_compnal.UUID_CFDI.ToString().Trim());
                                            w.WriteEndAttribute();
                                        }

                                        if (!String.IsNullOrEmpty(_compnal.MontoTotal.ToString().Trim()))
                                        {
                                            w.WriteStartAttribute("MontoTotal");
                                            // MontoTotal is written with the default ToString().
                                            w.WriteString(_compnal.MontoTotal.ToString().Trim());
                                            w.WriteEndAttribute();
                                        }

                                        if (!String.IsNullOrEmpty(_compnal.RFC.ToString().Trim()))
                                        {
                                            w.WriteStartAttribute("RFC");
                                            w.WriteString(_compnal.RFC.ToString().Trim());
                                            w.WriteEndAttribute();
                                        }

                                        if (!String.IsNullOrEmpty(_compnal.MetPagoAux.ToString().Trim()))
                                        {
                                            w.WriteStartAttribute("MetPagoAux");
                                            // MetPagoAux is written when non-empty.
                                            w.WriteString(_compnal.MetPagoAux.ToString().Trim());
                                            w.WriteEndAttribute();
                                        }

                                        if (!String.IsNullOrEmpty(_compnal.Moneda.ToString().Trim()))
                                        {
                                            w.WriteStartAttribute("Moneda");
                                            // Moneda is written when non-empty, before TipCamb.
                                            w.WriteString(_compnal.Moneda.ToString().Trim());
                                            w.WriteEndAttribute();
                                        }

                                        if (!String.IsNullOrEmpty(_compnal.TipCambio.ToString().Trim()))
                                        {
                                            // An exchange rate whose text is exactly "0" is left
                                            // out. "0.00" or "0.0" would still be written.
                                            if (_compnal.TipCambio.ToString().Trim() != "0")
                                            {
                                                w.WriteStartAttribute("TipCamb");
                                                w.WriteString(_compnal.TipCambio.ToString().Trim());
                                                w.WriteEndAttribute();
                                            }
                                        }
                                        // Closes this receipt. If two folio entries share a
                                        // number, the matching receipts appear under both.
                                        w.WriteEndElement();
                                    }
                                }
                            }
                            // Closes the DetAuxFol used in this pass, whether it was the one
                            // opened before the loop or a new one.
                            w.WriteEndElement();
                        }
                    }
                }
                // Closes the root RepAux:RepAuxFol element.
                w.WriteEndElement();

                // Closing the writer flushes all elements into the stream.
                w.Close();

                // Copies the finished bytes, with no byte order mark.
                _buffer = m.ToArray();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Returns the whole report on success.
            return _buffer;
        }

        /// <summary>
        /// Writes the auxiliary accounts report. Like the folio reports, it is not signed here, and
        /// every header property must be non-null because ToString() is called on it.
        /// </summary>
        public byte[] GeneraXMLRepAuxCuentas(LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.CLS_AuxCts_AuxiliarCtas RepAuxCtas)
        {
            // Stays null until the report is complete.
            byte[] _buffer = null;
            try
            {
                MemoryStream m = new MemoryStream();
                XmlTextWriter w = new XmlTextWriter(m, new UTF8Encoding(false));
                //UTF8 y sin BOM

                w.WriteStartDocument();
                w.Formatting = Formatting.Indented;

                // The root uses the AuxiliarCtas prefix, which is bound by the next attribute.
                w.WriteStartElement("AuxiliarCtas:AuxiliarCtas");
                w.WriteStartAttribute("xmlns:AuxiliarCtas");
                w.WriteString(@"http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarCtas");
                w.WriteEndAttribute();
                w.WriteStartAttribute("xmlns:xsi");
                w.WriteString(@"http://www.w3.org/2001/XMLSchema-instance");
                w.WriteEndAttribute();

                // The namespace URI and the schema file are separated by one space.
                String _xsi = @"http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarCtas http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/AuxiliarCtas/AuxiliarCtas_1_3.xsd";
                w.WriteStartAttribute("xsi:schemaLocation");
                w.WriteString(_xsi.Trim());
                w.WriteEndAttribute();

                // A null report gives only the root element and its namespace attributes.
                if (RepAuxCtas != null)
                {
                    if (!String.IsNullOrEmpty(RepAuxCtas.Version.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Version");
                        // Version is trimmed and written without cleaning.
                        w.WriteString(RepAuxCtas.Version.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAuxCtas.RFC.ToString().Trim()))
                    {
                        w.WriteStartAttribute("RFC");
                        w.WriteString(RepAuxCtas.RFC.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAuxCtas.Mes.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Mes");
                        w.WriteString(RepAuxCtas.Mes.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAuxCtas.Anio.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Anio");
                        // Anio is written as trimmed text.
                        w.WriteString(RepAuxCtas.Anio.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAuxCtas.TipoSolicitud.ToString().Trim()))
                    {
                        w.WriteStartAttribute("TipoSolicitud");
                        w.WriteString(RepAuxCtas.TipoSolicitud.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAuxCtas.NumOrden.ToString().Trim()))
                    {
                        w.WriteStartAttribute("NumOrden");
                        w.WriteString(RepAuxCtas.NumOrden.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAuxCtas.NumTramite.ToString().Trim()))
                    {
                        w.WriteStartAttribute("NumTramite");
                        w.WriteString(RepAuxCtas.NumTramite.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAuxCtas.Sello.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Sello");
                        // Sello is written trimmed, as given.
                        w.WriteString(RepAuxCtas.Sello.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAuxCtas.noCertificado.ToString().Trim()))
                    {
                        w.WriteStartAttribute("noCertificado");
                        w.WriteString(RepAuxCtas.noCertificado.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (!String.IsNullOrEmpty(RepAuxCtas.Certificado.ToString().Trim()))
                    {
                        w.WriteStartAttribute("Certificado");
                        w.WriteString(RepAuxCtas.Certificado.ToString().Trim());
                        w.WriteEndAttribute();
                    }

                    if (RepAuxCtas.Cuenta != null && RepAuxCtas.Cuenta.Count > 0)
                    {
                        // Accounts are written in list order, each one with its own detail lines.
                        foreach (CLS_AuxCts_Cuenta _cuenta in RepAuxCtas.Cuenta)
                        {
                            // One Cuenta element per account. Its DetalleAux children are written
                            // after the account's attributes.
                            w.WriteStartElement("AuxiliarCtas:Cuenta");
                            if (!String.IsNullOrEmpty(_cuenta.NumCta.ToString().Trim()))
                            {
                                w.WriteStartAttribute("NumCta");
                                // NumCta is the first account attribute, written trimmed.
                                w.WriteString(_cuenta.NumCta.ToString().Trim());
                                w.WriteEndAttribute();
                            }

                            if (!String.IsNullOrEmpty(_cuenta.DesCta.ToString().Trim()))
                            {
                                w.WriteStartAttribute("DesCta");
                                // DesCta is written as given and trimmed. It is never cleaned
                                // here.
                                w.WriteString(_cuenta.DesCta.ToString().Trim());
                                w.WriteEndAttribute();
                            }

                            if (!String.IsNullOrEmpty(_cuenta.SaldoIni.ToString().Trim()))
                            {
                                w.WriteStartAttribute("SaldoIni");
                                // Balances use the default ToString() with the current culture,
                                // not "F2".
                                w.WriteString(_cuenta.SaldoIni.ToString().Trim());
                                w.WriteEndAttribute();
                            }

                            if (!String.IsNullOrEmpty(_cuenta.SaldoFin.ToString().Trim()))
                            {
                                w.WriteStartAttribute("SaldoFin");
                                // SaldoFin, like SaldoIni, uses the default ToString() with the
                                // current culture.
                                w.WriteString(_cuenta.SaldoFin.ToString().Trim());
                                w.WriteEndAttribute();
                            }

                            if (_cuenta.DetalleAux != null && _cuenta.DetalleAux.Count > 0)
                            {
                                foreach (CLS_AuxCts_DetalleAux _detalleaux in _cuenta.DetalleAux)
                                {
                                    // Each detail line is a child of its account, written after
                                    // the account's attributes.
                                    w.WriteStartElement("AuxiliarCtas:DetalleAux");
                                    if (!String.IsNullOrEmpty(_detalleaux.Fecha.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("Fecha");
                                        // Detail dates use the same yyyy-MM-dd format as the other
                                        // reports.
                                        w.WriteString(_detalleaux.Fecha.ToString("yyyy-MM-dd").Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_detalleaux.NumUnIdenPol.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("NumUnIdenPol");
                                        // NumUnIdenPol links the detail line to an entry
                                        // identifier.
                                        w.WriteString(_detalleaux.NumUnIdenPol.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_detalleaux.Concepto.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("Concepto");
                                        // Concepto is written trimmed but not cleaned, so inner
                                        // line breaks remain.
                                        w.WriteString(_detalleaux.Concepto.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_detalleaux.Debe.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("Debe");
                                        // Debe and Haber also use the default ToString(), so
                                        // decimals are not fixed.
                                        w.WriteString(_detalleaux.Debe.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    if (!String.IsNullOrEmpty(_detalleaux.Haber.ToString().Trim()))
                                    {
                                        w.WriteStartAttribute("Haber");
                                        // Haber uses the same default formatting as Debe.
                                        w.WriteString(_detalleaux.Haber.ToString().Trim());
                                        w.WriteEndAttribute();
                                    }

                                    // Closes this detail line before the next one.
                                    w.WriteEndElement();
                                }
                            }
                            // Closes the Cuenta after all its detail lines.
                            w.WriteEndElement();
                        }
                    }
                }
                // Closes the root after every account.
                w.WriteEndElement();

                w.Close();

                // Copies the bytes of the finished report.
                _buffer = m.ToArray();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Returns the whole report, or the method has already thrown.
            return _buffer;
        }

        /// <summary>
        /// Anexa Campos a la cadena original 
        /// </summary>
        /// <param name="field">Dato a ser Anexado a la cadena original que alimenta el SELLO</param>
        private void AddToList(string field)
        {
            // Empty and null values are never added, so an optional field leaves no empty slot
            // between separators. Without this, "A", "" and "B" would give "||A||B||" instead of
            // "||A|B||".
            if (!String.IsNullOrEmpty(field))
            {
                // The value is trimmed as it is stored, so blanks at either end never reach the
                // signed chain.
                _fields.Add(field.Trim());
            }
        }

        /// <summary>
        /// Metodo que remplaza los Caracteres No Validos de la Cadena, para evitar Rechazos
        /// </summary>
        /// <param name="Field">Campo de Control</param>
        /// <returns>Campo valido</returns>
        public string EliminaCaracteresEspeciales(string Field)
        {
            // Null and empty input are returned unchanged, so callers may pass optional fields
            // without checking them first.
            if (!String.IsNullOrEmpty(Field))
            {
                // A pipe is removed, not turned into a space, because it is the chain separator.
                // "A|B" becomes "AB".
                Field = Field.Replace("|", "");
                // Tabs, line breaks, form feeds and null characters become spaces, so the words
                // around them stay apart.
                Field = Field.Replace("\t", " ");
                // A vertical tab is replaced with a space, like the other control characters.
                Field = Field.Replace("\v", " ");
                // A "\r\n" pair turns into two spaces, because "\r" is replaced next, and the loop
                // below reduces them to one.
                Field = Field.Replace("\n", " ");
                Field = Field.Replace("\r", " ");
                Field = Field.Replace("\f", " ");
                // A null character also becomes a space, so it never reaches the chain or the XML
                // text.
                Field = Field.Replace("\0", " ");

                //Despues de Eliminar los Caracteres No Validos, hace el TRIM
                Field = Field.Trim();

                //Remplaza DOBLE ESPACIO con SIMPLE ESPACIO
                while (Field.Contains("  "))
                {
                    // A single Replace pass can leave doubles behind, so the loop repeats. Four
                    // spaces become two and then one; three spaces become two and then one.
                    Field = Field.Replace("  ", " ");
                }
            }
            // Example: "  x|y\t\tz " becomes "xy z".
            return Field;
        }
    }
}

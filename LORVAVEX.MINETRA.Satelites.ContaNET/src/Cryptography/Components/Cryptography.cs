// Stand-in for the outside library Cryptography.Components (FirebirdCryptography), as the SAT XML
// handlers call it: the key file is the certificate's RSA key in XML form (as CLS_CertificadoBAL
// restores it), optionally with a <NotAfter> element giving the certificate's expiry date.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;

namespace Cryptography.Components
{
    public class FirebirdCryptography
    {
        public int PrivateKeySize { get; set; }

        /// <summary>Seal: base64 RSA-SHA1 (PKCS#1) signature of the UTF-8 text.</summary>
        public string EncryptDataSHA1(string Data, string KeyFile)
        {
            using (var rsa = new RSACryptoServiceProvider(PrivateKeySize > 0 ? PrivateKeySize : 2048))
            {
                rsa.FromXmlString(File.ReadAllText(KeyFile));
                return Convert.ToBase64String(rsa.SignData(Encoding.UTF8.GetBytes(Data ?? ""), new SHA1CryptoServiceProvider()));
            }
        }

        /// <summary>Expiry date held in the key file; DateTime.MaxValue when the file records none.</summary>
        public DateTime GetDateOfExpiry(string KeyFile)
        {
            var e = XDocument.Load(KeyFile).Root?.Element("NotAfter");
            return e == null ? DateTime.MaxValue : DateTime.Parse(e.Value);
        }
    }
}

/*
 * Builds CMS signed files with BouncyCastle for the viewer's tests. The static constructor first
 * creates a test CA key, writes the CA certificate and an empty CRL into a private certificate
 * store, and points XDG_CONFIG_HOME at that store. Sign then issues a new 1024-bit RSA key and
 * certificate for each signer name, adds shared signed attributes, and embeds the content.
 * Optionally it rebuilds the signer set so that the last signer carries a timestamp token from
 * TimeStamp. The fixed times and the cargo XML are public so tests can compare the form's output
 * with them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography.Pkcs;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.Pkcs;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Tsp;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Store;
using Attribute = Org.BouncyCastle.Asn1.Cms.Attribute;
using AttributeTable = Org.BouncyCastle.Asn1.Cms.AttributeTable;
using Time = Org.BouncyCastle.Asn1.Cms.Time;

namespace P7SViewer
{
    // Makes the tests' signed files: signers issued by a test CA that Mono's store trusts, or
    // self-signed ones; an optional RFC 3161 timestamp token on the last signer, made by a test TSA.
    static class SignedFiles
    {
        /// <summary>
        /// Placed in every signer's signed attributes as the signing time.
        /// </summary>
        public static readonly DateTime SigningTime = new DateTime(2026, 1, 2, 3, 4, 5, DateTimeKind.Utc);
        /// <summary>
        /// Used as the token's generation time, a different instant from SigningTime, so a test can
        /// tell which date the viewer shows.
        /// </summary>
        public static readonly DateTime TimeStampTime = new DateTime(2026, 1, 2, 3, 5, 0, DateTimeKind.Utc);
        /// <summary>
        /// Each field here has a matching line the tests expect in the XML text box, and the
        /// fraction of the tracking date is dropped when it is shown.
        /// </summary>
        public const string Cargo = "<Cargo><CargoID>C-17</CargoID>"
            + "<sender><username>alice</username><fullname>Alice Sender</fullname></sender>"
            + "<recipient><username>bob</username><fullname>Bob Recipient</fullname></recipient>"
            + "<Tracking><TrackingID>T-9</TrackingID><TrackingDescription>Delivered</TrackingDescription>"
            + "<TrackingDate>2026-03-04T05:06:07.123</TrackingDate></Tracking></Cargo>";

        static readonly SecureRandom random = new SecureRandom();
        /// <summary>
        /// Static field initializers run before the static constructor body, so caKey already
        /// exists when the CA certificate and CRL are signed.
        /// </summary>
        static readonly AsymmetricCipherKeyPair caKey = NewKey();

        // Trusts the test CA in a store of the tests' own (XDG_CONFIG_HOME, read when the first
        // chain is built), with an empty CRL so that revocation can be checked.
        static SignedFiles()
        {
            string config = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            string certs = Path.Combine(config, ".mono", "certs");
            Directory.CreateDirectory(Path.Combine(certs, "Trust"));
            Directory.CreateDirectory(Path.Combine(certs, "CA"));
            // The variable is set for the whole test process, so every later chain build in it
            // sees this store.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config);
            // trusted false with the CA's own key makes this certificate self-signed as "Test CA",
            // marked as a CA by a critical BasicConstraints extension.
            File.WriteAllBytes(Path.Combine(certs, "Trust", "ca.cer"),
                NewCertificate("Test CA", caKey, DateTime.UtcNow.AddYears(1), false, X509Extensions.BasicConstraints, new BasicConstraints(true)).GetEncoded());
            // The CRL has no entries, is signed by the CA key, and is current from a day back to a
            // year ahead, so a revocation check finds nothing revoked.
            X509V2CrlGenerator crl = new X509V2CrlGenerator();
            crl.SetIssuerDN(new X509Name("CN=Test CA"));
            crl.SetThisUpdate(DateTime.UtcNow.AddDays(-1));
            crl.SetNextUpdate(DateTime.UtcNow.AddYears(1));
            File.WriteAllBytes(Path.Combine(certs, "CA", "ca.crl"), crl.Generate(new Asn1SignatureFactory("SHA256WITHRSA", caKey.Private)).GetEncoded());
        }

        static AsymmetricCipherKeyPair NewKey()
        {
            RsaKeyPairGenerator generator = new RsaKeyPairGenerator();
            // The 1024-bit size is what the tests expect as "RSA 1024".
            generator.Init(new KeyGenerationParameters(random, 1024));
            return generator.GenerateKeyPair();
        }

        // Issued by the test CA when trusted, else self-signed; extension, if any, is critical.
        static X509Certificate NewCertificate(string name, AsymmetricCipherKeyPair key, DateTime notAfter, bool trusted, DerObjectIdentifier extension, Asn1Encodable value)
        {
            X509V3CertificateGenerator generator = new X509V3CertificateGenerator();
            // SecureRandom.Next excludes its upper bound, so serials fall in 1 to int.MaxValue -
            // 1.
            generator.SetSerialNumber(BigInteger.ValueOf(random.Next(1, int.MaxValue)));
            // When trusted, the issuer name equals the CA certificate's subject, so a chain can be
            // built to it.
            generator.SetIssuerDN(new X509Name("CN=" + (trusted ? "Test CA" : name)));
            generator.SetSubjectDN(new X509Name("CN=" + name));
            // Starting two days back lets a notAfter of yesterday give a certificate that is
            // already expired.
            generator.SetNotBefore(DateTime.UtcNow.AddDays(-2));
            generator.SetNotAfter(notAfter);
            generator.SetPublicKey(key.Public);
            if (extension != null)
            {
                generator.AddExtension(extension, true, value);
            }
            // Signed with the CA key when trusted, and with the subject's own key otherwise.
            return generator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", (trusted ? caKey : key).Private));
        }

        // Signs content with one signer per name, DER encoded; documentName may be null.
        public static byte[] Sign(string content, string documentName, bool timeStampLast, DateTime notAfter, bool trusted, params string[] signers)
        {
            CmsSignedDataGenerator generator = new CmsSignedDataGenerator();
            List<X509Certificate> certificates = new List<X509Certificate>();
            // One vector is shared by every signer, so all signers carry the same signing time and
            // document name.
            Asn1EncodableVector attributes = new Asn1EncodableVector(new Attribute(CmsAttributes.SigningTime, new DerSet(new Time(SigningTime))));
            if (documentName != null)
            {
                // The name is encoded with .NET's Pkcs9DocumentName and reparsed into a
                // BouncyCastle object, then stored under the attribute type given here.
                attributes.Add(new Attribute(new DerObjectIdentifier("1.3.6.1.4.1.311.88.2.1"), new DerSet(Asn1Object.FromByteArray(new Pkcs9DocumentName(documentName).RawData))));
            }
            foreach (string name in signers)
            {
                AsymmetricCipherKeyPair key = NewKey();
                X509Certificate certificate = NewCertificate(name, key, notAfter, trusted, null, null);
                certificates.Add(certificate);
                // Each signer uses SHA-256 with the shared signed attributes and no unsigned
                // attributes.
                generator.AddSigner(key.Private, certificate, CmsSignedGenerator.DigestSha256, new AttributeTable(attributes), null);
            }
            // All signer certificates are embedded so the viewer can find each signer's
            // certificate in the file.
            generator.AddCertificates(X509StoreFactory.Create("Certificate/Collection", new X509CollectionStoreParameters(certificates)));
            // true encapsulates the content, which is what lets a test edit it inside the file.
            CmsSignedData signed = generator.Generate(new CmsProcessableByteArray(System.Text.Encoding.UTF8.GetBytes(content)), true);
            if (!timeStampLast) return signed.GetEncoded();

            List<SignerInformation> signerInfos = new List<SignerInformation>();
            foreach (SignerInformation signer in signed.GetSignerInfos().GetSigners())
            {
                // Only the signer whose ID matches the last certificate gets a timestamp token as
                // an unsigned attribute, computed over its signature value. The others are kept
                // unchanged.
                signerInfos.Add(!signer.SignerID.Match(certificates[certificates.Count - 1]) ? signer : SignerInformation.ReplaceUnsignedAttributes(signer, new AttributeTable(new Asn1EncodableVector(
                    new Attribute(PkcsObjectIdentifiers.IdAASignatureTimeStampToken, new DerSet(Asn1Object.FromByteArray(TimeStamp(signer.GetSignature()))))))));
            }
            // The signed data is rebuilt with the new signer set, since SignerInformation objects
            // are not changed in place.
            return CmsSignedData.ReplaceSigners(signed, new SignerInformationStore(signerInfos)).GetEncoded();
        }

        static byte[] TimeStamp(byte[] signature)
        {
            AsymmetricCipherKeyPair key = NewKey();
            // The TSA certificate is self-signed and carries the critical timestamping extended
            // key usage, which BouncyCastle's token generator checks.
            X509Certificate certificate = NewCertificate("Test TSA", key, DateTime.UtcNow.AddYears(1), false, X509Extensions.ExtendedKeyUsage, new ExtendedKeyUsage(KeyPurposeID.IdKPTimeStamping));
            TimeStampTokenGenerator generator = new TimeStampTokenGenerator(key.Private, certificate, TspAlgorithms.Sha256, "1.2.3.4");
            generator.SetCertificates(X509StoreFactory.Create("Certificate/Collection", new X509CollectionStoreParameters(new[] { certificate })));
            TimeStampRequestGenerator requestGenerator = new TimeStampRequestGenerator();
            // Asks for the TSA certificate to be included in the token.
            requestGenerator.SetCertReq(true);
            // The message imprint is the SHA-256 of the signer's signature bytes, so the token
            // covers that signature.
            TimeStampRequest request = requestGenerator.Generate(TspAlgorithms.Sha256, DigestUtilities.CalculateDigest("SHA256", signature));
            // The token uses serial 1 and the fixed TimeStampTime, so the tests can predict the
            // date it carries.
            return generator.Generate(request, BigInteger.One, TimeStampTime).GetEncoded();
        }
    }
}

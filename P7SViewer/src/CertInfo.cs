/*
 * Pulls display details out of a CMS signer and out of an XML file. SignerInformations reads
 * everything once in its constructor from a SignerInfo. It takes names from the certificate, the
 * signing time, document name and description from signed attributes, and the time-stamp time and
 * authority from an unsigned attribute. Each step falls back to a placeholder text on failure, so
 * a bad field does not abort construction. XMLInfo loads an XML file and copies the text of a few
 * known parent/child element pairs into public fields, while SignerStatus supplies the shared
 * placeholder and status texts from StringEN.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto.Tls;
using System.Runtime.Remoting.Messaging;
using Org.BouncyCastle.Crypto.Prng;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Tsp;

namespace P7SViewer
{
    /// <summary>
    /// Holds a read-only snapshot of one signer; all fields are filled in the constructor and
    /// exposed only through getters.
    /// </summary>
    public class SignerInformations
    {
        private string subjectName;
        private string certificateIssuer;
        private string signingDate;
        private string documentName;
        private string signingReason;
        private string signingAlgorithm;
        private X509Certificate2 certificate;
        private string certificateValid;
        private string tsaServer;

        public SignerInformations(SignerInfo sc)
        {
            //Subject Name
            try {subjectName = sc.Certificate.GetNameInfo(X509NameType.SimpleName,false);}
            catch {subjectName = SignerStatus.InformationUnknown;}


            //Certificate Issuer
            try {certificateIssuer = sc.Certificate.GetNameInfo(X509NameType.SimpleName, true);}
            catch {certificateIssuer = SignerStatus.InformationUnknown;}


            //Signing Date
            try{
            // The default is set inside the try so the field holds the placeholder even if
            // enumerating the attributes throws.
            signingDate = SignerStatus.InformationUnknown;
            foreach (CryptographicAttributeObject o in sc.SignedAttributes)
            {
                try {
                // Only the first value of each attribute is inspected, matched by its runtime type
                // name; errors on one attribute are swallowed and the loop moves on, and the first
                // match wins via break.
                if (o.Values[0].GetType().ToString().Contains("Pkcs.Pkcs9SigningTime"))
                {
                    Pkcs9SigningTime t = new Pkcs9SigningTime(o.Values[0].RawData);
                    // Converted to local time and formatted with the current culture.
                    DateTime timeLocal = TimeZone.CurrentTimeZone.ToLocalTime(t.SigningTime);
                    signingDate = timeLocal.ToString();
                    break;
                }
                } catch{}
            }
            }catch {}


            //Signed Document Name
            try{
            documentName = SignerStatus.InformationUnknown;
            foreach (CryptographicAttributeObject o in sc.SignedAttributes)
            {
                try {
                // Same matching pattern as the signing time; if nothing matches, the placeholder
                // set just above remains.
                if (o.Values[0].GetType().ToString().Contains("Pkcs.Pkcs9DocumentName"))
                {
                    Pkcs9DocumentName t = new Pkcs9DocumentName(o.Values[0].RawData);
                    documentName = t.DocumentName;
                    break;
                }
                } catch{}
            }
            }catch {}


            //Signing Date e TSA Server
            try
            {
                // This step runs after the signed-attribute signing time, so when a time-stamp
                // token is present its generation time replaces that value.
                tsaServer = StringEN.listViewSignedFilePropertiesTSAServerNotAvailable;               

                foreach (CryptographicAttributeObject o in sc.UnsignedAttributes)
                {
                    if (o.Oid.Value == "1.2.840.113549.1.9.16.2.14")
                    {
                        // If building the token throws, the outer catch ends the loop and
                        // tsaServer keeps the not-available text set above.
                        TimeStampToken tst = new TimeStampToken(new CmsSignedData(o.Values[0].RawData));
                        try {
                            DateTime timeLocal = TimeZone.CurrentTimeZone.ToLocalTime(tst.TimeStampInfo.GenTime);
                            signingDate = timeLocal.ToString();
                        } catch {}

                        // The same attribute bytes are decoded again as SignedCms only to reach
                        // the certificate collection carried in the token.
                        SignedCms s = new SignedCms();
                        s.Decode(o.Values[0].RawData);
                        try{
                            // Prefers the second certificate in the token; with only one
                            // certificate the index error falls back to the first, and if that
                            // also fails the outer catch leaves the earlier value.
                            tsaServer = s.Certificates[1].GetNameInfo(X509NameType.SimpleName, false);
                        }catch { tsaServer = s.Certificates[0].GetNameInfo(X509NameType.SimpleName, false); }
                    }
                }
            }
            catch { }
                         


            //Signing Reason
            try{
              signingReason = SignerStatus.InformationUnknown;
              foreach (CryptographicAttributeObject o in sc.SignedAttributes)
                {
                try {
               // Same matching pattern; the description attribute is what gets shown as the
               // signing reason.
               if (o.Values[0].GetType().ToString().Contains("Pkcs9DocumentDescription"))
                {
                    Pkcs9DocumentDescription t = new Pkcs9DocumentDescription(o.Values[0].RawData);
                    signingReason = t.DocumentDescription;
                    break;
                }
                } catch{}
            }
            }catch {}

            
            //Signing Digest and Crypto Algorithm
            try{
                Oid oid = new Oid(sc.Certificate.GetKeyAlgorithm());
                // Friendly name of the key algorithm OID followed by the key size in bits, e.g.
                // "RSA 2048"; any exception gives the placeholder.
                signingAlgorithm =  oid.FriendlyName + " " + sc.Certificate.PublicKey.Key.KeySize.ToString();
            } catch {signingAlgorithm = SignerStatus.InformationUnknown;}


            //Certificate
            try{certificate = sc.Certificate;}catch {}


            //Certificate is Valid?
            try{certificateValid = isValid(certificate); }catch { certificateValid = SignerStatus.CertificateStatusNotValid; }
        }
        
        /// <summary>
        /// Returns valid only if now is before NotAfter, NotBefore lies at least 12 hours in the
        /// past, and a chain builds with the default X509Chain policy. E.g. NotBefore 10:00 and now
        /// 20:00 gives 08:00 &lt; 10:00, so not valid.
        /// </summary>
        private string isValid(X509Certificate2 certificate)
        {
            try
            {
                if (DateTime.Now > certificate.NotAfter) return SignerStatus.CertificateStatusNotValid;
                if ((DateTime.Now).AddHours(-12) < certificate.NotBefore) return SignerStatus.CertificateStatusNotValid;
                if (!new X509Chain().Build(certificate)) return SignerStatus.CertificateStatusNotValid;
                return SignerStatus.CertificateStatusValid;
            }
            catch { return SignerStatus.CertificateStatusNotValid; }
        }

        public string SubjectName        {            get             {                return subjectName;            }        }
        public string CertificateIssuer        {            get             {                return certificateIssuer;            }        }
        public string SigningDate        {            get { return signingDate; }        }
        public string TSAServer        {            get { return tsaServer; }        }
        public string DocumentName        {            get { return documentName; }        }
        public string SigningReason        {            get { return signingReason; }        }
        public string SigningAlgorithm        {            get { return signingAlgorithm; }        }
        public X509Certificate2 Certificate        {            get { return certificate; }        }
        public string CertificateValid        {            get { return certificateValid; }        }
    }

    /// <summary>
    /// Each field stays null when its matching element is absent.
    /// </summary>
    public class XMLInfo
    {
            public string cargoID;
            public string senderUN;
            public string senderFN;
            public string recipientUN;
            public string recipientFN;
            public string trackingID;
            public string trackingDesc;
            public string trackingDate;

        public XMLInfo(string filename)
        { 

            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            // With no resolver, external DTDs or entities referenced by the file are not fetched;
            // Load errors are not caught and reach the caller.
            doc.XmlResolver = null;
            doc.Load(filename);
            System.Xml.XmlElement root = doc.DocumentElement;
            // "*" returns every descendant element of the root in document order, so when a pair
            // occurs more than once the last occurrence wins.
            System.Xml.XmlNodeList elemList = root.GetElementsByTagName("*");
            foreach (System.Xml.XmlNode n in elemList)
            {
                // An element matches only by its own name together with its direct parent's name,
                // so username under sender and username under recipient land in different fields.
                if (n.Name == "CargoID" && n.ParentNode.Name == "Cargo") cargoID = n.InnerText.Trim();
                if (n.Name == "username" && n.ParentNode.Name =="sender") senderUN = n.InnerText.Trim();
                if (n.Name == "fullname" && n.ParentNode.Name == "sender") senderFN = n.InnerText.Trim();
                if (n.Name == "username" && n.ParentNode.Name == "recipient") recipientUN = n.InnerText.Trim();
                if (n.Name == "fullname" && n.ParentNode.Name == "recipient") recipientFN = n.InnerText.Trim();                
                if (n.Name == "TrackingID" && n.ParentNode.Name == "Tracking") trackingID = n.InnerText.Trim();
                if (n.Name == "TrackingDate" && n.ParentNode.Name == "Tracking") trackingDate = n.InnerText.Trim();
                if (n.Name == "TrackingDescription" && n.ParentNode.Name == "Tracking") trackingDesc = n.InnerText.Trim();
            }
        }
    }
       

    // SignerStatus
    // An useful struct to store some strings.
    public struct SignerStatus
    {
        /// <summary>
        /// Each getter reads StringEN on every access rather than caching, so the text follows
        /// whatever StringEN returns at that moment.
        /// </summary>
        public static string FileIsSignedOK
        {
            get
            {
                return StringEN.SignerStatusFileIsSignedOK;
            }
        }

        public static string CertificateStatusValid
        {
            get
            {
                return StringEN.SignerStatusCertificateStatusValid;
            }
        }

        public static string CertificateStatusNotValid
        {
            get { return StringEN.SignerStatusCertificateStatusNotValid; }
        }


        public static string InformationUnknown
        {
            get
            {
                return StringEN.SignerStatusInformationUnknown;
            }
        }

    }
}

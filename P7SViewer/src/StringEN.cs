/*
 * Holds every user-visible text of the viewer as a public static field, with English defaults.
 * Init can overwrite these fields from a "name=value" file by matching each name against the
 * ApplicationStrings enum and setting the field of the same name through reflection. Because the
 * fields are static and writable, a change made by Init lasts for the rest of the process. It
 * shows only in texts read after the call.
 */
using System;
using System.IO;

namespace P7SViewer
{
    // The texts of the window and its boxes, one for each member of ApplicationStrings.
    // English unless Init finds a language file.
    public static class StringEN
    {
        public static string formP7SSigner = "P7S Viewer Demo";
        public static string labelSource = "Source file:";
        public static string labelNoFileSelected = "<no file selected>";
        public static string groupBoxSigners = "Details about signed file";
        public static string labelSigners = "Signers:";
        public static string buttonShowCertificate = "Show certificate";
        public static string buttonOpenUnsignedFile = "Open unsigned file";
        public static string buttonSaveUnsignedFile = "Save unsigned file";
        public static string buttonQuit = "&Quit";
        public static string toolStripSelectedFile = "Selected file: ";
        public static string signedFileInfoNotValid = "The file is not a valid signed file: ";
        public static string messageIntegrityOK = "The signed content is intact";
        public static string listViewSignedFilePropertiesIssuer = "Issuer";
        public static string listViewSignedFilePropertiesSubjectName = "Subject";
        public static string listViewSignedFilePropertiesSigningDate = "Signing date";
        public static string listViewSignedFilePropertiesSigningAlgorithm = "Algorithm";
        public static string listViewSignedFilePropertiesSignedDocumentName = "Signed document name";
        public static string listViewSignedFilePropertiesTSAServer = "TSA server";
        public static string listViewSignedFilePropertiesTSAServerNotAvailable = "Not available";
        public static string listViewSignedFilePropertiesCertificateStatus = "Certificate status";
        public static string listViewIntegrityPropertiesCertificateStatus = "Integrity";
        public static string MessageBoxError = "Error";
        public static string MessageBoxWarning = "Warning";
        public static string MessageBoxInformation = "Information";
        public static string MessageBoxSaveP7SUnsignedFile = "The unsigned file was saved.";
        public static string SignerStatusFileIsSignedOK = "The file is signed";
        public static string SignerStatusCertificateStatusValid = "Valid";
        public static string SignerStatusCertificateStatusNotValid = "Not valid";
        public static string SignerStatusInformationUnknown = "Unknown";
        public static string openP7SUnsignedFileTitle = "Open signed file";
        public static string saveP7SUnsignedFileTitle = "Save unsigned file";
        /// <summary>
        /// WinForms filter strings are pairs of description and pattern, separated by '|'.
        /// </summary>
        public static string saveP7SUnsignedFileFilterAll = "All files (*.*)|*.*";
        public static string saveP7SUnsignedFileFilterFileType = "Files ";
        public static string openP7SSignedFileFilter = "Signed files (*.p7s)|*.p7s|All files (*.*)|*.*";
        public static string smimeDialogWarning = "smime.p7s is the signature of an e-mail message: its signed content is the message, not a document.";
        public static string cargoID = "Cargo ID: ";
        public static string senderUN = "Sender user name: ";
        public static string senderFN = "Sender full name: ";
        public static string recipientUN = "Recipient user name: ";
        public static string recipientFN = "Recipient full name: ";
        public static string trackingID = "Tracking ID: ";
        public static string trackingDesc = "Description: ";
        public static string trackingDateTime = "Date: ";
        public static string invalidXMLFile = "The signed content is not a valid XML file.";

        // Reads lines "name=value", name being a member of ApplicationStrings.
        public static void Init(string path)
        {
            // With no language file the English defaults stay, and no error is raised.
            if (!File.Exists(path)) return;
            foreach (string line in File.ReadAllLines(path))
            {
                // Only the first '=' splits the line, so a value may itself contain '='. For
                // example, "a=b=c" gives the name "a" and the value "b=c".
                int separator = line.IndexOf('=');
                // A line with no '=' (IndexOf -1) or starting with '=' (IndexOf 0) gets an empty
                // name, which matches no member, so the line is skipped. Spaces around the name
                // are trimmed.
                string name = separator > 0 ? line.Substring(0, separator).Trim() : "";
                // The match is case-sensitive, and names that are not enum members are ignored. If
                // a name appears more than once, the later line wins.
                if (Enum.IsDefined(typeof(ApplicationStrings), name))
                {
                    // Assumes each ApplicationStrings member has a public static field of the same
                    // name; the null target is used because the field is static. The value is
                    // stored untrimmed, so spaces after '=' are kept.
                    typeof(StringEN).GetField(name).SetValue(null, line.Substring(separator + 1));
                }
            }
        }
    }
}

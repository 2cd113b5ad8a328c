/*
 * Drives the real viewer form in xUnit by constructing it with a file path, the way Main does for
 * a command-line argument. The tests then read its controls by name and compare their texts with
 * the StringEN fields. Each test writes its own signed files, made by SignedFiles, into a
 * per-instance temporary folder that Dispose removes. ClosingBoxes runs a step while a UI timer
 * closes any modal window that step opens, and it records their captions. This lets the tests
 * assert which error boxes appear without blocking. One test changes StringEN statics and restores
 * them afterwards.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace P7SViewer
{
    // Opens FormP7SViewer as the program does for a file argument ("%1"), under the X
    // display that .ci/run starts, and reads what its controls show.
    public class FormP7SViewerTests : IDisposable
    {
        /// <summary>
        /// xUnit creates a new instance for each test, so every test gets a fresh random folder.
        /// </summary>
        readonly string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

        public FormP7SViewerTests()
        {
            Directory.CreateDirectory(folder);
        }

        public void Dispose()
        {
            // The folder is deleted recursively, including every file written through Write.
            Directory.Delete(folder, true);
        }

        string Write(string name, byte[] data)
        {
            string path = Path.Combine(folder, name);
            File.WriteAllBytes(path, data);
            return path;
        }

        // Runs action, closing each message box it opens; returns the boxes' captions.
        static List<string> ClosingBoxes(Action action)
        {
            List<string> captions = new List<string>();
            // A WinForms timer ticks through the UI message loop. It can fire while the action is
            // blocked inside a modal box's own loop, and it stops once the using block disposes
            // it.
            using (Timer timer = new Timer { Interval = 100 })
            {
                timer.Tick += (sender, e) =>
                {
                    // ToList copies the modal forms first, because Close removes forms from
                    // Application.OpenForms while the loop would still be enumerating it.
                    foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                    {
                        // Captions are recorded in the order the boxes are found, so a test can
                        // assert both which boxes appeared and how many.
                        captions.Add(box.Text);
                        box.Close();
                    }
                };
                timer.Start();
                action();
            }
            return captions;
        }

        static T Control<T>(Form form, string name) where T : Control
        {
            // Searches nested children too. The first match is taken, and a missing name or the
            // wrong type throws.
            return (T)form.Controls.Find(name, true)[0];
        }

        static Dictionary<string, string> Properties(Form form)
        {
            // Maps each row's first column to its second column, or to null when the row has only
            // one. Duplicate first-column texts would make ToDictionary throw.
            return Control<ListView>(form, "listViewSignedFileProperties").Items.Cast<ListViewItem>()
                .ToDictionary(i => i.Text, i => i.SubItems.Count > 1 ? i.SubItems[1].Text : null);
        }

        [Fact]
        public void ShowsSignersPropertiesAndContentOfSignedFile()
        {
            // Two trusted signers over the cargo XML, with certificates valid for a year, and a
            // timestamp token only on the last signer.
            string path = Write("cargo.p7s", SignedFiles.Sign(SignedFiles.Cargo, "cargo.xml", true, DateTime.UtcNow.AddYears(1), true, "Alice Signer", "Bob Signer"));
            FormP7SViewer form = null;

            // Assigning inside the lambda keeps the form for the using block, while ClosingBoxes
            // confirms that opening a valid file shows no box.
            Assert.Empty(ClosingBoxes(() => form = new FormP7SViewer(path)));
            using (form)
            {
                ComboBox signers = Control<ComboBox>(form, "comboBoxSigners");
                // The names are sorted before comparing, so the test does not depend on the order
                // in which the signers are listed.
                Assert.Equal(new[] { "Alice Signer", "Bob Signer" }, signers.Items.Cast<string>().OrderBy(n => n));
                signers.SelectedIndex = signers.Items.IndexOf("Alice Signer");
                Dictionary<string, string> first = Properties(form);
                Assert.Equal("Test CA", first[StringEN.listViewSignedFilePropertiesIssuer]);
                Assert.Equal("Alice Signer", first[StringEN.listViewSignedFilePropertiesSubjectName]);
                // Both sides use the current culture's default DateTime format, so the comparison
                // holds in any locale.
                Assert.Equal(SignedFiles.SigningTime.ToLocalTime().ToString(), first[StringEN.listViewSignedFilePropertiesSigningDate]);
                Assert.Equal(StringEN.listViewSignedFilePropertiesTSAServerNotAvailable, first[StringEN.listViewSignedFilePropertiesTSAServer]);
                Assert.Equal("RSA 1024", first[StringEN.listViewSignedFilePropertiesSigningAlgorithm]);
                Assert.Equal("cargo.xml", first[StringEN.listViewSignedFilePropertiesSignedDocumentName]);
                Assert.Equal(StringEN.SignerStatusCertificateStatusValid, first[StringEN.listViewSignedFilePropertiesCertificateStatus]);
                Assert.Equal(StringEN.messageIntegrityOK, first[StringEN.listViewIntegrityPropertiesCertificateStatus]);
                Assert.True(Control<Button>(form, "buttonSaveUnsignedFile").Enabled);
                // Expects one "label value" line per XML field, joined by CRLF. The date is built
                // without its fraction because the default DateTime ToString prints no
                // milliseconds.
                Assert.Equal(StringEN.cargoID + "C-17\r\n" + StringEN.senderUN + "alice\r\n" + StringEN.senderFN + "Alice Sender\r\n"
                    + StringEN.recipientUN + "bob\r\n" + StringEN.recipientFN + "Bob Recipient\r\n" + StringEN.trackingID + "T-9\r\n"
                    + StringEN.trackingDesc + "Delivered\r\n" + StringEN.trackingDateTime + new DateTime(2026, 3, 4, 5, 6, 7),
                    Control<TextBox>(form, "textBoxXMLInfo").Text);

                // Switching to the timestamped signer should refill the list: its date then comes
                // from the token's time rather than the signing-time attribute.
                signers.SelectedIndex = signers.Items.IndexOf("Bob Signer");
                Dictionary<string, string> second = Properties(form);
                Assert.Equal("Bob Signer", second[StringEN.listViewSignedFilePropertiesSubjectName]);
                Assert.Equal("Test TSA", second[StringEN.listViewSignedFilePropertiesTSAServer]);
                Assert.Equal(SignedFiles.TimeStampTime.ToLocalTime().ToString(), second[StringEN.listViewSignedFilePropertiesSigningDate]);
            }
        }
        [Fact]
        public void ShowsBase64File()
        {
            byte[] signed = SignedFiles.Sign(SignedFiles.Cargo, "cargo.xml", false, DateTime.UtcNow.AddYears(1), true, "Alice Signer");
            // The same DER file, stored as ASCII Base64 text, is expected to be decoded and shown
            // exactly like the binary form.
            string path = Write("cargo.p7s", System.Text.Encoding.ASCII.GetBytes(Convert.ToBase64String(signed)));

            using (FormP7SViewer form = new FormP7SViewer(path))
            {
                Assert.Equal("Alice Signer", Control<ComboBox>(form, "comboBoxSigners").Text);
                Assert.Equal(StringEN.messageIntegrityOK, Properties(form)[StringEN.listViewIntegrityPropertiesCertificateStatus]);
                Assert.StartsWith(StringEN.cargoID + "C-17\r\n", Control<TextBox>(form, "textBoxXMLInfo").Text);
            }
        }

        [Fact]
        public void FileThatIsNotSignedOrContentThatIsNotXmlGetsErrorBox()
        {
            // Plain text is not CMS at all, while the second file is a valid signature over
            // content that is not XML.
            string text = Write("notes.p7s", System.Text.Encoding.ASCII.GetBytes("no signed file"));
            string plain = Write("plain.p7s", SignedFiles.Sign("plain text", "plain.txt", false, DateTime.UtcNow.AddYears(1), true, "Alice Signer"));
            FormP7SViewer form = null;

            // Exactly one box, captioned with the error title, is expected. The form should then
            // have no signers and both unsigned-file buttons disabled.
            Assert.Equal(new[] { StringEN.MessageBoxError }, ClosingBoxes(() => form = new FormP7SViewer(text)));
            using (form)
            {
                Assert.Empty(Control<ComboBox>(form, "comboBoxSigners").Items);
                Assert.False(Control<Button>(form, "buttonOpenUnsignedFile").Enabled);
                Assert.False(Control<Button>(form, "buttonSaveUnsignedFile").Enabled);
            }

            // For the non-XML content the signer is still expected to be listed, with the XML text
            // box left empty.
            Assert.Equal(new[] { StringEN.MessageBoxError }, ClosingBoxes(() => form = new FormP7SViewer(plain)));
            using (form)
            {
                Assert.Equal("Alice Signer", Control<ComboBox>(form, "comboBoxSigners").Text);
                Assert.Equal("", Control<TextBox>(form, "textBoxXMLInfo").Text);
            }
        }

        [Fact]
        public void DocumentNameFallsBackToFileNameElseUnsignedFileButtonsAreDisabled()
        {
            // No document-name attribute is added, so the name must come from the file name.
            byte[] signed = SignedFiles.Sign(SignedFiles.Cargo, null, false, DateTime.UtcNow.AddYears(1), true, "Alice Signer");

            // "cargo.xml.p7s" is expected to yield "cargo.xml" as the document name.
            using (FormP7SViewer form = new FormP7SViewer(Write("cargo.xml.p7s", signed)))
            {
                Assert.Equal("cargo.xml", Properties(form)[StringEN.listViewSignedFilePropertiesSignedDocumentName]);
                Assert.True(Control<Button>(form, "buttonOpenUnsignedFile").Enabled);
            }
            // With "cargo.p7s" there is no name to derive, so the name shows as unknown and both
            // buttons are disabled.
            using (FormP7SViewer form = new FormP7SViewer(Write("cargo.p7s", signed)))
            {
                Assert.Equal(StringEN.SignerStatusInformationUnknown, Properties(form)[StringEN.listViewSignedFilePropertiesSignedDocumentName]);
                Assert.False(Control<Button>(form, "buttonOpenUnsignedFile").Enabled);
                Assert.False(Control<Button>(form, "buttonSaveUnsignedFile").Enabled);
            }
        }

        [Fact]
        public void ExpiredOrSelfSignedCertificateAndChangedContentAreShownNotValid()
        {
            // trusted false makes the signer certificate self-signed, so its chain does not reach
            // the test CA.
            using (FormP7SViewer form = new FormP7SViewer(Write("self.p7s", SignedFiles.Sign(SignedFiles.Cargo, "cargo.xml", false, DateTime.UtcNow.AddYears(1), false, "Alice Signer"))))
            {
                Assert.Equal(StringEN.SignerStatusCertificateStatusNotValid, Properties(form)[StringEN.listViewSignedFilePropertiesCertificateStatus]);
            }

            // The expiry is set to a day in the past. The certificate's start date is two days
            // back, so it is expired but otherwise well formed.
            byte[] signed = SignedFiles.Sign(SignedFiles.Cargo, "cargo.xml", false, DateTime.UtcNow.AddDays(-1), true, "Alice Signer");
            // ISO-8859-1 maps every byte to one char and back, so only the replaced text changes.
            // "C-17" and "C-18" have the same length, so the DER lengths still hold and the file
            // still parses. Only the digest of the embedded content no longer matches.
            string changed = System.Text.Encoding.GetEncoding(28591).GetString(signed).Replace("C-17", "C-18");

            using (FormP7SViewer form = new FormP7SViewer(Write("cargo.p7s", System.Text.Encoding.GetEncoding(28591).GetBytes(changed))))
            {
                Dictionary<string, string> properties = Properties(form);
                // This file is both expired and changed, so the status is expected to be not valid
                // and the integrity text anything but the intact message.
                Assert.Equal(StringEN.SignerStatusCertificateStatusNotValid, properties[StringEN.listViewSignedFilePropertiesCertificateStatus]);
                Assert.NotEqual(StringEN.messageIntegrityOK, properties[StringEN.listViewIntegrityPropertiesCertificateStatus]);
                Assert.False(Control<Button>(form, "buttonSaveUnsignedFile").Enabled);
            }
        }

        [Fact]
        public void OpenUnsignedFileWritesContentToTempFolderUnderDocumentName()
        {
            // The document name is random, so the expected output file in the system temp folder
            // cannot collide with another run's file.
            string document = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".xml");
            string path = Write("cargo.p7s", SignedFiles.Sign(SignedFiles.Cargo, Path.GetFileName(document), false, DateTime.UtcNow.AddYears(1), true, "Alice Signer"));

            using (FormP7SViewer form = new FormP7SViewer(path))
            {
                // PerformClick is passed as the action, so any box the click opens is closed
                // instead of blocking the test.
                ClosingBoxes(Control<Button>(form, "buttonOpenUnsignedFile").PerformClick);
            }
            Assert.Equal(SignedFiles.Cargo, File.ReadAllText(document));
            // The file lies outside the test folder, so Dispose would not remove it.
            File.Delete(document);
        }

        [Fact]
        public void LanguageFileSetsTheTextsOfTheWindow()
        {
            // StringEN fields are process-wide statics, so their originals are saved and restored
            // in finally to keep other tests unaffected.
            string quit = StringEN.buttonQuit, source = StringEN.labelSource;
            // The file contains two known names, one unknown name and one line without '='. The
            // last two must be ignored.
            StringEN.Init(Write("P7SViewerLang.txt", System.Text.Encoding.UTF8.GetBytes("buttonQuit=&Ende\nlabelSource=Quelldatei:\nnoSuchString=x\nno separator\n")));
            try
            {
                using (FormP7SViewer form = new FormP7SViewer())
                {
                    Assert.Equal("&Ende", Control<Button>(form, "buttonQuit").Text);
                    Assert.Equal("Quelldatei:", Control<Label>(form, "labelSource").Text);
                    // A field not named in the file keeps its English default.
                    Assert.Equal("Show certificate", Control<Button>(form, "buttonShowCertificate").Text);
                }
            }
            finally
            {
                StringEN.buttonQuit = quit;
                StringEN.labelSource = source;
            }
        }
    }
}

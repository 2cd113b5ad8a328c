/*
 * Shows a PKCS#7/CMS signed file, checks its signatures and lists each signer's details, and lets
 * the user open or save the embedded content. A file chosen in the dialog, or passed to the
 * constructor, goes to ShowSignedFile, which resets the view and calls IsSignedFile. That method
 * fills infoSigners, unsignedFile and integrityFileInfo and writes XML fields from the content
 * into the text box. Selecting combo index 0 then calls ShowSigner, which builds the property
 * list. The open and save handlers read the document name from row 5 of that list and write
 * unsignedFile.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.Security.Cryptography;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using PDFSignDll;

namespace P7SViewer
{
    public class FormP7SViewer : System.Windows.Forms.Form
    {

        #region Private members

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Button buttonQuit;
        private System.Windows.Forms.Button buttonSelectSource;
        private System.Windows.Forms.Label inputBox;
        private System.Windows.Forms.Label labelSource;
        private System.Windows.Forms.StatusStrip statusStrip;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabel;
        private System.Windows.Forms.ComboBox comboBoxSigners;
        private System.Windows.Forms.Button buttonShowCertificate;        
        private System.Windows.Forms.GroupBox groupBoxSigners;
        private System.Windows.Forms.Label labelSigners;
        private System.Windows.Forms.ListView listViewSignedFileProperties;
        private System.Windows.Forms.ColumnHeader columnHeaderAttribute;
        private System.Windows.Forms.ColumnHeader columnHeaderValue;
        private System.Windows.Forms.ImageList imageList;
        /// <summary>
        /// One entry per SignerInfo in the decoded message, in the same order as the combo items,
        /// so a combo index selects the matching entry.
        /// </summary>
        private List<SignerInformations> infoSigners = new List<SignerInformations>();
        /// <summary>
        /// Embedded content of the signed message; reset to null for each newly shown file and set
        /// only when the signature check passes, so it stays null after a failed check.
        /// </summary>
        private byte[] unsignedFile = null;
        /// <summary>
        /// Status text from IsSignedFile: the decode or certificate-check error message, or
        /// SignerStatus.FileIsSignedOK when the certificate check passed.
        /// </summary>
        private string signedFileInfo = null;
        /// <summary>
        /// Holds either StringEN.messageIntegrityOK or the CryptographicException message from the
        /// signature check; ShowSigner compares it with messageIntegrityOK to pick text and icon.
        /// </summary>
        private string integrityFileInfo = null;
        private TextBox textBoxXMLInfo;
        private Button buttonOpenUnsignedFile;
        private Button buttonSaveUnsignedFile;
        private Button buttonAbout;


        #endregion


        #region Public methods

        public FormP7SViewer()
        {
            InitializeComponent();

            // Init is given the language file path beside the executable; SetLanguage reads
            // StringEN texts afterwards, so this call comes first.
            StringEN.Init(Path.GetDirectoryName(Application.ExecutablePath) + "\\P7SViewerLang.txt");
            SetLanguage();
        }

        public FormP7SViewer(string sourceFile)
        {
            InitializeComponent();

            StringEN.Init(Path.GetDirectoryName(Application.ExecutablePath) + "\\P7SViewerLang.txt");
            SetLanguage();

            // SetLanguage has just set the label to the no-file text, so the path is assigned
            // after it.
            inputBox.Text = sourceFile;

            // Show makes the form visible before loading, so the wait cursor and any message boxes
            // from ShowSignedFile appear over it.
            Show();
            ShowSignedFile(sourceFile);
        }

        #endregion

        #region Private Methods

        #region Windows Form Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormP7SViewer));
            this.buttonQuit = new System.Windows.Forms.Button();
            this.buttonSelectSource = new System.Windows.Forms.Button();
            this.inputBox = new System.Windows.Forms.Label();
            this.labelSource = new System.Windows.Forms.Label();
            this.statusStrip = new System.Windows.Forms.StatusStrip();
            this.toolStripStatusLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.comboBoxSigners = new System.Windows.Forms.ComboBox();
            this.buttonShowCertificate = new System.Windows.Forms.Button();
            this.groupBoxSigners = new System.Windows.Forms.GroupBox();
            this.textBoxXMLInfo = new System.Windows.Forms.TextBox();
            this.listViewSignedFileProperties = new System.Windows.Forms.ListView();
            this.columnHeaderAttribute = new System.Windows.Forms.ColumnHeader();
            this.columnHeaderValue = new System.Windows.Forms.ColumnHeader();
            this.imageList = new System.Windows.Forms.ImageList(this.components);
            this.labelSigners = new System.Windows.Forms.Label();
            this.buttonOpenUnsignedFile = new System.Windows.Forms.Button();
            this.buttonSaveUnsignedFile = new System.Windows.Forms.Button();
            this.buttonAbout = new System.Windows.Forms.Button();
            this.statusStrip.SuspendLayout();
            this.groupBoxSigners.SuspendLayout();
            this.SuspendLayout();
            // 
            // buttonQuit
            // 
            this.buttonQuit.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonQuit.Location = new System.Drawing.Point(427, 410);
            this.buttonQuit.Name = "buttonQuit";
            this.buttonQuit.Size = new System.Drawing.Size(75, 24);
            this.buttonQuit.TabIndex = 4;
            this.buttonQuit.Text = "&Quit";
            this.buttonQuit.UseVisualStyleBackColor = true;
            this.buttonQuit.Click += new System.EventHandler(this.buttonQuit_Click);
            // 
            // buttonSelectSource
            // 
            this.buttonSelectSource.Location = new System.Drawing.Point(19, 31);
            this.buttonSelectSource.Name = "buttonSelectSource";
            this.buttonSelectSource.Size = new System.Drawing.Size(30, 20);
            this.buttonSelectSource.TabIndex = 0;
            this.buttonSelectSource.Text = "...";
            this.buttonSelectSource.UseVisualStyleBackColor = true;
            this.buttonSelectSource.Click += new System.EventHandler(this.buttonSelectSource_Click);
            // 
            // inputBox
            // 
            this.inputBox.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.inputBox.Location = new System.Drawing.Point(55, 31);
            this.inputBox.Name = "inputBox";
            this.inputBox.Size = new System.Drawing.Size(349, 20);
            this.inputBox.TabIndex = 9;
            this.inputBox.Text = "<no file selected>";
            this.inputBox.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labelSource
            // 
            this.labelSource.AutoSize = true;
            this.labelSource.Location = new System.Drawing.Point(16, 14);
            this.labelSource.Name = "labelSource";
            this.labelSource.Size = new System.Drawing.Size(60, 13);
            this.labelSource.TabIndex = 30;
            this.labelSource.Text = "Source file:";
            // 
            // statusStrip
            // 
            this.statusStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripStatusLabel});
            this.statusStrip.Location = new System.Drawing.Point(0, 442);
            this.statusStrip.Name = "statusStrip";
            this.statusStrip.Size = new System.Drawing.Size(514, 22);
            this.statusStrip.TabIndex = 6;
            this.statusStrip.Text = "statusStrip1";
            // 
            // toolStripStatusLabel
            // 
            this.toolStripStatusLabel.Name = "toolStripStatusLabel";
            this.toolStripStatusLabel.Size = new System.Drawing.Size(99, 17);
            this.toolStripStatusLabel.Text = "P7S Viewer Demo";
            // 
            // comboBoxSigners
            // 
            this.comboBoxSigners.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxSigners.FormattingEnabled = true;
            this.comboBoxSigners.Location = new System.Drawing.Point(91, 19);
            this.comboBoxSigners.Name = "comboBoxSigners";
            this.comboBoxSigners.Size = new System.Drawing.Size(228, 21);
            this.comboBoxSigners.TabIndex = 0;
            this.comboBoxSigners.SelectedIndexChanged += new System.EventHandler(this.comboBoxSigners_SelectedIndexChanged);
            // 
            // buttonShowCertificate
            // 
            this.buttonShowCertificate.Location = new System.Drawing.Point(325, 17);
            this.buttonShowCertificate.Name = "buttonShowCertificate";
            this.buttonShowCertificate.Size = new System.Drawing.Size(159, 23);
            this.buttonShowCertificate.TabIndex = 1;
            this.buttonShowCertificate.Text = "Show certificate";
            this.buttonShowCertificate.UseVisualStyleBackColor = true;
            this.buttonShowCertificate.Click += new System.EventHandler(this.buttonShowCertificate_Click);
            // 
            // groupBoxSigners
            // 
            this.groupBoxSigners.Controls.Add(this.textBoxXMLInfo);
            this.groupBoxSigners.Controls.Add(this.listViewSignedFileProperties);
            this.groupBoxSigners.Controls.Add(this.labelSigners);
            this.groupBoxSigners.Controls.Add(this.comboBoxSigners);
            this.groupBoxSigners.Controls.Add(this.buttonShowCertificate);
            this.groupBoxSigners.Location = new System.Drawing.Point(12, 57);
            this.groupBoxSigners.Name = "groupBoxSigners";
            this.groupBoxSigners.Size = new System.Drawing.Size(490, 347);
            this.groupBoxSigners.TabIndex = 1;
            this.groupBoxSigners.TabStop = false;
            this.groupBoxSigners.Text = "Details about signed file";
            // 
            // textBoxXMLInfo
            // 
            this.textBoxXMLInfo.Location = new System.Drawing.Point(9, 205);
            this.textBoxXMLInfo.Multiline = true;
            this.textBoxXMLInfo.Name = "textBoxXMLInfo";
            this.textBoxXMLInfo.ReadOnly = true;
            this.textBoxXMLInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.textBoxXMLInfo.Size = new System.Drawing.Size(475, 131);
            this.textBoxXMLInfo.TabIndex = 3;
            // 
            // listViewSignedFileProperties
            // 
            this.listViewSignedFileProperties.AutoArrange = false;
            this.listViewSignedFileProperties.BackColor = System.Drawing.Color.White;
            this.listViewSignedFileProperties.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.listViewSignedFileProperties.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeaderAttribute,
            this.columnHeaderValue});
            this.listViewSignedFileProperties.FullRowSelect = true;
            this.listViewSignedFileProperties.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
            this.listViewSignedFileProperties.Location = new System.Drawing.Point(9, 58);
            this.listViewSignedFileProperties.MultiSelect = false;
            this.listViewSignedFileProperties.Name = "listViewSignedFileProperties";
            this.listViewSignedFileProperties.ShowItemToolTips = true;
            this.listViewSignedFileProperties.Size = new System.Drawing.Size(475, 141);
            this.listViewSignedFileProperties.SmallImageList = this.imageList;
            this.listViewSignedFileProperties.TabIndex = 2;
            this.listViewSignedFileProperties.UseCompatibleStateImageBehavior = false;
            this.listViewSignedFileProperties.View = System.Windows.Forms.View.Details;
            // 
            // columnHeaderAttribute
            // 
            this.columnHeaderAttribute.Text = "Atribute";
            this.columnHeaderAttribute.Width = 241;
            // 
            // columnHeaderValue
            // 
            this.columnHeaderValue.Text = "Valoare";
            this.columnHeaderValue.Width = 232;
            // 
            // imageList
            // 
            this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList.ImageStream")));
            this.imageList.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList.Images.SetKeyName(0, "Icon_32.ico");
            this.imageList.Images.SetKeyName(1, "Icon_33.ico");
            this.imageList.Images.SetKeyName(2, "CLOCK.BMP");
            this.imageList.Images.SetKeyName(3, "smtp.bmp");
            this.imageList.Images.SetKeyName(4, "soc.gif");
            this.imageList.Images.SetKeyName(5, "functia.ico");
            this.imageList.Images.SetKeyName(6, "ro.jpg");
            this.imageList.Images.SetKeyName(7, "certificate.gif");
            this.imageList.Images.SetKeyName(8, "algoritm.ico");
            this.imageList.Images.SetKeyName(9, "fisier.bmp");
            this.imageList.Images.SetKeyName(10, "ALERTS.BMP");
            this.imageList.Images.SetKeyName(11, "_information.bmp");
            this.imageList.Images.SetKeyName(12, "USER.BMP");
            this.imageList.Images.SetKeyName(13, "USERS.BMP");
            this.imageList.Images.SetKeyName(14, "Icon_40.ico");
            this.imageList.Images.SetKeyName(15, "transports.bmp");
            this.imageList.Images.SetKeyName(16, "Icon_96.ico");
            this.imageList.Images.SetKeyName(17, "valid.bmp");
            this.imageList.Images.SetKeyName(18, "warning.bmp");
            this.imageList.Images.SetKeyName(19, "error.bmp");
            this.imageList.Images.SetKeyName(20, "accept.png");
            this.imageList.Images.SetKeyName(21, "error.png");
            this.imageList.Images.SetKeyName(22, "exclamation.png");
            this.imageList.Images.SetKeyName(23, "key.png");
            this.imageList.Images.SetKeyName(24, "chart_organisation.png");
            this.imageList.Images.SetKeyName(25, "clock.png");
            this.imageList.Images.SetKeyName(26, "pencil_add.png");
            this.imageList.Images.SetKeyName(27, "layout.png");
            this.imageList.Images.SetKeyName(28, "comment.png");
            this.imageList.Images.SetKeyName(29, "script_key.png");
            // 
            // labelSigners
            // 
            this.labelSigners.AutoSize = true;
            this.labelSigners.Location = new System.Drawing.Point(6, 24);
            this.labelSigners.Name = "labelSigners";
            this.labelSigners.Size = new System.Drawing.Size(45, 13);
            this.labelSigners.TabIndex = 39;
            this.labelSigners.Text = "Signers:";
            // 
            // buttonOpenUnsignedFile
            // 
            this.buttonOpenUnsignedFile.Enabled = false;
            this.buttonOpenUnsignedFile.Location = new System.Drawing.Point(12, 410);
            this.buttonOpenUnsignedFile.Name = "buttonOpenUnsignedFile";
            this.buttonOpenUnsignedFile.Size = new System.Drawing.Size(161, 24);
            this.buttonOpenUnsignedFile.TabIndex = 2;
            this.buttonOpenUnsignedFile.Text = "Open unsigned file";
            this.buttonOpenUnsignedFile.UseVisualStyleBackColor = true;            
            this.buttonOpenUnsignedFile.Click += new System.EventHandler(this.buttonOpenFile_Click);
            // 
            // buttonSaveUnsignedFile
            // 
            this.buttonSaveUnsignedFile.Enabled = false;
            this.buttonSaveUnsignedFile.Location = new System.Drawing.Point(179, 410);
            this.buttonSaveUnsignedFile.Name = "buttonSaveUnsignedFile";
            this.buttonSaveUnsignedFile.Size = new System.Drawing.Size(188, 24);
            this.buttonSaveUnsignedFile.TabIndex = 3;
            this.buttonSaveUnsignedFile.Text = "Save unsigned file";
            this.buttonSaveUnsignedFile.UseVisualStyleBackColor = true;            
            this.buttonSaveUnsignedFile.Click += new System.EventHandler(this.buttonSave_Click);
            // 
            // buttonAbout
            // 
            this.buttonAbout.Location = new System.Drawing.Point(373, 410);
            this.buttonAbout.Name = "buttonAbout";
            this.buttonAbout.Size = new System.Drawing.Size(48, 24);
            this.buttonAbout.TabIndex = 5;
            this.buttonAbout.Text = "?";
            this.buttonAbout.UseVisualStyleBackColor = true;
            this.buttonAbout.Click += new System.EventHandler(this.buttonAbout_Click);
            // 
            // FormP7SViewer
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.buttonQuit;
            this.ClientSize = new System.Drawing.Size(514, 464);
            this.Controls.Add(this.buttonAbout);
            this.Controls.Add(this.buttonSaveUnsignedFile);
            this.Controls.Add(this.buttonOpenUnsignedFile);
            this.Controls.Add(this.groupBoxSigners);
            this.Controls.Add(this.statusStrip);
            this.Controls.Add(this.labelSource);
            this.Controls.Add(this.buttonSelectSource);
            this.Controls.Add(this.inputBox);
            this.Controls.Add(this.buttonQuit);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Name = "FormP7SViewer";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "P7S Viewer Demo";
            this.statusStrip.ResumeLayout(false);
            this.statusStrip.PerformLayout();
            this.groupBoxSigners.ResumeLayout(false);
            this.groupBoxSigners.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        /// <summary>
        /// Replaces the designer texts with StringEN texts; it also resets inputBox to the no-file
        /// label, so callers set a path only after it.
        /// </summary>
        private void SetLanguage()
        {
            this.Text = StringEN.formP7SSigner;
            toolStripStatusLabel.Text = StringEN.formP7SSigner;
            labelSource.Text = StringEN.labelSource;
            inputBox.Text = StringEN.labelNoFileSelected;
            groupBoxSigners.Text = StringEN.groupBoxSigners;
            labelSigners.Text = StringEN.labelSigners;
            buttonShowCertificate.Text = StringEN.buttonShowCertificate;
            buttonOpenUnsignedFile.Text = StringEN.buttonOpenUnsignedFile;
            buttonSaveUnsignedFile.Text = StringEN.buttonSaveUnsignedFile;
            buttonQuit.Text = StringEN.buttonQuit;
        }

        /// <summary>
        /// Both buttons change together because both use unsignedFile and the document-name row.
        /// </summary>
        private void ButtonsUnsignedFileEnabled(bool enabled)
        {
            buttonOpenUnsignedFile.Enabled = enabled;
            buttonSaveUnsignedFile.Enabled = enabled;
        }

        private void buttonAbout_Click(object sender, EventArgs e)
        {
            AboutBox AboutForm = new AboutBox();
            AboutForm.ShowDialog();       
        }

        private void buttonQuit_Click(object sender, EventArgs e)
        {
            Application.Exit();
        }

        private void ShowSignedFile(string fileName)
        {
            try
            {                
                // Buttons are enabled up front; IsSignedFile and ShowSigner switch them off on a
                // decode failure, a failed integrity check or an unknown document name, so this
                // must come before them.
                ButtonsUnsignedFileEnabled(true);                
                unsignedFile = null;            
                inputBox.Text = fileName;
                toolStripStatusLabel.Text = StringEN.toolStripSelectedFile + Path.GetFileName(fileName);
                // DoEvents repaints the new path and status text before the blocking file read and
                // checks.
                Application.DoEvents();
                comboBoxSigners.Items.Clear();
                listViewSignedFileProperties.Items.Clear();                
                // If IsSignedFile fails before reaching its own Clear, this keeps signers of the
                // previous file out of the combo.
                infoSigners.Clear();
                if (IsSignedFile(inputBox.Text))
                {
                    foreach (SignerInformations x in infoSigners)
                    {
                        // Subject names are added in infoSigners order, which keeps combo indices
                        // aligned with list indices.
                        comboBoxSigners.Items.Add(x.SubjectName);
                    }
                    // Setting index 0 raises SelectedIndexChanged, which shows the first signer;
                    // with no SignerInfos this assignment throws and the catch below shows the
                    // message.
                    comboBoxSigners.SelectedIndex = 0;
                }                
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, StringEN.MessageBoxError, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void buttonSelectSource_Click(object sender, EventArgs e)
        {
            try
            {
                OpenFileDialog dlg = new OpenFileDialog();
                dlg.RestoreDirectory = true;
                dlg.Multiselect = false;
                dlg.Filter = StringEN.openP7SSignedFileFilter;
                dlg.Title = StringEN.openP7SUnsignedFileTitle;

                if (dlg.ShowDialog() == DialogResult.OK)
                {
                    // A file named exactly smime.p7s only triggers a warning; loading continues
                    // afterwards.
                    if (Path.GetFileName(dlg.FileName) == "smime.p7s")
                    {
                        MessageBox.Show(StringEN.smimeDialogWarning, StringEN.MessageBoxWarning, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                    // IsSignedFile appends to the XML box, so it is emptied before each new file.
                    textBoxXMLInfo.Clear();
                    ShowSignedFile(dlg.FileName);                   
                }
            }
            catch (Exception Exc)
            {
                MessageBox.Show(Exc.Message, StringEN.MessageBoxError, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Rebuilds the property list in a fixed order: issuer, subject, signing date, TSA server,
        /// algorithm, document name, certificate status and integrity, rows 0 to 7. The open and
        /// save handlers read the document name from row 5, so inserting a row before it changes
        /// what they read.
        /// </summary>
        private void ShowSigner(SignerInformations signer)
        {
            ListViewItem i;
            listViewSignedFileProperties.Items.Clear();
            try
            {
                //afiseaza date despre certificat
                i = listViewSignedFileProperties.Items.Add(StringEN.listViewSignedFilePropertiesIssuer);
                i.SubItems.Add(signer.CertificateIssuer);
                i.ImageIndex = 24;
                i = listViewSignedFileProperties.Items.Add(StringEN.listViewSignedFilePropertiesSubjectName);
                i.SubItems.Add(signer.SubjectName);
                i.ImageIndex = 17;
                i = listViewSignedFileProperties.Items.Add(StringEN.listViewSignedFilePropertiesSigningDate);
                i.SubItems.Add(signer.SigningDate);
                i.ImageIndex = 25;
                i = listViewSignedFileProperties.Items.Add(StringEN.listViewSignedFilePropertiesTSAServer);
                i.ImageIndex = 2;
                i.SubItems.Add(signer.TSAServer);
                i = listViewSignedFileProperties.Items.Add(StringEN.listViewSignedFilePropertiesSigningAlgorithm);
                i.SubItems.Add(signer.SigningAlgorithm);
                i.ImageIndex = 23;

                //afiseaza date despre semnaturi
                i = listViewSignedFileProperties.Items.Add(StringEN.listViewSignedFilePropertiesSignedDocumentName);
                i.ImageIndex = 29;

                // Works on the name without its last extension: for "report.pdf.p7s" that is
                // "report.pdf", which has a dot; for "report.p7s" it is "report", which has none,
                // so with no stored document name the buttons are disabled.
                if ((signer.DocumentName == SignerStatus.InformationUnknown) && (!Path.GetFileNameWithoutExtension(inputBox.Text).Contains(".")))
                {
                    ButtonsUnsignedFileEnabled(false);
                }

                // When the signer gives no name but the file name carries an inner extension, that
                // inner name (for example "report.pdf") fills the row and becomes the name used to
                // open or save the content.
                if ((signer.DocumentName == SignerStatus.InformationUnknown) && Path.GetFileNameWithoutExtension(inputBox.Text).Contains("."))
                {
                    try
                    {
                        i.SubItems.Add(Path.GetFileNameWithoutExtension(inputBox.Text));

                    }
                    catch
                    {
                        i.SubItems.Add(SignerStatus.InformationUnknown);
                    }
                }
                else
                {
                    i.SubItems.Add(signer.DocumentName);
                }


                i = listViewSignedFileProperties.Items.Add(StringEN.listViewSignedFilePropertiesCertificateStatus);                
                // Only an exact match with CertificateStatusValid shows the valid text with icon
                // 20; any other value shows the not-valid text with icon 22.
                if (signer.CertificateValid == SignerStatus.CertificateStatusValid)
                {
                    i.SubItems.Add(SignerStatus.CertificateStatusValid);
                    i.ImageIndex = 20;
                }
                else
                {
                    i.SubItems.Add(SignerStatus.CertificateStatusNotValid);
                    i.ImageIndex = 22;
                }

                //afiseaza integritatea documentului
                i = listViewSignedFileProperties.Items.Add(StringEN.listViewIntegrityPropertiesCertificateStatus);       
                // integrityFileInfo is either the OK text or an exception message, so an exact
                // comparison with messageIntegrityOK separates the two.
                if (integrityFileInfo == StringEN.messageIntegrityOK)
                {
                    i.SubItems.Add(StringEN.messageIntegrityOK);
                    i.ImageIndex = 20;
                }
                else

                {
                    i.SubItems.Add(integrityFileInfo);
                    i.ImageIndex = 22;
                }
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, StringEN.MessageBoxError, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Returns false when reading, decoding or another unhandled step fails; failed signature
        /// checks still return true, with their messages kept in integrityFileInfo and
        /// signedFileInfo.
        /// </summary>
        private bool IsSignedFile(string inputFile)
        {
            SignedCms signedMessage = new SignedCms();
            byte[] input = null;
            bool signerInvalid = false;

            try
            {
                Cursor = Cursors.WaitCursor;
                Application.DoEvents();

                input = File.ReadAllBytes(inputFile);
                try //incercam sa decodam fara sa refacem datele (in cazul in care fisierul p7s este in format binar)
                {
                    // Decode succeeds directly for binary DER; any exception leads to the Base64
                    // attempt below.
                    signedMessage.Decode(input);
                }
                catch
                {
                    try //fisierul poate fi in format base64
                    {
                        ContentInfo contentInfo = new ContentInfo(input);
                        signedMessage = new SignedCms(SubjectIdentifierType.SubjectKeyIdentifier, contentInfo, false);
                        // Reads the file again as text and decodes it from Base64 into DER bytes;
                        // a failure here reports the file as not signed and returns false.
                        input = Convert.FromBase64String(File.ReadAllText(inputFile));
                        signedMessage.Decode(input);
                    }
                    catch (Exception ex)
                    {
                        ButtonsUnsignedFileEnabled(false);
                        signedFileInfo = StringEN.signedFileInfoNotValid + ex.Message;
                        MessageBox.Show(StringEN.signedFileInfoNotValid + "\n" + ex.Message, StringEN.MessageBoxError, MessageBoxButtons.OK, MessageBoxIcon.Error);
                        Cursor = Cursors.Arrow;
                        return false;
                    }
                }


                try //verificare integritate
                {
                    // With verifySignatureOnly set to true, only the signature is checked against
                    // the embedded certificates; passing this check is what makes the content
                    // available as unsignedFile.
                    signedMessage.CheckSignature(signedMessage.Certificates, true);
                    unsignedFile = signedMessage.ContentInfo.Content;
                    integrityFileInfo = StringEN.messageIntegrityOK;
                }
                catch (CryptographicException ex)
                {
                    integrityFileInfo = ex.Message;
                    ButtonsUnsignedFileEnabled(false);
                }


                try //verificare valabilitate semnatura
                {
                    // Passing false also validates the signer certificates, so this can fail even
                    // when the check above passed; it sets signerInvalid but does not stop
                    // loading.
                    signedMessage.CheckSignature(signedMessage.Certificates, false);
                }
                catch (CryptographicException ex)
                {
                    signedFileInfo = ex.Message;
                    signerInvalid = true;
                }                

                infoSigners.Clear();
                foreach (SignerInfo signer in signedMessage.SignerInfos)
                {
                    infoSigners.Add(new SignerInformations(signer));
                }                
                //afiseaza datele din xml
                string tempFile = null;
                try
                {       
                    // The content is written to a temporary file because XMLInfo is built from a
                    // path; the finally block deletes it whether parsing succeeded or not.
                    tempFile = Path.GetTempFileName();
                    File.WriteAllBytes(tempFile, signedMessage.ContentInfo.Content);
                    XMLInfo xmlInfo = new XMLInfo(tempFile);
                    textBoxXMLInfo.Text += (StringEN.cargoID + xmlInfo.cargoID + "\r\n");
                    textBoxXMLInfo.Text += (StringEN.senderUN + xmlInfo.senderUN + "\r\n");
                    textBoxXMLInfo.Text += (StringEN.senderFN + xmlInfo.senderFN + "\r\n");
                    textBoxXMLInfo.Text += (StringEN.recipientUN + xmlInfo.recipientUN + "\r\n");
                    textBoxXMLInfo.Text += (StringEN.recipientFN + xmlInfo.recipientFN + "\r\n");
                    textBoxXMLInfo.Text += (StringEN.trackingID + xmlInfo.trackingID + "\r\n");
                    textBoxXMLInfo.Text += (StringEN.trackingDesc + xmlInfo.trackingDesc + "\r\n");
                   
                    try
                    {
                        string trackingDate = xmlInfo.trackingDate;
                        // Drops everything from the last dot, e.g. "...T12:30:45.123" becomes
                        // "...T12:30:45", to fit the exact format below; with no dot, LastIndexOf
                        // gives -1, Substring throws and the catch shows the raw value.
                        trackingDate = trackingDate.Substring(0, trackingDate.LastIndexOf("."));
                        IFormatProvider culture = new System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.LCID, true);
                        DateTime trackingDateTime = DateTime.ParseExact(trackingDate, "yyyy-MM-ddTHH:mm:ss", culture);
                        textBoxXMLInfo.Text += (StringEN.trackingDateTime + trackingDateTime.ToString());
                    }
                    catch
                    {
                        textBoxXMLInfo.Text += (StringEN.trackingDateTime + xmlInfo.trackingDate);
                    }
                }
                catch (Exception ex)
                {
                    // An XML error is only reported; the method still returns true and the signers
                    // are still listed.
                    MessageBox.Show(StringEN.invalidXMLFile + "\r\n" + ex.Message, StringEN.MessageBoxError, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }                
                finally
                {
                    if (tempFile != null) File.Delete(tempFile);
                }
            }
            catch (Exception ex)
            {
                Cursor = Cursors.Arrow;
                ButtonsUnsignedFileEnabled(false);
                MessageBox.Show(ex.Message, StringEN.MessageBoxError, MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
            // signedFileInfo becomes the OK text only when the certificate check passed; otherwise
            // it keeps that check's message.
            if (signerInvalid == false)
            {
                signedFileInfo =SignerStatus.FileIsSignedOK;
            }
            Cursor = Cursors.Arrow;
            return true;
        }

        private void buttonShowCertificate_Click(object sender, EventArgs e)
        {
            // Prevents indexing infoSigners with SelectedIndex -1 when no signers are loaded.
            if (comboBoxSigners.Items.Count == 0) return;
            try
            {
                X509Certificate2UI.DisplayCertificate(infoSigners[comboBoxSigners.SelectedIndex].Certificate);              
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, StringEN.MessageBoxError, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void comboBoxSigners_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Relies on the combo and infoSigners sharing indices, as filled in ShowSignedFile.
            ShowSigner(infoSigners[comboBoxSigners.SelectedIndex]);
        }

        private void buttonOpenFile_Click(object sender, EventArgs e)
        {
            try
            {
                // GetFullPath normalises the temp path so the prefix comparison below works on
                // absolute paths.
                string tempDir = Path.GetFullPath(Path.GetTempPath());
                string tempFile = Path.GetFullPath(Path.Combine(tempDir, listViewSignedFileProperties.Items[5].SubItems[1].Text));
                // The document name comes from the signed file, so the combined path must stay
                // inside the temp folder and be longer than it; a name like "..\x" or an empty
                // name is rejected before anything is written.
                if (!tempFile.StartsWith(tempDir, StringComparison.OrdinalIgnoreCase) || tempFile.Length <= tempDir.Length)
                {
                    throw new IOException("Invalid document name.");
                }
                File.WriteAllBytes(tempFile, unsignedFile);
                // Starting a process with a file path opens the file through the shell with the
                // program associated with its extension.
                System.Diagnostics.Process.Start(tempFile);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, StringEN.MessageBoxError, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void buttonSave_Click(object sender, EventArgs e)
        {
            try
            {
                SaveFileDialog dlg = new SaveFileDialog();
                try
                {
                    // GetDirectoryName throws if the label text is not a valid path, e.g. the
                    // no-file text; the dialog then keeps its default folder.
                    dlg.InitialDirectory = Path.GetDirectoryName(inputBox.Text);
                }
                catch
                {

                }
                dlg.AddExtension = true;
                if (Path.GetExtension(listViewSignedFileProperties.Items[5].SubItems[1].Text).Length == 0)
                {
                    dlg.Filter = StringEN.saveP7SUnsignedFileFilterAll;
                }
                else
                {
                    // For the name "report.pdf" the filter becomes the label text followed by
                    // "(*.pdf)|*.pdf", so only that type is offered.
                    dlg.Filter = StringEN.saveP7SUnsignedFileFilterFileType + "(*" + Path.GetExtension(listViewSignedFileProperties.Items[5].SubItems[1].Text) + ")|*" + Path.GetExtension(listViewSignedFileProperties.Items[5].SubItems[1].Text);
                }
                dlg.Title = StringEN.saveP7SUnsignedFileTitle;
                dlg.FileName = listViewSignedFileProperties.Items[5].SubItems[1].Text;
                if (dlg.ShowDialog() == DialogResult.OK)
                {
                    // unsignedFile is written as it is; this button is enabled only when the
                    // integrity check has set it.
                    File.WriteAllBytes(dlg.FileName, unsignedFile);
                    MessageBox.Show( StringEN.MessageBoxSaveP7SUnsignedFile, StringEN.MessageBoxInformation, MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, StringEN.MessageBoxError , MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }


        #endregion
    }
}

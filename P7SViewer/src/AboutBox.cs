/*
 * Builds a small fixed-size dialog entirely in code, with one label showing the executing
 * assembly's name and version and one OK button. The window title is the assembly name.
 */
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

namespace PDFSignDll
{
    // The About box: the program's name and version, from its assembly.
    public class AboutBox : Form
    {
        public AboutBox()
        {
            AssemblyName assembly = Assembly.GetExecutingAssembly().GetName();
            Label labelProduct = new Label();
            Button buttonOK = new Button();

            labelProduct.AutoSize = true;
            labelProduct.Location = new Point(12, 15);
            labelProduct.Text = assembly.Name + " " + assembly.Version;
            buttonOK.DialogResult = DialogResult.OK;
            buttonOK.Location = new Point(197, 45);
            buttonOK.Text = "OK";

            Controls.Add(labelProduct);
            Controls.Add(buttonOK);
            // Enter and Esc both press the same OK button. Its DialogResult.OK closes the box when
            // it is shown with ShowDialog.
            AcceptButton = buttonOK;
            CancelButton = buttonOK;
            ClientSize = new Size(284, 80);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = assembly.Name;
        }
    }
}

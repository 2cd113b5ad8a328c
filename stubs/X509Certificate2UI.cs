// Stand-in for Windows' certificate dialog X509Certificate2UI (System.Security), whose
// DisplayCertificate throws NotImplementedException under Mono: it shows the certificate's
// own description in a box titled with its subject. Compiled into the viewer off Windows.
using System.Security.Cryptography.X509Certificates;
using System.Windows.Forms;

namespace P7SViewer
{
    public static class X509Certificate2UI
    {
        public static void DisplayCertificate(X509Certificate2 certificate)
        {
            MessageBox.Show(certificate.ToString(true), certificate.Subject);
        }
    }
}

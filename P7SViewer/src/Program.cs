using System;
using System.Windows.Forms;

namespace P7SViewer
{
    static class Program
    {
        // "P7S Viewer.exe" ["%1"]: setup's .p7s association passes the file to show.
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(args.Length > 0 ? new FormP7SViewer(args[0]) : new FormP7SViewer());
        }
    }
}

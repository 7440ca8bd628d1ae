/*
 * Runs the launcher form as the application's main window on a single-threaded apartment thread.
 */
using System.Windows.Forms;

namespace ZenraRa.Backup.Launcher
{
    static class Program
    {
        [System.STAThread]
        static void Main()
        {
            Application.Run(new frmPrincipal());
        }
    }
}

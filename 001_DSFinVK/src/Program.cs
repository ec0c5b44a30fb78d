/*
 * Starts the program by running Form1, whose Load event reads the arguments and starts the export.
 */
using System;
using System.Windows.Forms;

namespace DSFinVK
{
    static class Program
    {
        /// <summary>
        /// Der Haupteinstiegspunkt für die Anwendung.
        /// </summary>
        [STAThread]
        static void Main()
        {

                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);
                Application.Run(new Form1());
        }
    }
}

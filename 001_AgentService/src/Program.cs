/*
 * Entry point that sets Windows Forms visual styles and text rendering, then passes the process
 * command-line arguments, executable path first, to a SingleInstanceApp's Run method.
 */
using System;
using System.Windows.Forms;
using Agent_Service.Properties;

namespace Agent_Service
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            // This must run before any window is created; Windows Forms throws if it is called
            // after that.
            Application.SetCompatibleTextRenderingDefault(false);

            SingleInstanceApp app = new SingleInstanceApp();
            app.Run(Environment.GetCommandLineArgs());
        }
    }
}

using Microsoft.VisualBasic.ApplicationServices;

namespace Agent_Service
{
    /// <summary>
    /// One agent at a time: a second start hands its command line to the running agent,
    /// which brings its window to the front, and ends.
    /// </summary>
    public class SingleInstanceApp : WindowsFormsApplicationBase
    {
        public SingleInstanceApp()
        {
            IsSingleInstance = true;
            StartupNextInstance += (sender, e) => e.BringToForeground = true;
        }

        protected override void OnCreateMainForm()
        {
            MainForm = new FrmMain();
        }
    }
}

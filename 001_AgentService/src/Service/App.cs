/*
 * Adds /close and /restart routes that end or relaunch the desktop application from an HTTP
 * request. Restart calls Application.Restart for a local install. When a ClickOnce activation URL
 * exists, it instead opens that URL in Internet Explorer so the deployment relaunches the app, and
 * then exits. Both handlers return null after starting the exit.
 */
using Nancy;
using System.Deployment.Application;
using System.Windows.Forms;

namespace Agent_Service.Service
{
    public class App : NancyModule
    {
        public App()
        {
            Get["/close/"] = _ =>
            {
                Application.Exit();
                return null;
            };

            Get["/restart/"] = _ =>
            {
                var clickOnceURL = this.getClickOnceURL();

                if (clickOnceURL == null)
				{
                    Application.Restart();
                }
				else
				{
                    System.Diagnostics.Process process = new System.Diagnostics.Process();
                    process.StartInfo = new System.Diagnostics.ProcessStartInfo("iexplore.exe", clickOnceURL);
                    process.Start();

                    Application.Exit();
                }

                return null;
            };
        }

        /// <summary>
        /// This is the same lookup as in About; IsNetworkDeployed comes first because
        /// CurrentDeployment throws otherwise.
        /// </summary>
        private string getClickOnceURL()
        {
            if (!ApplicationDeployment.IsNetworkDeployed)
                return null;

            if (ApplicationDeployment.CurrentDeployment == null)
                return null;

            if (ApplicationDeployment.CurrentDeployment.ActivationUri == null)
                return null;

            return ApplicationDeployment.CurrentDeployment.ActivationUri.AbsoluteUri;
        }
    }
}

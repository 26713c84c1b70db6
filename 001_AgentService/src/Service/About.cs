/*
 * Serves the /about routes. The root route shows the About dialog and then returns the product
 * name and version, /version returns only the version, and /info assembles a nested JSON object.
 * That object holds the version, the shared component list, the mainboard serial, the license
 * serial and the ClickOnce activation URL. Every version string comes from the assembly of FrmMain
 * through AppUtils. Constructing the module sets About in Config.ComponentList.
 */
using Agent_Service.License;
using Nancy;
using Nancy.Hosting.Self;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Deployment.Application;

namespace Agent_Service.Service
{
    public class About : NancyModule
    {
        public About() : base("/about")
        {
            Get["/"] = _ =>
            {
                // ShowDialog is modal and blocks this handler until the user closes the box, so
                // the HTTP reply is sent only after that.
                new AboutBox().ShowDialog();

                string appInfo = string.Format("{0} v{1}", Application.ProductName, AppUtils.GetAppVersion(typeof(FrmMain)));
                var responseData = new Dictionary<string, string>() { { "appInfo", appInfo } };
                return Response.AsJson(responseData);
            };
            
            Get["/version/"] = _ =>
            {
                string appVersion = AppUtils.GetAppVersion(typeof(FrmMain));

                var responseData = new Dictionary<string, string>() { { "appVersion", appVersion } };

                return Response.AsJson(responseData, HttpStatusCode.OK);
            };

            Get["/info/"] = _ =>
            {
                string appVersion = AppUtils.GetAppVersion(typeof(FrmMain));

                // Values are typed object so that nested dictionaries, the component map and a
                // possibly null URL can share one JSON tree.
                var responseData = new Dictionary<string, object>()
                {
                    {
                        "app", new Dictionary<string, object>()
                        {
                            { "version", appVersion } ,
                            { "component", Agent_Service.Config.ComponentList }
                        }
                    },

                    {
                        "hardware",new Dictionary<string, object>()
                        {
                             { "mainboard", new Dictionary<string, string>() { { "serialNo", HardwareInfo.getMainboardSerialNo() } } }
                        }
                    },


                    {
                        "license",new Dictionary<string, string>()
                        {
                            {
                                "serialNo",
                                Agent_Service.License.License.getAppSerialNo()
                            }

                        }
                    },
                    {"clickOnceURL",getClickOnceURL()}
                };

                return Response.AsJson(responseData, HttpStatusCode.OK);
            };

        
            Config.ComponentList["About"] = true;
        }

        /// <summary>
        /// Returns the ClickOnce activation URL, or null at the first missing step.
        /// IsNetworkDeployed is checked first because CurrentDeployment throws when the application
        /// was not deployed through ClickOnce.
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

using Nancy;
using Nancy.Bootstrapper;
using Nancy.Hosting.Self;
using Nancy.TinyIoc;
using System;
using System.Configuration;
using System.Globalization;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace Agent_Service
{
    /// <summary>
    /// The agent's window: runs the licence check, then serves the HTTP service until it closes.
    /// </summary>
    public class FrmMain : Form
    {
        private static readonly object logLock = new object();
        private NancyHost host;

        public FrmMain()
        {
            Text = Application.ProductName;
            ClientSize = new Size(420, 80);
            FormBorderStyle = FormBorderStyle.FixedSingle;
            MaximizeBox = false;
            Load += FrmMain_Load;
            FormClosed += FrmMain_FormClosed;
        }

        private void FrmMain_Load(object sender, EventArgs e)
        {
            string reason = License.License.check(ConfigurationManager.AppSettings["LicenseServerUrl"]);

            if (reason == null)
            {
                try
                {
                    Uri url = new Uri(ConfigurationManager.AppSettings["ServiceUrl"]);
                    host = StartService(url);
                    Controls.Add(new Label { Text = "Serving " + url, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter });
                    return;
                }
                catch (Exception ex)
                {
                    reason = "The service can't start: " + ex.Message;
                }
            }

            Log("Not started: " + reason);
            MessageBox.Show(reason, Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            Close();
        }

        private void FrmMain_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (host == null)
                return;

            host.Stop();
            host = null;
            Log("Service stopped");
        }

        /// <summary>
        /// Starts the agent's HTTP service on the given URL.
        /// </summary>
        public static NancyHost StartService(Uri url)
        {
            // Routes show windows (about, fingerprint preview) on the pool's request threads: a WinForms
            // synchronization context left there would take later async work onto a thread without a loop.
            WindowsFormsSynchronizationContext.AutoInstall = false;

            HostConfiguration configuration = new HostConfiguration
            {
                RewriteLocalhost = false,
                UrlReservations = new UrlReservations { CreateAutomatically = false },
                // the listener's pending callback ends with ObjectDisposedException when the host stops
                UnhandledExceptionCallback = ex =>
                {
                    if (!(ex is ObjectDisposedException))
                        Log("Error: " + ex);
                }
            };

            NancyHost nancyHost = new NancyHost(new Bootstrapper(), configuration, url);
            nancyHost.Start();
            Log("Service started on " + url);

            return nancyHost;
        }

        /// <summary>
        /// Appends a line to the log file in the agent's folder, only when started with --debug.
        /// </summary>
        internal static void Log(string message)
        {
            if (!CommandLineArgsUtils.IsDebug())
                return;

            lock (logLock)
                File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Config.LogFileName),
                    string.Format(CultureInfo.InvariantCulture, "{0:yyyy-MM-dd HH:mm:ss.fff} {1}{2}", DateTime.Now, message, Environment.NewLine));
        }

        private class Bootstrapper : DefaultNancyBootstrapper
        {
            protected override void ApplicationStartup(TinyIoCContainer container, IPipelines pipelines)
            {
                base.ApplicationStartup(container, pipelines);

                pipelines.AfterRequest += ctx => Log(string.Format("{0} {1} {2}", ctx.Request.Method, ctx.Request.Path, ctx.Response == null ? 0 : (int)ctx.Response.StatusCode));
                pipelines.OnError += (ctx, ex) =>
                {
                    Log(string.Format("Error: {0} {1}: {2}", ctx.Request.Method, ctx.Request.Path, ex));
                    return null;
                };
            }
        }
    }
}

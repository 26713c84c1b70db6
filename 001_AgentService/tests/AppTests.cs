/*
 * Runs the route tests through the shared in-process service. The close, restart and debug-logging
 * tests run against separate agent processes, so ending an agent doesn't end the test run. Child
 * starts those processes: it finds free ports, launches helper programs under mono and waits until
 * they accept connections. It also builds, once per run, a small executable whose Main calls
 * FrmMain.StartService, appends its process id to a file and runs a message loop, skipping the
 * licence check. Tests read that file to learn when a process serves and, after a restart, which
 * process came back.
 */
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Xunit;

namespace Agent_Service.Tests
{
    /// <summary>
    /// Child processes for the tests: the stand-ins, the agent, and an agent host that serves without the licence check.
    /// </summary>
    internal static class Child
    {
        /// <summary>
        /// Resolves names against the test run's base directory, where the agent's assemblies and
        /// its log file sit.
        /// </summary>
        internal static string File(string name) => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name);
        /// <summary>
        /// Path of the built AgentChild.exe, kept so it is built only once per run.
        /// </summary>
        private static string hostExe;

        internal static int FreePort()
        {
            // Port 0 lets the OS pick a free port, which is read and then released for the caller
            // to use.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        internal static Process Mono(string exe, string args) =>
            Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" " + args) { UseShellExecute = false });

        internal static Process Stub(string name, string exe, string args, int port)
        {
            var process = Mono(Path.GetFullPath(File(Path.Combine("../../../../../stubs", name, "bin/Debug/net48", exe))), args);
            // Polls until a TCP connect to the port succeeds, that is, until the child is
            // listening.
            Until(() => { try { new TcpClient("localhost", port).Close(); return true; } catch (SocketException) { return false; } });
            return process;
        }

        internal static void Until(Func<bool> condition)
        {
            // Up to 150 polls 100 ms apart, about 15 s; the final Assert fails the test if the
            // condition is still false.
            for (int i = 0; i < 150 && !condition(); i++)
                Thread.Sleep(100);
            Assert.True(condition());
        }

        /// <summary>
        /// A missing file reads as empty, so polling on a file not yet written simply continues.
        /// </summary>
        internal static string Read(string path) => System.IO.File.Exists(path) ? System.IO.File.ReadAllText(path) : "";

        /// <summary>
        /// Starts a process whose Main calls FrmMain.StartService and runs a window's message loop (as the agent does
        /// once its licence check has passed); it appends its process id to pidFile once it serves.
        /// </summary>
        internal static Process AgentHost(string url, string pidFile, string extra = "")
        {
            // AgentChild.exe is built on first use and reused by later tests.
            if (hostExe == null)
            {
                // References AgentService.exe and the Nancy assemblies so the child's source can
                // call FrmMain.StartService.
                var parameters = new CompilerParameters(new[] { "System.dll", "System.Windows.Forms.dll",
                    File("AgentService.exe"), File("Nancy.dll"), File("Nancy.Hosting.Self.dll") }, File("AgentChild.exe")) { GenerateExecutable = true };
                // The child takes the URL as a[0] and the pid file as a[1]. It writes its id only
                // after StartService returns, so a line in the file means the service is up, and
                // it stops the host when its message loop ends.
                var results = new Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(parameters,
                    "class AgentChild { [System.STAThread] static void Main(string[] a) {" +
                    " var host = Agent_Service.FrmMain.StartService(new System.Uri(a[0]));" +
                    " System.IO.File.AppendAllText(a[1], System.Diagnostics.Process.GetCurrentProcess().Id + \"\\n\");" +
                    " System.Windows.Forms.Application.Run(new System.Windows.Forms.Form()); host.Stop(); } }");
                // Any build error fails the test here.
                Assert.Empty(results.Errors);
                hostExe = results.PathToAssembly;
            }
            // The pid file path is quoted in case it contains spaces; extra arguments such as
            // --debug follow it on the child's command line.
            var process = Mono(hostExe, url + " \"" + pidFile + "\" " + extra);
            // Returns once the child has written its id.
            Until(() => Read(pidFile).Length > 0);
            return process;
        }
    }

    public class AppTests
    {
        private static readonly HttpClient client = new HttpClient();

        [Fact]
        public async Task About_ShowsTheDialog_AndAnswersOnceItIsClosed()
        {
            // The request runs on a pool thread because /about/ answers only after the dialog it
            // shows is closed.
            Task<HttpResponseMessage> request = Task.Run(() => AgentHost.Get("/about/"));
            AboutBox box = null;
            // The service runs in this process, so its dialog appears in OpenForms; waiting for
            // the handle makes the Invoke below possible.
            Child.Until(() => (box = Application.OpenForms.OfType<AboutBox>().FirstOrDefault()) != null && box.IsHandleCreated);
            string version = AppUtils.GetAppVersion(typeof(FrmMain));
            Assert.Contains(box.Controls.OfType<Label>(), l => l.Text.Contains("Agent Service") && l.Text.Contains(version) && l.Text.Contains("Copyright"));
            // While the dialog is open, the request must still be pending after 500 ms.
            Assert.NotSame(request, await Task.WhenAny(request, Task.Delay(500)));

            // The click is marshalled to the thread that owns the dialog; its OK result closes the
            // dialog and lets the route answer.
            box.Invoke(new Action(((Button)box.AcceptButton).PerformClick));

            // The JSON answer ends with " v" plus the version, then the closing quote and brace.
            Assert.EndsWith(" v" + version + "\"}", (await request).Body());
        }

        [Fact]
        public void AboutVersion_AnswersTheAgentsVersion()
        {
            Assert.Equal("{\"appVersion\":\"" + AppUtils.GetAppVersion(typeof(FrmMain)) + "\"}", AgentHost.Get("/about/version/").Body());
        }

        [Fact]
        public void AboutInfo_AnswersVersionComponentsMainboardAndNoLicence()
        {
            string body = AgentHost.Get("/about/info/").Body();

            Assert.Contains("\"version\":\"" + AppUtils.GetAppVersion(typeof(FrmMain)) + "\"", body);
            // Besides the version, the test expects the sample component, the mainboard serial
            // from the same WMI query, no activated licence and no ClickOnce URL.
            Assert.Contains("\"sample\":true", body);
            Assert.Contains("\"mainboard\":{\"serialNo\":\"" + License.HardwareInfo.getMainboardSerialNo() + "\"}", body);
            Assert.Contains("\"license\":{\"serialNo\":null}", body);
            Assert.Contains("\"clickOnceURL\":null", body);
        }

        [Fact]
        public void UnknownPath_Answers404Json()
        {
            HttpResponseMessage response = AgentHost.Get("/no/such/path/");

            Assert.Equal(HttpStatusCode.NotFound, response.Status());
            Assert.Equal("{\"statusCode\":404}", response.Body());
        }

        [Fact]
        public void Sample_ListsAddsGetsUpdatesAndDeletes()
        {
            // Starts from the current count because other tests share the same Sample instance;
            // the new item lands at index count.
            int count = Model.Sample.GetInstance().GetItems().Count;

            Assert.Equal(HttpStatusCode.NoContent, AgentHost.Post("/sample/", "{\"item\":\"added\"}").Status());
            Assert.Contains("\"count\":" + (count + 1) + ",", AgentHost.Get("/sample/").Body());
            Assert.Equal("{\"item\":\"added\"}", AgentHost.Get("/sample/" + count).Body());
            Assert.Equal(HttpStatusCode.NoContent, AgentHost.Send(HttpMethod.Put, "/sample/" + count, "{\"item\":\"updated\"}").Status());
            Assert.Equal("{\"item\":\"updated\"}", AgentHost.Get("/sample/" + count).Body());
            Assert.Equal(HttpStatusCode.NoContent, AgentHost.Send(HttpMethod.Delete, "/sample/" + count).Status());
            Assert.Contains("\"count\":" + count + ",", AgentHost.Get("/sample/").Body());
        }

        [Fact]
        public void Sample_Answers400ForABadIndexOrNoItem_And404PastTheEnd()
        {
            // The index equal to the count is one past the last item, so GET, PUT and DELETE there
            // answer 404, while a non-numeric index or a missing item answers 400.
            string end = "/sample/" + Model.Sample.GetInstance().GetItems().Count;

            Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Get("/sample/x").Status());
            Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Post("/sample/", "{}").Status());
            Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Send(HttpMethod.Put, "/sample/x", "{\"item\":\"a\"}").Status());
            Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Send(HttpMethod.Put, "/sample/0", "{}").Status());
            Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Send(HttpMethod.Delete, "/sample/x").Status());
            Assert.Equal(HttpStatusCode.NotFound, AgentHost.Get(end).Status());
            Assert.Equal(HttpStatusCode.NotFound, AgentHost.Send(HttpMethod.Put, end, "{\"item\":\"a\"}").Status());
            Assert.Equal(HttpStatusCode.NotFound, AgentHost.Send(HttpMethod.Delete, end).Status());
        }

        [Fact]
        public void Close_EndsTheAgent()
        {
            // Each lifecycle test runs its own agent process on a fresh port, so /close/ ends that
            // process and not the test run.
            string url = "http://localhost:" + Child.FreePort() + "/", pidFile = Path.GetTempFileName();
            using (Process agent = Child.AgentHost(url, pidFile))
            {
                // The answer isn't awaited because the process may end before replying; the check
                // is that it exits within 15 s.
                _ = client.GetAsync(url + "close/");

                Assert.True(agent.WaitForExit(15000));
            }
            File.Delete(pidFile);
        }

        [Fact]
        public async Task Restart_StartsTheAgentAgain()
        {
            string url = "http://localhost:" + Child.FreePort() + "/", pidFile = Path.GetTempFileName();
            using (Process agent = Child.AgentHost(url, pidFile))
            {
                _ = client.GetAsync(url + "restart/");

                Assert.True(agent.WaitForExit(15000));
                // Two ids, each ending in a newline, split into three pieces; e.g. "A\nB\n" gives
                // "A", "B", "", the second being the restarted agent.
                Child.Until(() => Child.Read(pidFile).Split('\n').Length == 3);
            }
            // The restarted agent is not this test's child process, so it is found by its id.
            int again = int.Parse(Child.Read(pidFile).Split('\n')[1]);
            Func<bool> running = () => Process.GetProcesses().Any(p => p.Id == again);
            try
            {
                Assert.Equal(HttpStatusCode.OK, (await client.GetAsync(url + "about/version/")).StatusCode);
                _ = client.GetAsync(url + "close/");
                // Closes the restarted agent and waits until its id is gone; the finally kills it
                // if it is still running.
                Child.Until(() => !running());
            }
            finally
            {
                if (running())
                    Process.GetProcessById(again).Kill();
                File.Delete(pidFile);
            }
        }

        [Fact]
        public async Task Debug_LogsStartAndEachRequest()
        {
            // The child logs to Config.LogFileName in the same base directory; deleting the file
            // first means only this run's lines are checked.
            string url = "http://localhost:" + Child.FreePort() + "/", pidFile = Path.GetTempFileName(), log = Child.File(Config.LogFileName);
            File.Delete(log);
            try
            {
                // --debug on the child's command line turns logging on in that process only.
                using (Process agent = Child.AgentHost(url, pidFile, "--debug"))
                {
                    await client.GetAsync(url + "sample/");
                    await client.PostAsync(url + "no/such/path/", null);
                    _ = client.GetAsync(url + "close/");
                    // Waiting for exit lets the last lines reach the log before it is read.
                    Assert.True(agent.WaitForExit(15000));
                }
                Assert.Contains("Service started on " + url, Child.Read(log));
                // Each request line holds method, path and status, written by the AfterRequest
                // hook that FrmMain's bootstrapper adds.
                Assert.Contains("GET /sample/ 200", Child.Read(log));
                Assert.Contains("POST /no/such/path/ 404", Child.Read(log));
            }
            finally
            {
                File.Delete(log);
                File.Delete(pidFile);
            }
        }

        [Fact]
        public void WithoutDebug_NothingIsLogged()
        {
            // The in-process service runs without --debug, so a request must leave no log file
            // behind.
            File.Delete(Child.File(Config.LogFileName));

            Assert.Equal(HttpStatusCode.OK, AgentHost.Get("/sample/").Status());

            Assert.False(File.Exists(Child.File(Config.LogFileName)));
        }
    }
}

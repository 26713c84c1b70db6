using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using System.Xml.Linq;
using Xunit;

namespace Agent_Service.Tests
{
    public class LicenseTests
    {
        private static readonly string licenseFile = Child.File(Config.LicenseFile);

        [Fact]
        public async Task Start_ActivationRefusedByTheLicenceServer_SaysWhyAndServesNothing()
        {
            string exe = Child.File("AgentService.exe"), log = Child.File(Config.LogFileName);
            Func<string, string> setting = key => XDocument.Load(exe + ".config").Descendants("add").First(a => (string)a.Attribute("key") == key).Attribute("value").Value;
            int port = new Uri(setting("LicenseServerUrl")).Port;
            File.Delete(log);
            using (Process server = Child.Stub("licence-server", "LicenceServer.exe", port + " 1.0 2026-01-01 HW CUST 10 5", port))
            using (Process agent = Child.Mono(exe, "--debug"))
            {
                try
                {
                    Child.Until(() => Child.Read(log).Contains("Not started"));
                    Assert.Contains("refused to activate this machine (HTTP 403)", Child.Read(log));
                    Assert.DoesNotContain("Service started", Child.Read(log));
                    await Assert.ThrowsAnyAsync<HttpRequestException>(() => new HttpClient().GetAsync(setting("ServiceUrl") + "about/version/"));
                    Assert.False(File.Exists(licenseFile));
                }
                finally
                {
                    agent.Kill();
                    server.Kill();
                    File.Delete(log);
                }
            }
        }

        [Fact]
        public void Start_LicenceServerStopped_SaysItCantBeReached_AndALicenceFileNotFittingThisMachineDoesNotCount()
        {
            string log = Child.File(Config.LogFileName);
            File.Delete(log);
            File.WriteAllLines(licenseFile, new[] { Config.SerialPrefix + "0001", new string('0', 64) });
            using (Process agent = Child.Mono(Child.File("AgentService.exe"), "--debug"))
            {
                try
                {
                    Assert.Null(License.License.getAppSerialNo());
                    Child.Until(() => Child.Read(log).Contains("Not started"));
                    Assert.Contains("can't be reached", Child.Read(log));
                    Assert.DoesNotContain("Service started", Child.Read(log));
                }
                finally
                {
                    agent.Kill();
                    File.Delete(log);
                    File.Delete(licenseFile);
                }
            }
        }
    }
}

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using Xunit;

namespace Agent_Service.Tests
{
    /// <summary>
    /// The /smart-card routes on the card stand-in, each test with a fresh copy of tests/card
    /// (a card without the MOI4 applet, whose MOI5 block is version 3).
    /// </summary>
    public class SmartCardTests : IDisposable
    {
        private const string Random64 = "0123456789abcdef0123456789abcdef0123456789abcdef0123456789abcdef";
        private readonly string cardDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

        public SmartCardTests()
        {
            Directory.CreateDirectory(cardDir);
            foreach (string file in Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "card")))
                File.Copy(file, Path.Combine(cardDir, Path.GetFileName(file)));
            Environment.SetEnvironmentVariable("SCAPI_CARD_DIR", cardDir);
            postConfig(true, 0.3, false);
        }

        public void Dispose()
        {
            AgentHost.Get("smart-card/disconnect/");
            Directory.Delete(cardDir, true);
        }

        private void setCard(string key, string value)
        {
            string conf = Path.Combine(cardDir, "card.conf");
            File.WriteAllLines(conf, File.ReadAllLines(conf).Select(line => line.StartsWith(key + "=") ? key + "=" + value : line));
        }

        private static void postConfig(bool showPreview, double duration, bool force)
        {
            string body = string.Format(System.Globalization.CultureInfo.InvariantCulture,
                "{{\"fpPreview\":{{\"showPreview\":{0},\"duration\":{1},\"dialogMoveable\":true}},\"fpVerify\":{{\"force\":{2}}}}}",
                showPreview.ToString().ToLower(), duration, force.ToString().ToLower());
            Assert.Equal(HttpStatusCode.NoContent, AgentHost.Post("smart-card/config/", body).Status());
        }

        private static Dictionary<string, object> json(HttpResponseMessage response, HttpStatusCode status = HttpStatusCode.OK)
        {
            Assert.Equal(status, response.Status());
            return (Dictionary<string, object>)new System.Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(response.Body());
        }

        private static Dictionary<string, object> connect() => json(AgentHost.Get("smart-card/connect/"));

        private static Dictionary<string, object> read(params string[] fields) =>
            json(AgentHost.Post("smart-card/read/", "{\"fields\":[\"" + string.Join("\",\"", fields) + "\"]}"));

        private static Dictionary<string, object> verify(string body) => json(AgentHost.Post("smart-card/verify/", body));

        private string envelopeOf(string random)
        {
            var hmac = new HMACSHA256(Encoding.ASCII.GetBytes("test-card-key-0002"));
            return string.Concat(hmac.ComputeHash(Encoding.ASCII.GetBytes(random)).Select(b => b.ToString("x2")));
        }

        [Fact]
        public void DeviceListsTheReadersOr404WithoutAny()
        {
            Assert.Equal(new object[] { "Virtual Smart Card Reader 0" }, json(AgentHost.Get("smart-card/device/"))["devices"]);

            setCard("readers", "");
            Assert.Equal(HttpStatusCode.NotFound, AgentHost.Get("smart-card/device/").Status());
        }

        [Fact]
        public void ConnectAnswersTheCardTypeAndRedirectsADeviceName()
        {
            Assert.Equal(38, connect()["cardType"]);

            var redirect = AgentHost.Get("smart-card/connect/Reader1");
            Assert.Equal(HttpStatusCode.MovedPermanently, redirect.Status());
            Assert.EndsWith("/smart-card/connect/?deviceName=Reader1", redirect.Headers.Location.ToString());

            var unknown = json(AgentHost.Get("smart-card/connect/?deviceName=Reader1"), HttpStatusCode.InternalServerError);
            Assert.Equal("UNKNOWN READER", unknown["errorMessage"]);
        }

        [Fact]
        public void InfoAnswersTheChipSerial()
        {
            connect();
            Assert.Equal("1122334455667788", json(AgentHost.Get("smart-card/info/"))["cid"]);
        }

        [Fact]
        public void ReadAnswersPublicFieldsAndSkipsWhatTheCardLacksOrKeepsPrivate()
        {
            connect();
            var data = read("personalID", "thaiName", "engName", "faceImage", "houseID", "nhsoPrivilege", "coupleName", "fatherName");

            Assert.Equal("1100200543218", data["personalID"]);
            Assert.Equal("นางสาว#สุดา##รักไทย", data["thaiName"]);
            Assert.Equal("Miss#Suda##Rakthai", data["engName"]);
            byte[] block = File.ReadAllBytes(Path.Combine(cardDir, "A000000054480001.0"));
            Assert.Equal(block.Skip(379).Take(block[377] * 256 + block[378]), Convert.FromBase64String((string)data["faceImage"]));
            Assert.Equal("10010054321", data["houseID"]);
            Assert.Equal("UCS", data["nhsoPrivilege"]);
            Assert.False(data.ContainsKey("coupleName"));
            Assert.False(data.ContainsKey("fatherName"));
        }

        [Fact]
        public void ReadAnswersPrivateFieldsAfterAVerifyWithPrivateAccess()
        {
            connect();
            json(AgentHost.Get("smart-card/authentication/"));
            Assert.Equal(true, verify("{\"privateAccess\":true}")["verifyStatus"]);

            Assert.Equal("นาย#สมบัติ##รักไทย", read("fatherName")["fatherName"]);
        }

        [Fact]
        public void ReadRefusesAnUnknownFieldAndAnswers500WhenTheCardFails()
        {
            connect();
            Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Post("smart-card/read/", "{\"fields\":[\"shoeSize\"]}").Status());

            setCard("card_reader", "");
            var error = json(AgentHost.Post("smart-card/read/", "{\"fields\":[\"personalID\"]}"), HttpStatusCode.InternalServerError);
            Assert.Equal(0x7D2, error["error"]);
            Assert.Equal("NO CARD PRESENT", error["errorMessage"]);
        }

        [Fact]
        public void AuthenticationAnswersPinOrFpAndTheLaserNumber()
        {
            connect();
            var auth = json(AgentHost.Get("smart-card/authentication/"));
            Assert.Equal("pin", auth["authenticationType"]);
            Assert.Equal("ME1-7654321-00", auth["laserNo"]);

            setCard("authorize", "fp");
            Assert.Equal("fp", json(AgentHost.Get("smart-card/authentication/"))["authenticationType"]);
        }

        [Fact]
        public void VerifyChecksThePinPad()
        {
            connect();
            json(AgentHost.Get("smart-card/authentication/"));
            var pass = verify("{\"nonce\":\"n1\"}");
            Assert.Equal(true, pass["verifyStatus"]);
            Assert.Matches("^[0-9a-f]{64}$", (string)pass["verifyHash"]);
            Assert.False(pass.ContainsKey("fingerIndex"));

            setCard("pinpad", "0000");
            var fail = verify("{}");
            Assert.Equal(false, fail["verifyStatus"]);
            Assert.Equal("PIN INCORRECT", fail["errorMessage"]);
            Assert.False(fail.ContainsKey("verifyHash"));
        }

        [Fact]
        public void VerifyChecksTheFingerWhileThePreviewWindowShowsIt()
        {
            setCard("authorize", "fp");
            connect();
            json(AgentHost.Get("smart-card/authentication/"));

            bool previewSeen = false;
            var request = Task.Run(() => verify("{}"));
            while (!request.IsCompleted)
                try { previewSeen |= Application.OpenForms.OfType<FrmPreviewFP>().Any(form => form.Visible); }
                catch (InvalidOperationException) { } // the request's thread changed the open forms meanwhile
            Assert.True(previewSeen);
            Assert.Equal(true, request.Result["verifyStatus"]);
            Assert.Equal(0, request.Result["fingerIndex"]);

            setCard("finger", "right-thumb");
            var fail = verify("{}");
            Assert.Equal(false, fail["verifyStatus"]);
            Assert.Equal("AUTHENTICATE FAILED", fail["errorMessage"]);
        }

        [Fact]
        public void VerifyCrossAuthenticatesTheCardUnlessForcedToVerifyTheHolder()
        {
            connect();
            json(AgentHost.Get("smart-card/authentication/"));
            var crossAuthen = verify("{\"crossAuthen\":{\"random\":\"" + Random64 + "\"}}");
            Assert.Equal(envelopeOf(Random64), ((Dictionary<string, object>)crossAuthen["crossAuthen"])["envelope"]);

            postConfig(true, 0.3, true);
            setCard("pinpad", "0000");
            var holder = verify("{\"crossAuthen\":{\"random\":\"" + Random64 + "\"}}");
            Assert.Equal(false, holder["verifyStatus"]);
            Assert.Null(holder["crossAuthen"]);
        }

        [Fact]
        public void VerifyCardAnswersTheEnvelopeOf64Characters()
        {
            connect();
            Assert.Equal(envelopeOf(Random64), json(AgentHost.Post("smart-card/verify/card/", "{\"random\":\"" + Random64 + "\"}"))["envelope"]);
            Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Post("smart-card/verify/card/", "{\"random\":\"" + Random64.Substring(1) + "\"}").Status());
        }

        [Fact]
        public void ConfigTakesTheCurrentAndTheDeprecatedBody()
        {
            postConfig(false, 1.5, true);
            var config = json(AgentHost.Get("smart-card/config/"));
            Assert.Equal(false, ((Dictionary<string, object>)config["fpPreview"])["showPreview"]);
            Assert.Equal(1.5m, Convert.ToDecimal(((Dictionary<string, object>)config["fpPreview"])["duration"]));
            Assert.Equal(true, ((Dictionary<string, object>)config["fpVerify"])["force"]);

            Assert.Equal(HttpStatusCode.NoContent, AgentHost.Post("smart-card/config/",
                "{\"fpPreview\":true,\"fpPreviewTime\":2,\"fpDialogMoveable\":true,\"forceVerifyFP\":false}").Status());
            config = json(AgentHost.Get("smart-card/config/"));
            Assert.Equal(2m, Convert.ToDecimal(((Dictionary<string, object>)config["fpPreview"])["duration"]));
            Assert.Equal(false, ((Dictionary<string, object>)config["fpVerify"])["force"]);
        }

        [Fact]
        public void CardRoutesAnswer400BeforeConnectAndAfterDisconnect()
        {
            connect();
            Assert.Equal(HttpStatusCode.NoContent, AgentHost.Get("smart-card/disconnect/").Status());

            Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Get("smart-card/info/").Status());
            Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Get("smart-card/authentication/").Status());
            Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Post("smart-card/read/", "{\"fields\":[\"personalID\"]}").Status());
            Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Post("smart-card/verify/", "{}").Status());
            Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Post("smart-card/verify/card/", "{\"random\":\"" + Random64 + "\"}").Status());
        }
    }
}

using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace Agent_Service.License
{
    public class License
    {
        /// <summary>
        /// The file that a past activation saved: the serial number on its first line, its md on the second.
        /// </summary>
        private static string LicensePath => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Config.LicenseFile);

        /// <summary>
        /// The serial number that a past activation saved for this machine, or null.
        /// </summary>
        public static string getAppSerialNo()
        {
            if (!File.Exists(LicensePath))
                return null;

            string[] lines = File.ReadAllLines(LicensePath);

            return lines.Length >= 2 && isValid(lines[0], lines[1]) ? lines[0] : null;
        }

        /// <summary>
        /// The licence check at start: null when the agent may run, else why it may not.
        /// </summary>
        /// <param name="serverURL">base URL of the licence server</param>
        public static string check(string serverURL)
        {
            if (!Config.EnableLicense || getAppSerialNo() != null)
                return null;

            if (string.IsNullOrEmpty(serverURL))
                return "No licence is activated on this machine and no licence server is set.";

            RequestAPI api = new RequestAPI(serverURL, "AgentService/" + AppUtils.GetAppVersion(typeof(License)));

            if (api.checkServer() == null)
                return string.Format("No licence is activated on this machine and the licence server ({0}) can't be reached.", serverURL);

            string hardwareID = HardwareInfo.getMainboardSerialNo();
            byte[] random = new byte[16];
            using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
                rng.GetBytes(random);
            string nonce = toHex(random);

            RequestAPI.ActivateResponse reply = api.activate(new RequestAPI.ActivateRequest { hardwareID = hardwareID, nonce = nonce, md = sha256Hex(hardwareID + nonce) });

            if (reply == null)
                return string.Format("The licence server refused to activate this machine (HTTP {0}).", (int)api.httpStatusCode);

            if (!isValid(reply.serialNo, reply.md))
                return "The licence server's answer does not fit this machine.";

            File.WriteAllLines(LicensePath, new[] { reply.serialNo, reply.md });

            return null;
        }

        private static bool isValid(string serialNo, string md)
        {
            return serialNo != null && serialNo.StartsWith(Config.SerialPrefix)
                && string.Equals(md, sha256Hex(HardwareInfo.getMainboardSerialNo() + serialNo), StringComparison.OrdinalIgnoreCase);
        }

        private static string sha256Hex(string input)
        {
            using (SHA256 sha = SHA256.Create())
                return toHex(sha.ComputeHash(Encoding.UTF8.GetBytes(input)));
        }

        private static string toHex(byte[] input)
        {
            return BitConverter.ToString(input).Replace("-", "").ToLowerInvariant();
        }
    }
}

// Stand-in for the licence server that the agent asks for its server information and for activation.
// The real licence server cannot be had here. This one answers GET /info/ from its command line and always
// refuses POST /activate/ (403 Forbidden): it is a stand-in and never issues a licence.
// Usage: mono LicenceServer.exe PORT VERSION BUILD_TIME HARDWARE_ID CUSTOMER_CODE QUOTA_TOTAL QUOTA_REMAIN

using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text;

namespace LicenceServer
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            ushort port;
            ulong total, remain;
            if (args.Length != 7
                || !ushort.TryParse(args[0], NumberStyles.None, CultureInfo.InvariantCulture, out port) || port == 0
                || !ulong.TryParse(args[5], NumberStyles.None, CultureInfo.InvariantCulture, out total)
                || !ulong.TryParse(args[6], NumberStyles.None, CultureInfo.InvariantCulture, out remain))
            {
                Console.Error.WriteLine("usage: LicenceServer.exe PORT VERSION BUILD_TIME HARDWARE_ID CUSTOMER_CODE QUOTA_TOTAL QUOTA_REMAIN");
                return 2;
            }

            string infoJson = "{"
                + "\"version\":" + JsonString(args[1])
                + ",\"buildTime\":" + JsonString(args[2])
                + ",\"hardwareID\":" + JsonString(args[3])
                + ",\"customerCode\":" + JsonString(args[4])
                + ",\"quota\":{\"total\":" + total.ToString(CultureInfo.InvariantCulture)
                + ",\"remain\":" + remain.ToString(CultureInfo.InvariantCulture) + "}}";

            string prefix = "http://localhost:" + port.ToString(CultureInfo.InvariantCulture) + "/";
            var listener = new HttpListener();
            listener.Prefixes.Add(prefix);
            try
            {
                listener.Start();
            }
            catch (Exception e) when (e is HttpListenerException || e is System.Net.Sockets.SocketException)
            {
                Console.Error.WriteLine("cannot listen on " + prefix + ": " + e.Message);
                return 1;
            }
            Console.WriteLine("licence server listening on " + prefix);

            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                try
                {
                    Handle(context, infoJson);
                }
                catch (Exception e)
                {
                    Console.Error.WriteLine("request failed: " + e.Message);
                    try { context.Response.Abort(); } catch (Exception) { }
                }
            }
        }

        private static void Handle(HttpListenerContext context, string infoJson)
        {
            HttpListenerRequest request = context.Request;
            string path = request.Url.AbsolutePath;
            string method = request.HttpMethod;

            // Read whatever the client sent, so the connection is left in a clean state.
            using (Stream body = request.InputStream)
                body.CopyTo(Stream.Null);

            if (method == "GET" && (path == "/info/" || path == "/info"))
                Reply(context.Response, 200, infoJson);
            else if (method == "POST" && (path == "/activate/" || path == "/activate"))
                Reply(context.Response, 403, "{\"error\":\"activation refused\",\"message\":\"this licence server stand-in never activates\"}");
            else
                Reply(context.Response, 404, "{\"error\":\"not found\",\"path\":" + JsonString(path) + "}");

            Console.WriteLine(method + " " + request.Url.PathAndQuery + " -> " + context.Response.StatusCode);
        }

        private static void Reply(HttpListenerResponse response, int status, string json)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(json);
            response.StatusCode = status;
            response.ContentType = "application/json; charset=utf-8";
            response.ContentLength64 = bytes.Length;
            using (Stream output = response.OutputStream)
                output.Write(bytes, 0, bytes.Length);
        }

        private static string JsonString(string s)
        {
            var sb = new StringBuilder(s.Length + 2);
            sb.Append('"');
            foreach (char c in s)
            {
                switch (c)
                {
                    case '"': sb.Append("\\\""); break;
                    case '\\': sb.Append("\\\\"); break;
                    case '\b': sb.Append("\\b"); break;
                    case '\f': sb.Append("\\f"); break;
                    case '\n': sb.Append("\\n"); break;
                    case '\r': sb.Append("\\r"); break;
                    case '\t': sb.Append("\\t"); break;
                    default:
                        if (c < 0x20)
                            sb.Append("\\u").Append(((int)c).ToString("x4", CultureInfo.InvariantCulture));
                        else
                            sb.Append(c);
                        break;
                }
            }
            sb.Append('"');
            return sb.ToString();
        }
    }
}

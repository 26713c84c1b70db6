/*
 * Gives every test one shared client of the agent's HTTP service on a fixed localhost port. The
 * service starts lazily on the first Send through FrmMain.StartService and stays up for the rest
 * of the run. Test parallelization is off for the assembly, so the lazy start and the shared
 * service see one test at a time.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Text;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Agent_Service.Tests
{
    /// <summary>
    /// Starts the agent's HTTP service once for the whole run, through the same start that FrmMain
    /// makes after the licence check, and calls its routes.
    /// </summary>
    internal static class AgentHost
    {
        internal static readonly string BaseUrl = "http://localhost:18089/";
        private static Nancy.Hosting.Self.NancyHost host;
        /// <summary>
        /// Redirects are not followed, so a test sees the status the route itself answers.
        /// </summary>
        private static readonly HttpClient client = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false });

        internal static HttpResponseMessage Send(HttpMethod method, string path, string json = null)
        {
            if (host == null)
                host = FrmMain.StartService(new Uri(BaseUrl));
            var request = new HttpRequestMessage(method, BaseUrl + path.TrimStart('/'));
            request.Headers.Accept.ParseAdd("*/*");
            if (json != null)
                request.Content = new StringContent(json, Encoding.UTF8, "application/json");
            // Blocks on .Result so the tests stay synchronous; a request that never completes
            // blocks its test too.
            return client.SendAsync(request).Result;
        }

        internal static HttpResponseMessage Get(string path) => Send(HttpMethod.Get, path);

        internal static HttpResponseMessage Post(string path, string json) => Send(HttpMethod.Post, path, json);

        internal static string Body(this HttpResponseMessage response) => response.Content.ReadAsStringAsync().Result;

        internal static HttpStatusCode Status(this HttpResponseMessage response) => response.StatusCode;
    }
}

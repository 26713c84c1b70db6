/*
 * Checks the agent's /ami/ routes against a separate AmiServer.exe process on a free port. The
 * tests cover the environment route's validation and a connect, request and disconnect round trip.
 * That round trip expects the server to echo the message, with the answer coming back as a JSON
 * byte array. They also cover the 500 answer carrying the socket error once the server has gone.
 * Each test first points the agent's process-wide AMI environment at its own server.
 */
using System;
using System.Diagnostics;
using System.Net;
using System.Text;
using Xunit;

namespace Agent_Service.Tests
{
    public class AmiTests
    {
        private static Process StartServer(out int port)
        {
            // FreePort picks a loopback port, and Stub returns only once that port accepts
            // connections, so the POST below points the agent at a listening server.
            port = Child.FreePort();
            Process server = Child.Stub("ami-server", "AmiServer.exe", port.ToString(), port);
            Assert.Equal(HttpStatusCode.NoContent, AgentHost.Post("/ami/environment/", "{\"host\":\"localhost\",\"port\":" + port + "}").Status());
            return server;
        }

        [Fact]
        public void Environment_NeedsHostAndPort()
        {
            // Either field missing is refused with 400.
            Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Post("/ami/environment/", "{\"port\":1234}").Status());
            Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Post("/ami/environment/", "{\"host\":\"localhost\"}").Status());
        }

        [Fact]
        public void ConnectRequestDisconnect_AnswersTheServersData()
        {
            int port;
            using (Process server = StartServer(out port))
            {
                try
                {
                    // Disconnecting first gives a known starting state, whatever an earlier test
                    // left connected; a request without a connection then answers 400.
                    Assert.Equal(HttpStatusCode.NoContent, AgentHost.Get("/ami/disconnect/").Status());
                    Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Post("/ami/request/", "{\"message\":\"ping\"}").Status());
                    Assert.Equal(HttpStatusCode.NoContent, AgentHost.Get("/ami/connect/").Status());
                    // An empty message is refused with 400 even while connected.
                    Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Post("/ami/request/", "{\"message\":\"\"}").Status());

                    var response = AgentHost.Post("/ami/request/", "{\"message\":\"ping\"}");

                    Assert.Equal(HttpStatusCode.OK, response.Status());
                    // The body lists the echoed bytes as numbers; e.g. "ping" gives
                    // {"data":[112,105,110,103]}.
                    Assert.Equal("{\"data\":[" + string.Join(",", Encoding.UTF8.GetBytes("ping")) + "]}", response.Body());
                    Assert.Equal(HttpStatusCode.NoContent, AgentHost.Get("/ami/disconnect/").Status());
                    Assert.Equal(HttpStatusCode.BadRequest, AgentHost.Post("/ami/request/", "{\"message\":\"ping\"}").Status());
                }
                finally
                {
                    server.Kill();
                }
            }
        }

        [Fact]
        public void Request_ServerGoneAway_Answers500WithTheSocketError()
        {
            int port;
            using (Process server = StartServer(out port))
            {
                Assert.Equal(HttpStatusCode.NoContent, AgentHost.Get("/ami/connect/").Status());
                // Killing the server and waiting for it to exit leaves the agent's open connection
                // dead before the request is sent.
                server.Kill();
                server.WaitForExit();

                var response = AgentHost.Post("/ami/request/", "{\"message\":\"ping\"}");

                Assert.Equal(HttpStatusCode.InternalServerError, response.Status());
                // The 500 body carries a digits-only errorCode as a string and a non-empty
                // errorMessage.
                Assert.Matches("^\\{\"errorCode\":\"\\d+\",\"errorMessage\":\".+\"\\}$", response.Body());
            }
        }
    }
}

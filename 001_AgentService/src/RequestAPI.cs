/*
 * Wraps a RestSharp client, fixed to one base URL and user agent, for two calls: a GET of server
 * info and a POST of activation data. Each call resets httpStatusCode to 0, stores the status that
 * was received, and returns the deserialized body only on 200 OK, otherwise null. Callers read
 * httpStatusCode afterwards to tell a failure from an empty result. The nested classes are the
 * JSON shapes sent and received.
 */
using RestSharp;
using System;
using System.Net;

namespace Agent_Service
{
    public class RequestAPI
	{
		private RestClient client;

		public HttpStatusCode httpStatusCode { get; private set; }
		public IWebProxy proxy
		{
			get { return client.Proxy; }
			set { client.Proxy = value; }
		}

		public RequestAPI(string baseURL, string userAgent)
		{
			this.client = new RestClient( baseURL );
			this.client.UserAgent = userAgent;
		}

		public ServerInfoResponse checkServer()
		{
			// Resetting first means that if Execute throws, the property reads 0 rather than the
			// status left over from the previous call.
			this.httpStatusCode = 0;

			var request = new RestRequest( "info/", Method.GET );
			// The tick count makes each info URL unique, so a cache between client and server
			// cannot answer with an earlier response.
			request.AddQueryParameter( "rnd", DateTime.Now.Ticks.ToString() ).AddHeader( "Accept", "application/json" );

			var response = this.client.Execute<ServerInfoResponse>( request );
			this.httpStatusCode = response.StatusCode;

			return this.httpStatusCode == HttpStatusCode.OK ? response.Data : null;
		}

		public ActivateResponse activate(ActivateRequest activateRequest)
		{
			this.httpStatusCode = 0;

			var request = new RestRequest( "activate/", Method.POST );
			request.AddHeader( "Accept", "application/json" ).AddJsonBody( activateRequest );

			var response = this.client.Execute<ActivateResponse>( request );
			this.httpStatusCode = response.StatusCode;

			return this.httpStatusCode == HttpStatusCode.OK ? response.Data : null;
		}

		public class ServerInfoResponse
		{
			public class Quota
			{
				public UInt64 total { get; set; }
				public UInt64 remain { get; set; }
			}
			public string version { get; set; }
			public string buildTime { get; set; }
			public string hardwareID { get; set; }
			public string customerCode { get; set; }
			public Quota quota { get; set; }
		}

		public class ActivateRequest
		{
			public string hardwareID { get; set; }
			public string nonce { get; set; }
			public string md { get; set; }
		}

		public class ActivateResponse
		{
			public string md { get; set; }
			public string serialNo { get; set; }
		}
	}
}

/*
 * Exposes an AMIHelper over HTTP under /ami. A POST sets the target host and port, GET connect and
 * disconnect open and close the link, and a POST request sends a message and returns the helper's
 * byte result as JSON. The helper comes from AMIHelper.getInstance(), while setEnvironment is
 * called statically on the class. The request route answers 400 while the helper reports no
 * connection.
 */
using Agent_Service.Model;
using Nancy;
using Nancy.ModelBinding;
using System;
using System.Collections.Generic;

namespace Agent_Service.Service
{
    internal class AMIRequestBodyModel
    {
        public string host { get; set; }
        public ushort port { get; set; }
    }

    internal class AMIRequestModel
    {
        public string message { get; set; }
    }

    public class AMI : NancyModule
    {
        private const string ROOT = "/ami";
        private AMIHelper amiHelper;

        public AMI()
        {
            amiHelper = AMIHelper.getInstance();

            Post[ROOT + "/environment/"] = _ =>
            {

                AMIRequestBodyModel amiRequestBodyModel;

                try
                {
                    // Binding errors from a malformed body become a 400 here instead of an
                    // unhandled exception.
                    amiRequestBodyModel = this.Bind<AMIRequestBodyModel>();
                }
                catch (Exception)
                {
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);
                }

                // An unbound or missing port keeps the ushort default 0, so 0 counts as absent. A
                // valid port is forwarded as a string, for example 5038 becomes "5038".
                if (string.IsNullOrEmpty(amiRequestBodyModel.host) || amiRequestBodyModel.port == 0)
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);

                AMIHelper.setEnvironment(amiRequestBodyModel.host, amiRequestBodyModel.port.ToString());

                return new ResponseWithHeader(HttpStatusCode.NoContent);
            };

            Get[ROOT + "/connect/"] = _ =>
            {
                // Connect is skipped when already connected, so repeated calls do not reconnect.
                // The reply is 204 whether or not Connect succeeds.
                if (!amiHelper.IsConnected)
                    amiHelper.Connect();

                return new ResponseWithHeader(HttpStatusCode.NoContent);
            };

            Post[ROOT + "/request/"] = _ =>
            {
                if (!amiHelper.IsConnected)
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);

                AMIRequestModel amiRequestModel;

                try
                {
                    amiRequestModel = this.Bind<AMIRequestModel>();
                }
                catch (Exception)
                {
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);
                }

                if (string.IsNullOrEmpty(amiRequestModel.message))
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);

                byte[] result = null;

                // The helper fills result through the ref argument and reports success. On
                // failure, its ErrorCode and ErrorMessage are copied into the JSON error body.
                bool success = amiHelper.Request(amiRequestModel.message, ref result);

                if (!success)
                {
                    var error = new Dictionary<string, string>()
                    {
                        { "errorCode", amiHelper.ErrorCode.ToString()},
                        { "errorMessage", amiHelper.ErrorMessage }
                    };

                    var response = Response.AsJson(error, HttpStatusCode.OK);
                    // AsJson is built with OK and then switched to 500, so the JSON error body is
                    // sent with an error status.
                    response.StatusCode = HttpStatusCode.InternalServerError;

                    return response;
                }
                var responseData = new Dictionary<string, byte[]>()
                {
                    {"data", result }
                };

                return Response.AsJson(responseData, HttpStatusCode.OK);
            };

            Get[ROOT + "/disconnect/"] = _ =>
            {
                if (amiHelper.IsConnected)
                    amiHelper.Disconnect();

                return new ResponseWithHeader(HttpStatusCode.NoContent);
            };



            // Marks AMI in the shared component list that the About module's /info route reports.
            // This runs each time the module is constructed.
            Config.ComponentList["AMI"] = true;
        }
    }
}

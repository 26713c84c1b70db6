/*
 * Turns Nancy 404 responses into a small JSON body `{"statusCode":404}`. HandlesStatusCode limits
 * it to NotFound, and Handle skips responses that already carry a JSON content type.
 */
using Nancy;
using Nancy.ErrorHandling;
using Nancy.Responses.Negotiation;
using System;
using System.Text;

namespace Agent_Service
{
    public class PageNotFoundHandler : IStatusCodeHandler
    {
        public void Handle(HttpStatusCode statusCode, NancyContext context)
        {
            // A response already declared as JSON is left untouched, so a module's own JSON body
            // for a 404 is not replaced by the generic one.
            if (context.Response.ContentType.StartsWith("application/json"))
                return;

            context.Response.WithContentType("application/json; charset=utf-8").Contents = stream =>
            {
                byte[] bytes = Encoding.UTF8.GetBytes("{\"statusCode\":404}");
                stream.Write(bytes, 0, bytes.Length);
            };
        }

        public bool HandlesStatusCode(HttpStatusCode statusCode, NancyContext context)
        {
            return statusCode == HttpStatusCode.NotFound;
        }
    }


}

/*
 * A Nancy response that sets only the given status code and no body, used for the bare 400 and 204
 * replies.
 */
using Nancy;
namespace Agent_Service
{
    public class ResponseWithHeader : Nancy.Response
    {
        public ResponseWithHeader(HttpStatusCode httpStatusCode)
        {
            this.StatusCode = httpStatusCode;
        }
    }
}

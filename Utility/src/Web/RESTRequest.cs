/*
 * A BaseRequest that starts with the GET method and takes only a base URL.
 */
namespace Utility.Web
{
    public class RESTRequest : BaseRequest
    {
        public RESTRequest(string baseUrl) : base(RequestType.GET, baseUrl)
        {
        }
    }
}

/*
 * Builds and sends an HTTP request from a base URL, a method and a list of parameters joined into
 * the query string. Send creates a fresh HttpWebRequest on each call from the current parameters
 * and content type, then awaits the response without writing a body.
 */
using System;
using System.Net;
using System.Collections.ObjectModel;
using System.Threading.Tasks;

namespace Utility.Web
{
    public abstract class BaseRequest
    {
        public RequestType Type { get; set; }
        public string BaseURL { get; }
        public ObservableCollection<RequestParameter> Parameters { get; }
        public ContentType ContentType { get; set; }

        public BaseRequest(RequestType type, string baseUrl)
        {
            ContentType = Web.ContentType.None;
            Parameters = new ObservableCollection<RequestParameter>();
            Type = type;
            BaseURL = baseUrl;
        }

        protected virtual HttpWebRequest BuildRequest()
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(BuildURL());
            request.Method = Type.ToString();

            // The comparison is by text because each ContentType.None access returns a new
            // instance, so a reference comparison would never match; for None the header stays
            // unset.
            if (!ContentType.ToString().Equals(Web.ContentType.None.ToString()))
            {
                request.ContentType = ContentType.ToString();
            }

            return request;
        }

        public void AddParameter(RequestParameter parameter)
        {
            Parameters.Add(parameter);
        }

        public async Task<WebResponse> Send()
        {
            return await BuildRequest().GetResponseAsync();
        }

        protected string BuildParametersString()
        {
            string parms = "";
            foreach (RequestParameter param in Parameters)
            {
                parms += param.ToString() + '&';
            }

            // The trailing '&' is cut off: parameters a=1 and b=2 give "a=1&b=2", and no
            // parameters give an empty string.
            return parms.Length != 0 ? parms.Substring(0, parms.Length - 1) : "";
        }

        protected string BuildURL()
        {
            // With no parameters the URL still ends with "?".
            return BaseURL + "?" + BuildParametersString();
        }
    }
}

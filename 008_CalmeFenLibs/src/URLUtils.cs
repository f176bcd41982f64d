using System.Web;
using System.Web.Security;

namespace CalmeFen.Libs
{
    public class URLUtils
    {

        public static string GetBaseURL(HttpContextBase httpContext)
        {
            string baseUrl = httpContext.Request.Url.Scheme + "://" + httpContext.Request.Url.Host;
            if (httpContext.Request.Url.Port != 80)
                baseUrl += ":" + httpContext.Request.Url.Port;
            return baseUrl;
        }
        /// <summary>
        /// Same result as the HttpContextBase overload.
        /// </summary>
        public static string GetBaseURL(HttpContext httpContext)
        {
            string baseUrl = httpContext.Request.Url.Scheme + "://" + httpContext.Request.Url.Host;
            if (httpContext.Request.Url.Port != 80)
                baseUrl += ":" + httpContext.Request.Url.Port;
            return baseUrl;
        }



    }
}

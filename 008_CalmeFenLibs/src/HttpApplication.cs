/*
 * Stores and reads strings in ASP.NET application state shared by all requests. Outside a request
 * SetItem does nothing and GetItem returns null; a stored non-string value makes GetItem's cast
 * throw.
 */
namespace CalmeFen.Libs
{
    public class HttpApplication
    {
        public static void SetItem(string key, string value)
        {
            if (System.Web.HttpContext.Current != null)
            {
                System.Web.HttpContext.Current.Application.Set(key, value);
            }
        }

        public static string GetItem(string key)
        {
            if (System.Web.HttpContext.Current != null)
            {
                return (string) System.Web.HttpContext.Current.Application.Get(key);
            }
            else
            {
                return null;
            }
        }
    }
}

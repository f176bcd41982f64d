/*
 * Sends bearer-authenticated requests to the server, using the configured Host or Application's
 * default root URL as the base. The token is a static field set through SetToken and read at every
 * call, so calls made before it is set send the header "Bearer " with no token. RPC calls go
 * through HTTPUtils.CallRPC, while binary downloads use their own HttpClient.
 */
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;
using System.Net.Http;
using System.Threading;
using CalmeFen.Libs;

namespace CalmeFen.POS.Core
{
    public class ServerConnectionManager
    {
        private static string token = null;

        public static string ServerURL(ClientConfiguration clientConfiguration)
        {
            // A non-empty Host overrides the default root URL.
            if (!string.IsNullOrEmpty(clientConfiguration.Host))
                return clientConfiguration.Host;
            return Application.DefaultRootUrl();
        }

        public static HTTPUtils.CallRPCResponse CallAuthenticatedRPC(string endpoint, object data, string method, ClientConfiguration clientConfiguration, IContext context)
        {
            // The endpoint is appended with no separator added, so the host or the endpoint must
            // provide the slash.
            return HTTPUtils.CallRPC(ServerURL(clientConfiguration) + endpoint, data, null, method, "Bearer " + token, context);
        }

        public static HTTPUtils.CallRPCResponse CallAuthenticatedRPC(string endpoint, object data, string method, ClientConfiguration clientConfiguration, IContext context, string contentType)
        {
            return HTTPUtils.CallRPC(ServerURL(clientConfiguration) + endpoint, data, null, method, "Bearer " + token, context, contentType);
        }

        /// <summary>
        /// Same call as CallAuthenticatedRPC, against the given host instead of the configured one.
        /// </summary>
        public static HTTPUtils.CallRPCResponse CallAuthenticatedRPCAtHost(string host, string endpoint, object data, string method, IContext context)
        {
            return HTTPUtils.CallRPC(host + endpoint, data, null, method, "Bearer " + token, context);
        }

        public static void SetToken(string token)
        {
            ServerConnectionManager.token = token;
        }

        public static byte[] DownloadAuthenticatedBinary(string endpoint, ClientConfiguration clientConfiguration)
        {
            // Each download creates and disposes its own client and allows up to two minutes.
            using (var client = new HttpClient())
            {
                client.Timeout = System.TimeSpan.FromMinutes(2);
                client.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", token);
                // This blocks on the task; a failed or timed-out request surfaces as an
                // AggregateException from Result.
                return client.GetByteArrayAsync(ServerURL(clientConfiguration) + endpoint).Result;
            }
        }
    }
}

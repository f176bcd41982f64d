/*
 * Checks whether the server can be reached and fetches the login information for the configured
 * schema. When a new API host is configured, reachability means that a GetLoginInformation call
 * against that host completed without throwing. Otherwise it means that the nop endpoint answered
 * 200 through ServerConnectionManager. Any exception is logged and reported as no connection.
 */
using System;
using System.Collections.Generic;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Core.Services
{
    /// <summary>
    /// Comprobación de conectividad con el servidor y obtención de la información de login.
    /// </summary>
    public static class ConnectivityService
    {
        public static bool IsConnectionAvailable(ClientConfiguration clientConfiguration, IContext context)
        {
            try
            {
                if (!string.IsNullOrEmpty(clientConfiguration.NewApiHost))
                {
                    // The returned information is discarded; only the absence of an exception
                    // matters here.
                    GetLoginInformation(clientConfiguration, context);
                    return true;
                }

                var response = ServerConnectionManager.CallAuthenticatedRPC("/api/accountapi/nop/", null, "GET", clientConfiguration, context);
                // Only 200 counts as connected; any other code returns false without logging.
                return response.responseCode == 200;
            }
            catch (Exception ex)
            {
                Log.wl("IsConnectionAvailable", ex, context, 0);
                return false;
            }
        }

        public static LoginInformation GetLoginInformation(ClientConfiguration clientConfiguration, IContext context)
        {
            var parameters = new Dictionary<string, string>
            {
                ["schemaId"] = clientConfiguration.SchemaId.ToString()
            };

            // The host is chosen by the same NewApiHost rule as IsConnectionAvailable. Content is
            // cast to string before deserializing, so non-string content throws
            // InvalidCastException to the caller.
            object content = !string.IsNullOrEmpty(clientConfiguration.NewApiHost)
                ? ServerConnectionManager.CallAuthenticatedRPCAtHost(clientConfiguration.NewApiHost, "/api/accountapi/GetLoginInformation", parameters, "GET", context).content
                : ServerConnectionManager.CallAuthenticatedRPC("/api/AccountApi/GetLoginInformation", parameters, "GET", clientConfiguration, context).content;

            return JSonUtils.DeserializeObject<LoginInformation>((string)content);
        }
    }
}

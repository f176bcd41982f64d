using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using static CalmeFen.Libs.HTTPUtils;

namespace CalmeFen.POS.Core
{
    /// <summary>
    /// Implementación por defecto del transporte HTTP: delega a <c>HTTPUtils.CallRPC</c>
    /// de <c>CalmeFen.Libs</c>.
    /// </summary>
    /// <remarks>
    /// E14 Tarea 2.2 — Un valor de autorización Basic viaja como header <c>Authorization</c>
    /// adicional; cualquier otro valor se pasa tal cual como <c>authorizationHeader</c>.
    /// </remarks>
    public sealed class DefaultHttpTransport : IHttpTransport
    {
        public CallRPCResponse CallRPC(string url, object data, string method, string authorizationHeader, IContext context)
        {
            // This must run before the call, because it may null out authorizationHeader so the
            // Basic value is sent only through the extra header.
            var additionalHeaders = SplitBasicAuthorization(ref authorizationHeader);
            return HTTPUtils.CallRPC(url, data, additionalHeaders, method, authorizationHeader,
                context, "application/json", null);
        }

        public CallRPCResponse CallRPC(string url, object data, string method, string authorizationHeader, IContext context, string contentType)
        {
            var additionalHeaders = SplitBasicAuthorization(ref authorizationHeader);
            return HTTPUtils.CallRPC(url, data, additionalHeaders, method, authorizationHeader,
                context, contentType, null);
        }

        /// <summary>
        /// Si el valor de autorización es Basic (<c>client_id:client_secret</c> en
        /// base64), lo mueve a un header <c>Authorization</c> adicional y deja
        /// <paramref name="authorizationHeader"/> en <c>null</c>. Cualquier otro valor
        /// queda como estaba y no se agregan headers.
        /// </summary>
        private static Dictionary<string, string> SplitBasicAuthorization(ref string authorizationHeader)
        {
            // The comparison is ordinal and case-sensitive and needs the trailing space. A value
            // such as "basic xyz" or a Bearer token is passed through unchanged.
            if (authorizationHeader == null || !authorizationHeader.StartsWith("Basic ", StringComparison.Ordinal))
            {
                return null;
            }
            var headers = new Dictionary<string, string>();
            headers.Add("Authorization", authorizationHeader);
            authorizationHeader = null;
            return headers;
        }

        public byte[] DownloadBinary(string url, string bearerToken)
        {
            // Descarga cruda: body binario, sin wrapper JSON, autenticada por Bearer.
            using (var http = new HttpClient())
            {
                // The two-minute timeout bounds large binary downloads. Going through .Result
                // blocks the caller, and a failure surfaces as an AggregateException.
                http.Timeout = TimeSpan.FromMinutes(2);
                http.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", bearerToken);
                return http.GetByteArrayAsync(url).Result;
            }
        }
    }
}

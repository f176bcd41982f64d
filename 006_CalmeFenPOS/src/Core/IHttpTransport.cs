using CalmeFen.Interfaces;
using static CalmeFen.Libs.HTTPUtils;

namespace CalmeFen.POS.Core
{
    /// <summary>
    /// E14 Tarea 2.2 — Transporte HTTP del POS hacia el servidor. Abstrae
    /// <c>CalmeFen.Libs.HTTPUtils</c>.
    /// </summary>
    /// <remarks>
    /// La implementación por defecto es <see cref="DefaultHttpTransport"/>.
    /// </remarks>
    public interface IHttpTransport
    {
        /// <summary>
        /// This overload always sends "application/json" as the content type in the default
        /// transport.
        /// </summary>
        CallRPCResponse CallRPC(string url, object data, string method, string authorizationHeader, IContext context);

        CallRPCResponse CallRPC(string url, object data, string method, string authorizationHeader, IContext context, string contentType);

        /// <summary>
        /// Descarga cruda de un endpoint que devuelve bytes binarios, autenticada por
        /// Bearer. No atraviesa <c>CallRPC</c>/<c>HTTPUtils</c>.
        /// </summary>
        byte[] DownloadBinary(string url, string bearerToken);
    }
}

using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Core.Services
{
    /// <summary>
    /// Lógica pura (sin conexión ni Context) de la sincronización de estados de las órdenes con el central.
    /// </summary>
    public static class OrdenSincronizacionEstados
    {
        public const string K_PROCESADA = "Procesada";
        public const string K_ANULADA   = "Anulada";
        public const string K_CANCELADA = "Cancelada";

        /// <summary>
        /// Estados a subir, en orden. Una orden anulada que nunca emitió comprobante (ej. reservada desde
        /// vendedor) pasa directo a Cancelada.
        /// </summary>
        public static IList<string> Secuencia(OrdenVenta orden)
        {
            if (orden.ORDV_ANULADA != true)
                return new List<string> { K_PROCESADA };
            if (!TieneComprobanteEmitido(orden))
                return new List<string> { K_CANCELADA };
            return new List<string> { K_PROCESADA, K_ANULADA };
        }

        /// <summary>Estado (ESTA_NOMBRE) de la orden en una respuesta GetDataInstances, o null si no está.</summary>
        public static string LeerEstado(string respuestaJson, string ordvGuid)
        {
            JToken orden = BuscarPorGuid(respuestaJson, ordvGuid);
            return orden == null ? null : (string)orden["ESTA_NOMBRE"];
        }

        /// <summary>Id del central ('id') de la orden en una respuesta GetDataInstances, o null si no está o no viene.</summary>
        public static int? LeerId(string respuestaJson, string ordvGuid)
        {
            JToken orden = BuscarPorGuid(respuestaJson, ordvGuid);
            return orden?["id"] != null ? (int?)orden["id"] : null;
        }

        /// <summary>¿El mensaje del central es una rechazo por clave duplicada?</summary>
        public static bool EsClaveDuplicada(string mensaje)
        {
            if (string.IsNullOrEmpty(mensaje)) return false;
            return mensaje.IndexOf("Clave duplicada", StringComparison.OrdinalIgnoreCase) >= 0
                || mensaje.IndexOf("Cannot insert duplicate", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        // Reconciliación de remoteId: detalles y tickets se parean por GUID, las devoluciones por contenido.
        public static int? BuscarRemoteIdDeDetalle(OrdenVentaDetalle local, IEnumerable<OrdenVentaDetalle> remotos)
        {
            return BuscarRemoteIdPorGuid(local?.DEDO_GUID, remotos, d => d.DEDO_GUID, d => d.remoteId);
        }

        public static int? BuscarRemoteIdDeTicket(TicketDeOv local, IEnumerable<TicketDeOv> remotos)
        {
            if (string.IsNullOrEmpty(local?.TIDO_GUID) || remotos == null) return null;
            foreach (var r in remotos)
            {
                if (string.Equals(r.TIDO_GUID, local.TIDO_GUID, StringComparison.OrdinalIgnoreCase))
                    return r.remoteId;
            }
            return null;
        }

        public static int? BuscarRemoteIdDeDevolucion(Devolucion local, IEnumerable<Devolucion> remotos)
        {
            if (local == null || remotos == null) return null;
            foreach (var r in remotos)
            {
                if (r.MATE_ID_MATE == local.MATE_ID_MATE && r.Cantidad == local.Cantidad
                    && r.PrecioUnitario == local.PrecioUnitario && r.PrecioUnitarioFinal == local.PrecioUnitarioFinal)
                    return r.remoteId;
            }
            return null;
        }

        private static int? BuscarRemoteIdPorGuid<T>(string guidLocal, IEnumerable<T> remotos, Func<T, string> guid, Func<T, int> remoteId)
        {
            if (string.IsNullOrEmpty(guidLocal) || remotos == null) return null;
            foreach (var r in remotos)
            {
                if (string.Equals(guid(r), guidLocal, StringComparison.OrdinalIgnoreCase))
                    return remoteId(r);
            }
            return null;
        }

        /// <summary>
        /// Fila de la orden con ese GUID dentro de una respuesta de GetDataInstances, sea cual sea el formato
        /// del envelope (array pelado, {data}, {results} o {instances}).
        /// </summary>
        private static JToken BuscarPorGuid(string respuestaJson, string ordvGuid)
        {
            if (string.IsNullOrWhiteSpace(respuestaJson) || string.IsNullOrWhiteSpace(ordvGuid)) return null;

            JToken root;
            try { root = JToken.Parse(respuestaJson); } catch { return null; }

            JArray rows = root as JArray ?? root["data"] as JArray ?? root["results"] as JArray ?? root["instances"] as JArray;
            if (rows == null) return null;

            return rows.FirstOrDefault(o => string.Equals((string)o["ORDV_GUID"], ordvGuid, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>La orden emitió comprobante si no es reservada desde vendedor y sus tickets suman más de 0.</summary>
        private static bool TieneComprobanteEmitido(OrdenVenta orden)
        {
            if (orden.ORDV_CODIGO_POS == OrdenVenta.CodigoPos.RESERVADODESDEVENDEDOR)
                return false;
            return orden.TicketDeOv != null && orden.ORDV_TOTAL_TICKETS_OV > 0;
        }
    }
}

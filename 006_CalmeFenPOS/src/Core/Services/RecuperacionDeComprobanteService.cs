using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Core.Services
{
    /// <summary>
    /// Recuperación de un comprobante del que no se tiene copia local: la orden se trae del central
    /// y se deja abierta para anularla como cualquier otra.
    /// </summary>
    public static class RecuperacionDeComprobanteService
    {
        /// <summary>
        /// Comprobantes con ese número en el central, vía la búsqueda pública de la entidad ORDEN_DE_VENTA.
        /// </summary>
        public static IList<ComprobanteEncontrado> BuscarPorNroComprobante(long nroFactura, IContext context, ClientConfiguration clientConfiguration)
        {
            var parameters = new Dictionary<string, string>();
            string uri = "/api/public/ORDEN_DE_VENTA/search?schemaId=" + context.schemaId
                + "&ORDV_NRO_FACTURA=" + Uri.EscapeDataString(nroFactura.ToString());

            HTTPUtils.CallRPCResponse response = ServerConnectionManager.CallAuthenticatedRPC(uri, parameters, "GET", clientConfiguration, context);

            return ParsearResultados(response?.content as string)
                .Where(c => c.NroFactura == nroFactura)
                .ToList();
        }

        /// <summary>
        /// Separado del RPC para que se pueda testear: acepta array pelado, {data}, {results} o {instances}.
        /// </summary>
        public static IList<ComprobanteEncontrado> ParsearResultados(string respuestaJson)
        {
            var resultado = new List<ComprobanteEncontrado>();
            if (string.IsNullOrWhiteSpace(respuestaJson)) return resultado;

            JToken root;
            try { root = JToken.Parse(respuestaJson); } catch { return resultado; }

            JArray rows = root as JArray ?? root["data"] as JArray ?? root["results"] as JArray ?? root["instances"] as JArray;
            if (rows == null) return resultado;

            return rows.Where(o => o["id"] != null).Select(o => new ComprobanteEncontrado
            {
                RemoteId = (int)o["id"],
                NroFactura = (long?)o["ORDV_NRO_FACTURA"],
                Fecha = (DateTime?)o["ORDV_FECHA"],
                Cliente = (string)o["ORDV_CLIE_NOMBRE"] ?? (string)o["CLIE_NOMBRE"],
                Total = (decimal?)o["ORDV_TOTAL_CON_DESCUENTOS"],
                Estado = (string)o["ESTA_NOMBRE"],
                Guid = (string)o["ORDV_GUID"],
                YaAnulada = EsVerdaderoLegacy(o["ORDV_ANULADA"]),
            }).ToList();
        }

        /// <summary>
        /// Acepta bool o texto: "S", "SI", "TRUE" o "1" cuentan como verdadero.
        /// </summary>
        private static bool EsVerdaderoLegacy(JToken token)
        {
            if (token == null || token.Type == JTokenType.Null) return false;
            if (token.Type == JTokenType.Boolean) return (bool)token;
            string s = ((string)token ?? "").Trim().ToUpperInvariant();
            return s == "S" || s == "SI" || s == "TRUE" || s == "1";
        }

        /// <summary>
        /// Trae la orden del central y la deserializa sobre la copia local (si existe) o como nueva (id en 0).
        /// Falla si la orden ya figura anulada en este POS o en el central.
        /// </summary>
        public static OrdenVenta TraerAOrdenesAbiertas(int remoteId, IContext context, ClientConfiguration clientConfiguration)
        {
            var rep = new RepOrden(context, clientConfiguration);

            var local = (OrdenVenta)rep.GetInstances(context, "REMOTEID = " + remoteId, true).FirstOrDefault();
            if (local != null && (local.ORDV_ANULADA ?? false))
            {
                throw new InvalidOperationException("El comprobante ya figura como anulado en este POS. No se puede anular dos veces.");
            }

            string json = TraerJsonDelCentral(remoteId, context, clientConfiguration);
            if (string.IsNullOrWhiteSpace(json))
            {
                throw new InvalidOperationException("El central no devolvió la orden " + remoteId + ".");
            }

            var orden = (OrdenVenta)rep.DeserializeInstance(json, local?.id ?? 0, remoteId);
            if ((orden.ORDV_ANULADA ?? false))
            {
                throw new InvalidOperationException("El comprobante ya figura como anulado en el central. No se puede anular dos veces.");
            }

            Log.wl($"[RecuperacionDeComprobante] Orden {orden.ORDV_NRO_ORDEN} (online {remoteId}) recuperada del central y marcada como abierta.", 1, context);
            return orden;
        }

        /// <summary>
        /// El JSON completo de la orden `remoteId` en el central.
        /// </summary>
        private static string TraerJsonDelCentral(int remoteId, IContext context, ClientConfiguration clientConfiguration)
        {
            var parameters = new Dictionary<string, string>
            {
                ["schemaId"] = clientConfiguration.SchemaId.ToString(),
                ["entityName"] = "ORDEN_DE_VENTA",
                ["id"] = remoteId.ToString(),
            };

            HTTPUtils.CallRPCResponse response = ServerConnectionManager.CallAuthenticatedRPC(
                "/api/InstancesAPI/GetInstanceFull", parameters, "GET", clientConfiguration, context);

            return (string)response.content;
        }

        /// <summary>
        /// Una fila de la búsqueda del central.
        /// </summary>
        public class ComprobanteEncontrado
        {
            public int RemoteId { get; set; }
            public long? NroFactura { get; set; }
            public DateTime? Fecha { get; set; }
            public string Cliente { get; set; }
            public decimal? Total { get; set; }
            public string Estado { get; set; }   // ESTA_NOMBRE
            public string Guid { get; set; }     // ORDV_GUID
            public bool YaAnulada { get; set; }

            public string Descripcion => $"Comprobante {NroFactura} — {Fecha:dd/MM/yyyy} — {Cliente} — {Total:C}{(YaAnulada ? " (ANULADA)" : "")}";
        }
    }
}

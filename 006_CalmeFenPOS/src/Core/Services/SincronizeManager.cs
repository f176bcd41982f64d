/*
 * Uploads local orders, reconciles customers both ways and replaces the catalogue tables with the
 * central's rows, in that order within Sincronize. All reads from the central go through
 * Descargar, which pages the query route; order uploads go through Subir, which turns a thrown
 * exception into a failed SaveResultFull. A failed table download or customer step adds text to a
 * shared error list, and the later steps still run. SincronizarProductos reuses the table download
 * for MATERIAL and STOCK only, and throws instead of returning errors. CustomerSyncTracker
 * brackets the customer step with TryBegin and End, and records each run's start and outcome for
 * the next run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DriversPOSCommon;
using Newtonsoft.Json.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Business.Helpers;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core.Model;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Core.Services
{
    public class SincronizeResult
    {
        /// <summary>
        /// Entries read "ENTITY: message" for tables and customers; Sincronize returns the list
        /// without throwing, so the caller must inspect it.
        /// </summary>
        public List<string> errors = new List<string>();
    }

    /// <summary>
    /// Synchronisation with the central: the orders not yet synchronised go up, the customers go
    /// both ways, and every other local table is downloaded whole through the query route.
    /// </summary>
    public static class SincronizeManager
    {
        /// <summary>
        /// A page shorter than this ends the paging in Descargar.
        /// </summary>
        private const int K_PAGE_SIZE = 1000;

        /// <summary>
        /// Builds fresh repositories bound to the given context on each call; the key of each pair
        /// is used verbatim in the query route URL.
        /// </summary>
        private static IEnumerable<EntitySyncDefinition> Entidades(IContext context)
        {
            // A repeated key would throw while the dictionary is built, aborting the whole
            // synchronisation before any table is touched.
            return new Dictionary<string, IRepository>
            {
                { "PUNTO_VENTA", new RepPuntoVenta() }, { "CAJA", new RepCaja(context) }, { "BANCO", new RepBanco(context) },
                { "CONCEPTO_DE_COBRO_EL", new RepConceptoCobroElectronico(context) }, { "CONDICION_IVA", new RepCondicionIVA() },
                { "CONDICION_VENTA", new RepCondicionVenta() }, { "DESCUENTOS_RECARGOS_", new RepDescuentosYRecargosTarjeta(context) },
                { "DESCUENTOS_Y_RECARGO", new RepDescuentosYRecargosEfectivo(context) }, { "ESCALAMIENTO_DE_DESC", new RepEscalamientoDeDescu() },
                { "FACTURA_SEGUN_CONDIC", new RepFactSCondic() }, { "GRUPO_MATERIAL", new RepGrupoMaterial() },
                { "SUBGRUPO_MATERIAL", new RepSubgrupoMaterial() }, { "MATERIAL", new RepMaterial(context) },
                { "UBICACION_STOCK", new RepUbicacionStock() }, { "UBICACION_POR_SUCURS", new RepUbicacionPorSucursal() },
                { "STOCK", new RepStock(context) }, { "MONEDA", new RepMoneda() }, { "PAIS", new RepPais() },
                { "PROVINCIA", new RepProvincia() }, { "TARJETA_CON_CARGA", new RepTarjetaConCarga() },
                { "TIPODEFACTURA", new RepTipoDeFactura() }, { "TIPO_DE_DOCUMENTO", new RepTipoDeDocumento() },
                { "VENDEDORES_HABITUALE", new RepVendedoresHabituales() },
            }.Select(e => new EntitySyncDefinition { entityName = e.Key, rep = e.Value });
        }

        /// <summary>
        /// forceSyncronize may be null; of its names, only "CLIENTE_POS" is looked at here, and it
        /// forces a full customer download.
        /// </summary>
        public static SincronizeResult Sincronize(IProgress progress, ClientConfiguration clientConfiguration, IContext context, IList<string> forceSyncronize = null)
        {
            // Only progress is read from synchParams by SubirOrdenes.
            var synchParams = new SynchParams { progress = progress, forceSyncronize = forceSyncronize };
            var result = new SincronizeResult();
            // Used only to report orders whose upload failed.
            var sincronizador = new Sincronizador(context);

            SubirOrdenes(synchParams, clientConfiguration, context, sincronizador, result.errors);
            // Passing result.errors makes SincronizarClientes record its failure instead of
            // rethrowing it.
            SincronizarClientes(progress, clientConfiguration, context, forceSyncronize != null && forceSyncronize.Contains("CLIENTE_POS"), result.errors);

            // Progress runs from 0 up to 100*22/23 = 95 across the 23 tables; the final 100 is
            // reported on the next line.
            DescargarTablas(Entidades(context).ToList(), progress, clientConfiguration, context, result.errors);
            progress?.InformProgress("Sincronización completa", 100);
            return result;
        }

        /// <summary>
        /// Downloads MATERIAL before STOCK, in Entidades order; both are attempted, and then a
        /// single exception joins every message with newlines.
        /// </summary>
        public static void SincronizarProductos(IProgress progress, ClientConfiguration clientConfiguration, IContext context)
        {
            var errors = new List<string>();
            DescargarTablas(Entidades(context).Where(e => e.entityName == "MATERIAL" || e.entityName == "STOCK").ToList(), progress, clientConfiguration, context, errors);
            if (errors.Count > 0)
                throw new Exception(string.Join(Environment.NewLine, errors));
        }

        /// <summary>
        /// Each table is replaced by what the central holds; an error leaves that table as it was.
        /// </summary>
        private static void DescargarTablas(List<EntitySyncDefinition> entidades, IProgress progress, ClientConfiguration clientConfiguration, IContext context, List<string> errors)
        {
            // Percentages use integer division: with 23 tables, i = 11 gives 1100/23 = 47.
            for (int i = 0; i < entidades.Count; i++)
            {
                var e = entidades[i];
                progress?.InformProgress("Sincronizando " + e.entityName, 100 * i / entidades.Count);
                try
                {
                    // The download and the deserialisation both finish (ToList) before DeleteAll,
                    // so a network, HTTP or parse error throws before any local row is removed.
                    var instancias = e.rep.DeserializeInstances(Descargar(e.entityName, null, clientConfiguration, context).ToString()).ToList();
                    e.rep.DeleteAll(context);
                    Guardar(e.rep, instancias, context);
                }
                catch (Exception ex)
                {
                    // The failure is logged and recorded, and the loop moves on to the next table.
                    Log.wl("[SincronizeManager] " + e.entityName, ex, context);
                    errors.Add(e.entityName + ": " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Uploads the customers created offline (local ids the central doesn't know), then brings
        /// the customers modified since the last completed run, or all of them when forced.
        /// </summary>
        public static void SincronizarClientes(IProgress progress, ClientConfiguration clientConfiguration, IContext context, bool force, List<string> errors = null)
        {
            // When TryBegin returns false, the method returns without touching the tracker state
            // or errors; End is then not called, since the try was never entered.
            if (!CustomerSyncTracker.TryBegin())
                return;
            // Read before MarkStarted, so the incremental date below comes from the previous run,
            // not the one starting now.
            var anterior = CustomerSyncTracker.Load(context, clientConfiguration);
            // This state object is what MarkCompleted or MarkFailed later receives.
            var state = CustomerSyncTracker.MarkStarted(context, clientConfiguration);
            try
            {
                progress?.InformProgress("Sincronizando clientes", 0);
                var rep = new RepCliente();
                // Only the id column is requested, giving the set of ids the central holds.
                var remotos = new HashSet<long>(((JArray)Descargar("CLIENTE_POS", "id", clientConfiguration, context)).Select(r => (long)r["id"]));
                // Materialised with ToList because rows are deleted and inserted inside the loop.
                foreach (var local in RepCliente.GetInstances(context, null, null).Where(c => !remotos.Contains(c.id.Value)).ToList())
                {
                    // The local row goes only once the central has the customer.
                    var idLocal = local.id;
                    // The id is cleared only for the remote call and restored afterwards, so
                    // DeleteInstance gets the customer with its local id.
                    local.id = null;
                    var subido = ClienteApiService.CreateOrUpdateRemoteCustomer(local, clientConfiguration, context);
                    local.id = idLocal;
                    rep.DeleteInstance(context, local);
                    ClienteApiService.SaveLocalCustomer(subido, context);
                }

                // Incremental only when not forced and the previous outcome was OUTCOME_COMPLETED;
                // otherwise null, which means a full download. Because the filter is a strict ">"
                // and the format drops fractions, one second is subtracted: a previous start at
                // 10:15:30 asks for AUDI_FECHA_MODIF > 10:15:29 of that day.
                var desde = !force && anterior?.outcome == CustomerSyncState.OUTCOME_COMPLETED ? anterior.startedAt.AddSeconds(-1).ToString("yyyy-MM-dd HH:mm:ss") : null;
                // The rows are wrapped under "data", the same shape the query route returns; with
                // desde null, Descargar sends no filter.
                var clientes = ClienteApiService.DeserializeClientePOSQuery(new JObject { ["data"] = Descargar("CLIENTE_POS", null, clientConfiguration, context, "AUDI_FECHA_MODIF", ">", desde) }.ToString()).ToList();
                // Only a full download empties the table first; an incremental one inserts over
                // the existing rows.
                if (desde == null)
                    rep.DeleteAll(context);
                rep.MasiveInserts(clientes, context);
                // Reached only when the upload, download and insert all succeeded.
                CustomerSyncTracker.MarkCompleted(state, clientes.Count, context, clientConfiguration);
            }
            catch (Exception ex)
            {
                Log.wl("[SincronizeManager] CLIENTE_POS", ex, context);
                CustomerSyncTracker.MarkFailed(state, ex.Message, context, clientConfiguration);
                // A direct call without a list gets the exception after it is marked failed; with
                // a list, it is recorded, and the finally still ends the tracker.
                if (errors == null)
                    throw;
                errors.Add("CLIENTE_POS: " + ex.Message);
            }
            finally
            {
                CustomerSyncTracker.End();
            }
        }

        /// <summary>
        /// Each unsynchronised order goes up once per state of its sequence; it is marked
        /// synchronised with its remote id unless it changed while it was being uploaded.
        /// </summary>
        private static void SubirOrdenes(SynchParams synchParams, ClientConfiguration clientConfiguration, IContext context, Sincronizador sincronizador, List<string> errors)
        {
            var rep = new RepOrden(context, clientConfiguration);
            // Drafts and already synchronised orders are skipped; ToList fixes the set before
            // orders are saved inside the loop.
            foreach (OrdenVenta orden in rep.GetInstances(context, "sincronized = 0 AND draft = 0").ToList())
            {
                // A remoteId of 0 means the central has no id for the order yet.
                var def = new EntitySyncDefinition { entityName = "ORDEN_DE_VENTA", rep = rep, localId = orden.id.Value, remoteId = (int)(orden.remoteId ?? 0) };
                // The snapshot is taken before any upload, so a later edit can be detected.
                def.jsonDeReferencia = SincronizacionDeInstancias.TomarReferencia(rep, def.localId, context);
                synchParams.progress?.InformProgress("Subiendo orden " + orden.ORDV_NRO_ORDEN, 0);
                SaveResultFull res = null;
                // Each state after the first carries the id from the previous reply: if the first
                // post returns newId 57, the next one sends "id": 57.
                foreach (var estado in OrdenSincronizacionEstados.Secuencia(orden))
                {
                    // The order is serialised afresh each time; only ESTA_NOMBRE and id vary
                    // between the posts.
                    var json = JObject.Parse(JSonUtils.SerializeObject(orden, false));
                    json["ESTA_NOMBRE"] = estado;
                    if (def.remoteId != 0)
                        json["id"] = def.remoteId;
                    res = Subir(def.entityName, json.ToString(), clientConfiguration, context);
                    // On a duplicate-key error, the order is looked up by ORDV_GUID; if an id is
                    // found, the step counts as successful with that id.
                    if (!res.ok && OrdenSincronizacionEstados.EsClaveDuplicada(res.error))
                    {
                        var id = OrdenSincronizacionEstados.LeerId(Descargar(def.entityName, null, clientConfiguration, context, "ORDV_GUID", "=", orden.ORDV_GUID).ToString(), orden.ORDV_GUID);
                        if (id != null)
                            res = new SaveResultFull { ok = true, newId = id.Value };
                    }
                    // The first failing state stops the sequence, and the later states are not
                    // sent.
                    if (!res.ok)
                        break;
                    def.remoteId = res.newId;
                }
                if (!res.ok)
                {
                    // The order is not saved, so it keeps sincronized = 0 and goes up again on the
                    // next run.
                    sincronizador.ProcesarError(res, def.entityName, orden, errors, "Orden " + orden.ORDV_NRO_ORDEN, "Error");
                    continue;
                }

                def.modificadaDuranteLaSincronizacion = SincronizacionDeInstancias.CambioDesdeQueSeSubio(rep, def.localId, def.jsonDeReferencia, context);
                // Re-read because the order may have changed during the upload; the remote id is
                // stored either way.
                var actual = (OrdenVenta)rep.GetInstance(context, def.localId);
                actual.remoteId = def.remoteId;
                // The central's copy is merged only when the order did not change and the reply
                // carries it.
                if (!def.modificadaDuranteLaSincronizacion && res.parameter != null)
                {
                    // The central's copy (its tickets, remote ids) merged into the local order, kept under the local identity.
                    var remota = JSonUtils.DeserializeObject<OrdenVenta>(res.parameter);
                    remota.remoteId = def.remoteId;
                    var fusionada = HelperOrden.MergeOrden(actual, remota);
                    fusionada.id = actual.id;
                    fusionada.keep = actual.keep;
                    fusionada.draft = actual.draft;
                    actual = fusionada;
                }
                // A changed order stays unsynchronised, and on the next run it goes up with its
                // stored remoteId.
                actual.sincronized = !def.modificadaDuranteLaSincronizacion;
                rep.SaveInstance(actual, context);
            }
        }

        private static SaveResultFull Subir(string entityName, string json, ClientConfiguration clientConfiguration, IContext context)
        {
            // No files are added or removed: empty object and empty array.
            var body = new Dictionary<string, string>
            {
                ["schemaId"] = clientConfiguration.SchemaId.ToString(),
                ["entityName"] = entityName,
                ["jsonNewFiles"] = "{}",
                ["jsonRemovedFiles"] = "[]",
                ["json"] = json
            };
            // A call that fails comes back as an error of that order, and the others still go up.
            try
            {
                var content = (string)ServerConnectionManager.CallAuthenticatedRPC("/api/InstancesAPI/SaveInstancePOST2", body, "POST", clientConfiguration, context).content;
                return JSonUtils.DeserializeObject<SaveResultFull>(content);
            }
            catch (Exception ex)
            {
                // ok keeps its default false, so the caller treats this as a failure and may test
                // the message with EsClaveDuplicada.
                return new SaveResultFull { error = ex.Message };
            }
        }

        /// <summary>
        /// All the pages of an entity through its query route; only the given column when there
        /// is one, and only the rows that pass the filter when there is one.
        /// </summary>
        private static JArray Descargar(string entityName, string columna, ClientConfiguration clientConfiguration, IContext context,
            string filtroColumna = null, string filtroOperador = null, string filtroValor = null)
        {
            var filas = new JArray();
            // Pages start at 1. With 2300 rows, pages 1 and 2 bring 1000 each and page 3 brings
            // 300 and ends; with exactly 2000, page 3 comes back empty and ends.
            for (int page = 1; ; page++)
            {
                var body = new Dictionary<string, object>
                {
                    { "page", page },
                    { "pageSize", K_PAGE_SIZE },
                    { "columns", columna == null ? new List<object>() : new List<object> { new Dictionary<string, object> { { "field", columna } } } },
                    { "filters", filtroValor == null ? new List<object>() : new List<object> { new Dictionary<string, object> { { "columnName", filtroColumna }, { "operator", filtroOperador }, { "value", filtroValor } } } }
                };
                var respuesta = ServerConnectionManager.CallAuthenticatedRPC("/api/public/" + entityName + "/query?schemaId=" + clientConfiguration.SchemaId,
                    body, "POST", clientConfiguration, context, "application/json");
                // HTTP errors throw with code and body, and the callers catch them per table, per
                // customer step or per order.
                if (respuesta.responseCode >= 400)
                    throw new Exception(respuesta.responseCode + " " + respuesta.content);
                // A missing or non-array "data" is treated like an empty page.
                var data = JObject.Parse((string)respuesta.content)["data"] as JArray;
                if (data == null || data.Count == 0)
                    return filas;
                foreach (var fila in data)
                    filas.Add(fila);
                if (data.Count < K_PAGE_SIZE)
                    return filas;
            }
        }

        private static void Guardar(IRepository rep, IEnumerable<IInstance> instancias, IContext context)
        {
            // Repositories that support bulk insert get every instance in one call; the others
            // save one by one.
            if (rep is IRepositoryMasive masivo)
                masivo.MasiveInserts(instancias, context);
            else
                foreach (var i in instancias)
                    rep.SaveInstance(i, context, true);
        }
    }
}

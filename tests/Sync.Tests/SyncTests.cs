/*
 * Runs end-to-end sync tests for a point-of-sale terminal against the central server process.
 * `TerminalFixture` is shared by every test in `SyncTests`. It creates a temporary root and sets
 * the global app settings. It registers the `Context` and `ClientConfiguration` as process-wide
 * singletons, with `Host` pointing at the server's `Url`, and then ensures the SQLite schema. Each
 * test first logs in online, which sets the server token and caches the login used by the offline
 * path. All tests use the one database and server, so rows written by one test remain for the
 * others.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.Libs.Std;
using CalmeFen.POS;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using CalmeFen.Tests;
using Xunit;

namespace Sync.Tests
{
    /// <summary>
    /// A terminal on an empty SQLite file, pointed at the central server stand-in.
    /// </summary>
    public class TerminalFixture : IDisposable
    {
        public CentralServerFixture Central { get; } = new CentralServerFixture();
        public Context Context { get; }
        public ClientConfiguration Conf { get; }

        public TerminalFixture()
        {
            // The `N` format gives 32 hex digits without hyphens.
            var root = Path.Combine(Path.GetTempPath(), "calmefen-sync-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(root);
            // Settings are set through a static call, so they apply to the whole test process.
            Application.SetSettings(new CalmeFenAppSettings { DbEngine = DbEngine.SQLite, MetaConnectionString = "Data Source=pos.db" });
            Context = new Context(root) { login = "cajero", schemaId = 1 };
            SingletonPOS<Context>.SetInstance(Context);
            Conf = new ClientConfiguration
            {
                SchemaId = 1, PuntoDeVentaId = 1, TipoDeVista = "caja", CajaId = 1, TipoDeFacturaId = 2,
                TiposDeFacturasPermitidos = "A, B", Driver1 = "EPSON2G", DbEngine = DbEngine.SQLite, Host = Central.Url
            };
            SingletonPOS<ClientConfiguration>.SetInstance(Conf);
            DatabaseSchemaService.EnsureSchema(Context);
        }

        /// <summary>
        /// Blocks on the asynchronous login. Only a successful online result stores the token for
        /// later authenticated calls and records the user, password and user id as the last login.
        /// Failed or offline results leave both untouched.
        /// </summary>
        public LoginResponse Login(string user, string password, IOfflineLoginPrompt prompt = null)
        {
            var r = new LoginService().AuthenticateAsync(user, password, Conf, Context, true, prompt).Result;
            if (r.result && !r.offline)
            {
                ServerConnectionManager.SetToken(r.token);
                LoginCacheService.SaveLastLogin(Context, user, password, ConnectivityService.GetLoginInformation(Conf, Context).userId, "CalmeFenDemo");
            }
            return r;
        }

        public void Dispose() => Central.Dispose();
    }

    /// <summary>
    /// Records that the offline flow asked for credentials and always answers with the pair the
    /// fixture logs in with, so the offline check can match the cached login.
    /// </summary>
    class Prompt : IOfflineLoginPrompt
    {
        public bool Asked;
        public Task<OfflineLoginPromptResult> RequestCredentialsAsync(OfflineLoginPromptRequest request, CancellationToken cancellationToken)
        {
            Asked = true;
            return Task.FromResult(new OfflineLoginPromptResult { UserName = "cajero", Password = "cajero123" });
        }
    }

    public class SyncTests : IClassFixture<TerminalFixture>
    {
        readonly TerminalFixture f;

        public SyncTests(TerminalFixture fixture)
        {
            f = fixture;
            // xUnit builds a new `SyncTests` for each test, so this login runs before every test
            // and restores any token a previous test cleared.
            Assert.True(f.Login("cajero", "cajero123").result);
        }

        [Fact]
        public void LoginOnlineRefusesAWrongPasswordAndFallsBackToTheCachedLoginOffline()
        {
            var mala = f.Login("cajero", "otra");
            Assert.False(mala.result);
            // The cached user id is still 1 after the refused login, so a failure does not
            // overwrite the cache.
            Assert.Equal(1L, ConnectivityService.GetLoginInformation(f.Conf, f.Context).userId);

            // Stopping the server forces the offline path. The `finally` block restarts the server
            // and logs in again so later tests get a live server and token even when an assertion
            // fails.
            f.Central.Stop();
            try
            {
                var prompt = new Prompt();
                var offline = f.Login("cajero", "cajero123", prompt);
                Assert.True(prompt.Asked);
                Assert.True(offline.result && offline.offline);
                Assert.Equal("cajero", offline.cacheEntry.UserName);
            }
            finally
            {
                f.Central.Start();
                Assert.True(f.Login("cajero", "cajero123").result);
            }
        }

        [Fact]
        public void FirstSyncFillsTheTablesASaleNeedsAndTheNextUploadsAnOrder()
        {
            // Joining the errors into one string makes a failure show all of them, and an empty
            // string means none.
            Assert.Equal("", string.Join("\n", SincronizeManager.Sincronize(null, f.Conf, f.Context).errors));
            Assert.Empty(ConfigurationService.ValidateConfigurationWithDB(f.Conf, f.Context));
            var material = new RepMaterial().GetInstanceBySKUorIdUniversal(f.Context, "7790001000019");
            Assert.Equal(1210m, material.PAPL_PRECIO_FINAL);
            Assert.NotEmpty(RepCliente.SearchInstances(f.Context, "a"));

            var sucursal = SucursalService.GetSucursalId(f.Context, f.Conf);
            // Builds a one-line order whose prices are copied from the material the first sync
            // brought down.
            var orden = HelperOrden.CreateNewOV(f.Context, sucursal);
            orden.Detalle.Add(new OrdenVentaDetalle { MATE_ID_MATE = material.id, MATE_NOMBRE = material.MATE_NOMBRE, porcentajeIva = material.PorcentajeIVA, PrecioUnitario = material.MATE_PRECIO_DE_VENTA, PrecioUnitarioFinal = material.PAPL_PRECIO_FINAL, Cantidad = 1, PorcentajeDto = 0 });
            HelperOrden.SaveOrder(orden, true, keep: false, f.Context);

            Assert.Empty(SincronizeManager.Sincronize(null, f.Conf, f.Context).errors);
            // Reloads the order locally to check that the upload wrote back the sync flag and the
            // remote ids of both the order and its single detail line.
            var subida = (OrdenVenta)new RepOrden(f.Context, f.Conf).GetInstance(f.Context, orden.id.Value);
            Assert.True(subida.sincronized);
            Assert.NotNull(subida.remoteId);
            Assert.NotEqual(0, subida.Detalle.Single().remoteId);
        }

        [Fact]
        public void WithoutATokenEachTableReportsItsOwnErrorAndTheOthersAreStillTried()
        {
            // With no token, every authenticated table call fails. The first `PUNTO_VENTA` error
            // gets a 401, and the last error comes from `VENDEDORES_HABITUALE`, which shows the
            // sync kept going after earlier failures.
            ServerConnectionManager.SetToken(null);
            var errors = SincronizeManager.Sincronize(null, f.Conf, f.Context).errors;
            Assert.StartsWith("PUNTO_VENTA: 401", errors.First(e => e.StartsWith("PUNTO_VENTA")));
            Assert.StartsWith("VENDEDORES_HABITUALE: 401", errors.Last());
        }

        [Fact]
        public void CustomerIsCreatedRemotelyAndLocallyAndAnOfflineOneIsUploadedByTheSync()
        {
            // The customer is created on the server, and the returned record, already carrying its
            // id, is saved locally. Both the server lookup by document and the local name search
            // must find that same id.
            var nuevo = ClienteApiService.CreateOrUpdateRemoteCustomer(new ClienteModel { CLIE_NOMBRE = "Lucía Gómez", CLIE_CUIT = "27-28033514-2" }, f.Conf, f.Context);
            ClienteApiService.SaveLocalCustomer(nuevo, f.Context);
            Assert.NotNull(nuevo.id);
            Assert.Equal(nuevo.id, ClienteApiService.FindClientePOSByDocument("27-28033514-2", f.Conf, f.Context).id);
            Assert.Contains(RepCliente.SearchInstances(f.Context, "Lucía"), c => c.id == nuevo.id);

            // This customer is saved only locally. The customer sync must upload it so the server
            // lookup finds it, and must leave exactly one local row, without duplicating it.
            ClienteApiService.SaveLocalCustomer(new ClienteModel { CLIE_NOMBRE = "Sin Conexión", CLIE_CUIT = "20-12345678-6" }, f.Context);
            SincronizeManager.SincronizarClientes(null, f.Conf, f.Context, false);
            Assert.NotNull(ClienteApiService.FindClientePOSByDocument("20-12345678-6", f.Conf, f.Context));
            Assert.Single(RepCliente.SearchInstances(f.Context, "Sin Conexión"));
        }

        [Fact]
        public void ReceiptIsRecoveredFromTheCentralByNumber()
        {
            // Builds an order with invoice number 4321 and one card payment in 3 instalments. The
            // order is saved on the server through the generic instance RPC, not through the
            // terminal's own order path.
            var orden = new OrdenVenta { ORDV_NRO_FACTURA = 4321, ORDV_FECHA = DateTime.Today };
            orden.AddCobro(new Cobro { CDCE_ID_CDCE = 1, BANC_ID_BANC = 1, COBR_CUOTAS = 3, COBR_TARJETA = 300 });
            var body = new Dictionary<string, string> { ["schemaId"] = "1", ["entityName"] = "ORDEN_DE_VENTA", ["jsonNewFiles"] = "{}", ["jsonRemovedFiles"] = "[]", ["json"] = JSonUtils.SerializeObject(orden) };
            ServerConnectionManager.CallAuthenticatedRPC("/api/InstancesAPI/SaveInstancePOST2", body, "POST", f.Conf, f.Context);

            // The branch also has a cash rule, and the card payment keeps its own surcharge text.
            SincronizeManager.Sincronize(null, f.Conf, f.Context);
            // Inserted after the sync. `INSERT OR REPLACE` keeps a single row with id 1 even if it
            // already exists.
            DatabaseAccess.ExecuteSQL("INSERT OR REPLACE INTO ENT_DESCUENTOS_Y_RECARGO (DYRE_ID, DYRE_PORCENTAJE, SUCU_ID_SUCU) VALUES (1, -5, 1)", null, DatabaseManager.Instance.ConnectionString, f.Context);
            // `Single` requires exactly one server match for number 4321.
            var encontrado = RecuperacionDeComprobanteService.BuscarPorNroComprobante(4321, f.Context, f.Conf).Single();
            var recuperada = RecuperacionDeComprobanteService.TraerAOrdenesAbiertas(encontrado.RemoteId, f.Context, f.Conf);
            // The order brought into open orders keeps the GUID of the order saved on the server.
            // It also shows up in the local open-orders list.
            Assert.Equal(orden.ORDV_GUID, recuperada.ORDV_GUID);
            Assert.Equal("Recargo de 10%", recuperada.Cobros.Single().RECARGO_DESCUENTO);
            Assert.Contains(new RepOrden(f.Context, f.Conf).GetOpenOrders(f.Context), o => o.ORDV_GUID == orden.ORDV_GUID);
        }
    }
}

/*
 * Exercises the point-of-sale core against the shared fixture database: schema and configuration,
 * order totals and saving, payments and change, returns, till movements with the cash-register
 * close, and stock checks. Orders come from HelperOrden.CreateNewOV for branch 10, and lines come
 * from the Linea helper, so prices, VAT and stock location all come from the fixture's seeded
 * materials. All tests in the "pos" collection share one SQLite file and one configuration. State
 * one test writes stays visible to the others, so some tests clear or restore it first.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CalmeFen.Libs;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using Xunit;

namespace Core.Tests
{
    /// <summary>
    /// The collection attribute hands this class the single PosFixture instance and keeps it from
    /// running in parallel with the other classes in the same collection.
    /// </summary>
    [Collection("pos")]
    public class CoreJobsTests
    {
        readonly PosFixture f;
        const long Sucursal = PosFixture.Sucursal;

        public CoreJobsTests(PosFixture fixture)
        {
            f = fixture;
        }

        /// <summary>
        /// Looks the material up by barcode or universal id and copies its net price, final price
        /// and VAT rate into a line with no discount. Stock location 5 is the only one the fixture
        /// links to branch 10.
        /// </summary>
        OrdenVentaDetalle Linea(string codigo, decimal cantidad)
        {
            var m = new RepMaterial().GetInstanceBySKUorIdUniversal(f.Context, codigo);
            return new OrdenVentaDetalle { MATE_ID_MATE = m.id, MATE_NOMBRE = m.MATE_NOMBRE, porcentajeIva = m.PorcentajeIVA, PrecioUnitario = m.MATE_PRECIO_DE_VENTA, PrecioUnitarioFinal = m.PAPL_PRECIO_FINAL, Cantidad = cantidad, PorcentajeDto = 0, CEDI_ID_CEDI = 5 };
        }

        /// <summary>
        /// Picks the payment concept by display name from those the branch allows; Single throws
        /// when the name is missing or repeated, so a wrong seed fails at once.
        /// </summary>
        ConceptoCobroElectronico Tipo(string nombre) => HelperCobro.GetTiposDeCobro(Sucursal, f.Context, f.Conf).Single(t => t.CDCE_NOMBRE == nombre);

        [Fact]
        public void SchemaIsCreatedInTheRootFolderAndAMissingColumnIsAdded()
        {
            Assert.True(File.Exists(Path.Combine(f.Root, "pos7.v2.db")));
            var tablas = DatabaseAccess.ExecuteScalar("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND (name LIKE 'ENT_%' OR name = 'POS_LOG_ENTRY')", null, DatabaseManager.Instance.ConnectionString, f.Context);
            // The filter counts only ENT_ tables plus the log table, so SQLite's own internal
            // tables do not change the expected total.
            Assert.Equal(31L, Convert.ToInt64(tablas));
            // Dropping a column makes the table differ from its definition. The first check is
            // expected to restore it and return true; the second finds nothing to change and
            // returns false.
            DatabaseAccess.ExecuteSQL("ALTER TABLE ENT_TARJETA_CON_CARGA DROP COLUMN TACC_DESCUENTO", null, DatabaseManager.Instance.ConnectionString, f.Context);
            Assert.True(DatabaseSchemaService.CheckTableOrCreate(f.Context, "TARJETA_CON_CARGA"));
            Assert.False(DatabaseSchemaService.CheckTableOrCreate(f.Context, "TARJETA_CON_CARGA"));
        }

        [Fact]
        public void ConfigurationIsSavedLoadedValidatedAndABadOneRejected()
        {
            Assert.True(File.Exists(Path.Combine(f.Root, "cache", "POS_client_configuration.cache")));
            // The fixture's Save wrote the cache file checked above; TryLoad reads it back.
            Assert.True(ConfigurationService.TryLoad(f.Context, out var cargada));
            Assert.Equal(1, cargada.PuntoDeVentaId);
            Assert.Empty(ConfigurationService.ValidateConfigurationWithDB(cargada, f.Context));

            var mala = PosFixture.NewConfiguration();
            mala.TipoDeVista = "kiosco";
            mala.CajaId = 0;
            mala.TiposDeFacturasPermitidos = "A";
            // Save is expected to report two errors here. As the reload below shows, the stored
            // configuration is left as it was, with TipoDeVista still "caja".
            Assert.Equal(2, ConfigurationService.Save(mala, f.Context, f.Root).Count);
            // Default invoice type 1 is 'B' in the fixture, and the allowed list now holds only
            // "A", so the database check flags it.
            Assert.Contains("El tipo de Factura Default no está entre los tipo de facturas permitidos", ConfigurationService.ValidateConfigurationWithDB(mala, f.Context));
            Assert.True(ConfigurationService.TryLoad(f.Context, out cargada));
            Assert.Equal("caja", cargada.TipoDeVista);
            // Puts the fixture's configuration back as the singleton instance, so later tests in
            // the collection do not see the rejected one.
            SingletonPOS<ClientConfiguration>.SetInstance(f.Conf);
        }

        [Fact]
        public void NewOrderWithTwoLinesDiscountAndPerceptionsIsSavedAndReadBack()
        {
            var orden = HelperOrden.CreateNewOV(f.Context, Sucursal);
            orden.Detalle.Add(Linea("779001", 2));
            var mate = Linea("779002", 4);
            orden.Detalle.Add(mate);
            orden.VEHA_ID_VEHA = 7;
            mate.PorcentajeDto = 25;
            // 25 percent is above the 20 percent ceiling seeded in the discount escalation table,
            // so saving needs authorization. The 10 percent set next stays within it.
            Assert.Equal(OrderValidationResult.OrderValidationCode.DiscountAuthorizationRequired, HelperOrden.IsValidToSave(orden, f.Context).code);
            mate.PorcentajeDto = 10;

            orden.AlicuotasPercepciones = new List<Percepcion> { new Percepcion { Impuesto = "CABA", Alicuota = 3 } };
            // Worked numbers at final prices: yerba 2 x 121 = 242, and mate 4 x 15.125 = 60.5 less
            // 10% = 54.45. The 7.35 perception matches 3% of the net 2 x 100 + 4 x 12.5 less 10% =
            // 245.
            HelperOrden.CalculatePercepciones(orden, f.Context);
            Assert.Equal(7.35m, orden.TotalPercepciones);
            Assert.Equal(242m + 54.45m + 7.35m, orden.Total);
            // One cash payment of exactly the total leaves nothing owed, and the order then passes
            // IsValidToSave.
            orden.AddCobro(HelperCobro.CrearCobro(orden.Total.Value, Tipo("Efectivo"), Sucursal, f.Context, f.Conf));
            Assert.True(HelperOrden.IsValidToSave(orden, f.Context).ok);

            HelperOrden.SaveOrder(orden, true, keep: true, f.Context);
            var leida = (OrdenVenta)new RepOrden(f.Context, f.Conf).GetInstance(f.Context, orden.id.Value);
            Assert.Equal(new[] { 2m, 4m }, leida.Detalle.Select(d => d.Cantidad.Value));
            Assert.Equal(10m, leida.Detalle.Last().PorcentajeDto);
            Assert.Equal(orden.Total, leida.Total);
            // Number 3 is PUVE_NUMERO of point of sale 1, the PuntoDeVentaId in the configuration.
            Assert.Equal(3, leida.PuntoDeVentaNumero);
            Assert.Contains(new RepOrden(f.Context, f.Conf).GetOpenOrders(f.Context), o => o.ORDV_GUID == orden.ORDV_GUID);
        }

        [Fact]
        public void PaymentsByTypeWithInstalmentsSurchargeAndChange()
        {
            // Visa is the only seeded electronic concept, and the expected list puts it before
            // Efectivo.
            Assert.Equal(new[] { "Visa", "Efectivo" }, HelperCobro.GetTiposDeCobro(Sucursal, f.Context, f.Conf).Select(t => t.CDCE_NOMBRE));
            var banco = RepBanco.GetInstances(f.Context, "").Single();
            // The seeded rule for bank 2, Visa and branch 10 has 15 in DETA_3. Three instalments
            // on 1000 therefore give 1150, or 383.33 each, which is the tail of CUOTAS.
            var tarjeta = HelperCobro.CalculoCuotasYRecargosDescuentos(0, 1000m, 3, banco, Tipo("Visa"), Sucursal, f.Context);
            Assert.Equal(1150m, tarjeta.TOTAL_A_PAGAR);
            Assert.Equal(3, tarjeta.COBR_CUOTAS);
            Assert.EndsWith(383.33m.ToString(), tarjeta.CUOTAS);
            Assert.Equal("Recargo de 15%", tarjeta.RECARGO_DESCUENTO);

            var orden = HelperOrden.CreateNewOV(f.Context, Sucursal);
            orden.Detalle.Add(Linea("779001", 1));
            orden.AddCobro(HelperCobro.CrearCobro(200m, Tipo("Efectivo"), Sucursal, f.Context, f.Conf));
            // Paying 200 for a 121 item overpays by 79, so the order first asks for the change to
            // be confirmed.
            Assert.Equal(HelperOrden.FacturacionEscenario.ConfirmarVuelto, HelperOrden.ClasificarFacturacion(orden, false, false));
            // The change is a negative cash payment of 121 - 200 = -79. Once it is added, the
            // payments balance and the whole order can be invoiced.
            var vuelto = HelperCobro.CrearCobroVuelto(orden);
            Assert.Equal(-79m, vuelto.COBR_EFECTIVO);
            orden.AddCobro(vuelto);
            Assert.Equal(HelperOrden.FacturacionEscenario.FacturarTodo, HelperOrden.ClasificarFacturacion(orden, false, false));
        }

        [Fact]
        public void ReturnGetsItsPaymentAndPutsTheStockBack()
        {
            var yerba = new RepMaterial().GetInstanceBySKUorIdUniversal(f.Context, "779001");
            decimal antes = RepStock.GetStockInSucursalByMateId(Sucursal, yerba.id.Value, f.Context);
            var orden = HelperOrden.CreateNewOV(f.Context, Sucursal);
            // The return is built from the branch's stock locations, and the fixture seeds just
            // one.
            var dev = HelperDevolucion.CreateDevolucion(yerba, new Devolucion(), RepUbicacionPorSucursal.GetAllUbicacionStockInSucursal(Sucursal, f.Context));
            dev.Cantidad = 2;
            orden.Devoluciones.Add(dev);
            // Recalculating gives a single K_DEVOLUCION payment of 2 x 121 = 242, and the return
            // takes location 5.
            HelperDevolucion.ActualizarCobrosDeDevolucion(orden, Sucursal, f.Context);
            Assert.Equal(5L, dev.CEDI_ID_CEDI);
            Assert.Equal(CobroManager.K_DEVOLUCION, orden.Cobros.Single().FORMA_DE_PAGO);
            Assert.Equal(242m, orden.Cobros.Single().TOTAL_A_PAGAR);

            // Adding stock for the return should raise yerba's branch stock by exactly the 2
            // returned units.
            HelperDevolucion.AddStock(dev, f.Context);
            Assert.Equal(antes + 2, RepStock.GetStockInSucursalByMateId(Sucursal, yerba.id.Value, f.Context));
        }

        [Fact]
        public void DepositWithdrawalAndCierreDeCajaGiveTheBalanceByPaymentMethod()
        {
            var movimientos = new RepRegistroMovimientoCaja(f.Context);
            // Clearing earlier movements from the shared database makes the balances below depend
            // only on this test.
            movimientos.DeleteAll(f.Context);
            CajaOperationsService.RealizarDeposito(CajaOperationsService.GetTiposDeDeposito(f.Context, f.Conf).First(), 500m, "apertura", f.Context, f.Conf);
            var orden = HelperOrden.CreateNewOV(f.Context, Sucursal);
            orden.Detalle.Add(Linea("779001", 1));
            // One instalment uses DETA_1, seeded as 0, so the card payment stays at 121 with no
            // surcharge.
            orden.AddCobro(HelperCobro.CalculoCuotasYRecargosDescuentos(0, 121m, 1, RepBanco.GetInstances(f.Context, "").Single(), Tipo("Visa"), Sucursal, f.Context));
            HelperOrden.SaveOrder(orden, true, keep: true, f.Context);
            CajaOperationsService.RegistroUnMovimientoCaja(f.Context, orden);
            CajaManager.RealizarRetiro(2, 200m, "al tesoro", false, f.Context);

            // Cash is 500 deposited less 200 withdrawn, which leaves 300; Visa holds only the 121
            // sale.
            var saldo = movimientos.GetResumenPorMediosDePago().ToDictionary(r => r.MetodoDePago);
            Assert.Equal((500m, -200m, 300m), (saldo["Efectivo"].Ingresos, saldo["Efectivo"].Retiros, saldo["Efectivo"].SaldoActual));
            Assert.Equal(121m, saldo["Visa"].SaldoActual);
            // The last operations come newest first, and the sale is labelled by its article name.
            Assert.Equal(new[] { "Retiro", "Yerba", "Depósito" }, movimientos.GetLastOperations().Cast<RegistroMovimientoCaja>().Select(m => m.COBR_ARTICULOS));

            var cierre = CierreDeCajaService.CrearNuevo(f.Context, f.Conf, DateTime.Now);
            var billetes = CierreDeCajaService.DenominacionesDefault();
            // Three 100 notes make the counted cash 300, equal to the system balance, so the
            // difference is 0. Electronic concept 3 is Visa with 121.
            billetes.Single(b => b.EFEC_IMPORTE_BILLETE == 100).EFEC_CANTIDAD = 3;
            CierreDeCajaService.ActualizarConteo(cierre, billetes, new List<CobElectrCierreDeCaja> { new CobElectrCierreDeCaja { ELEC_ID = 3, ELEC_IMPORTE = 121m } });
            Assert.Equal(300m, cierre.TOTAL_EFECTIVO);
            Assert.Equal(0m, CierreDeCajaService.ObtenerComparacion(f.Context, new Dictionary<string, decimal> { ["Efectivo"] = 300m }).Single(r => r.MetodoDePago == "Efectivo").DiferenciaArqueoSistema);
            // Once closed, the till reports as not open, the Visa balance drops to zero and
            // exactly one close is stored.
            Assert.True(CierreDeCajaService.CerrarCaja(cierre, f.Context, f.Conf, 300m, 121m, retirarTickets: true));
            Assert.False(CajaOperationsService.CashIsOpen(f.Context, f.Conf));
            Assert.Equal(0m, movimientos.GetResumenPorMediosDePago().Single(r => r.MetodoDePago == "Visa").SaldoActual);
            Assert.Single(new RepCierreDeCaja().GetInstances(f.Context, ""));
        }

        [Fact]
        public void StockValidationRefusesAnOrderBeyondStock()
        {
            var orden = HelperOrden.CreateNewOV(f.Context, Sucursal);
            orden.Detalle.Add(Linea("779002", 5));
            // The fixture starts mate at 5 units, so an order for 5 passes.
            Assert.True(HelperStock.ValidateStock(orden, Sucursal, f.Context));
            // Taking 2.5 away through a separate line leaves 2.5 units. The same order for 5 is
            // then refused.
            HelperStock.DiscountStock(Linea("779002", 2.5m), f.Context);
            Assert.Equal(2.5m, RepStock.GetStockInSucursalByMateId(Sucursal, orden.Detalle.First().MATE_ID_MATE.Value, f.Context));
            // The article search shows the fractional stock as it is.
            Assert.Equal(2.5m, RepStock.SearchArticlesWithStock(Sucursal, "Mate", false, 10, f.Context).Single().Stock);
            Assert.False(HelperStock.ValidateStock(orden, Sucursal, f.Context));
        }
    }
}

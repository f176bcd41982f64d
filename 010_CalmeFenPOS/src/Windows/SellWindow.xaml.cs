/*
 * Runs a sale at the till on one OrdenVenta held in the orden field. Product and order dialogs,
 * grid edits, and the customer, seller, invoice-type and payment combos all change that order and
 * then call ActualizarOrden, which writes the selections into it, recalculates perceptions and
 * return payments, and refreshes the totals. NuevaOrden and RenderOrder replace the order, Mostrar
 * rebinds the grids to its collections, and SetCliente reloads the allowed invoice types before
 * recalculating. Invoicing checks the scenario, validation, delivery note, open cash and stock in
 * turn. GuardarEImprimir then saves a draft, prints through the external driver, and finalises
 * stock, cash and the order.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core.Helpers;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using CalmeFen.POS.Windows.Interfaces;
using DriversPOSCommon;
using Telerik.Windows.Controls;

namespace CalmeFen.POS.Windows
{
    /// <summary>
    /// Ventana principal de venta: la orden en curso (artículos, devoluciones, cliente, cobros y
    /// totales) y los comandos que abren las demás ventanas del POS.
    /// </summary>
    public partial class SellWindow : BasePOSWindow, IOrderForm, IProductConteiner, IProgress
    {
        /// <summary>
        /// Branch id read once in the constructor; order creation, payment types, banks,
        /// instalments, stock and return locations all use it.
        /// </summary>
        private long sucursalId;
        /// <summary>
        /// The order on screen; null only until NuevaOrden runs in the constructor, then replaced
        /// by NuevaOrden, RenderOrder and after each invoice.
        /// </summary>
        private OrdenVenta orden;
        /// <summary>
        /// Current customer, null for a final consumer; it also decides the invoice types offered
        /// and is passed to every line discount recalculation.
        /// </summary>
        private ClienteModel cliente;
        /// <summary>
        /// Delivery data from EnvioWindow; cleared whenever another order is shown, so it never
        /// carries over between orders.
        /// </summary>
        private DatosEnvio datosEnvio;

        public SellWindow() : base()
        {
            InitializeComponent();
            // Must be set before the payment types and NuevaOrden below, which both depend on the
            // branch.
            sucursalId = General.GetSucursalId();
            // Sellers whose disabled flag is null or anything other than 'S'.
            cmbVendedores.ItemsSource = RepVendedoresHabituales.GetInstances(Context, "VEHA_DESHABILITADO IS NULL OR VEHA_DESHABILITADO<>'S'").ToList();
            cmbTiposDeCobro.ItemsSource = HelperCobro.GetTiposDeCobro(sucursalId, Context, General.clientConfiguration).ToList();
            // Cash is preselected by matching the concept's name with HelperCobro.K_PAGO_EFECTIVO;
            // when no name matches, nothing is selected.
            cmbTiposDeCobro.SelectedItem = cmbTiposDeCobro.Items.Cast<ConceptoCobroElectronico>().FirstOrDefault(c => c.CDCE_NOMBRE == HelperCobro.K_PAGO_EFECTIVO);
            // Runs last, once every combo has its items, since NuevaOrden selects a seller and
            // loads the invoice types.
            NuevaOrden();
        }

        /// <summary>
        /// Receives the progress of the customer sync that login leaves running in the background.
        /// </summary>
        public IProgress CreateBackgroundCustomerSyncProgress()
        {
            // The window itself receives the progress, so background updates reach lblEstado
            // through InformProgress.
            return this;
        }

        public void InformProgress(string text, int percent)
        {
            // Invoke moves the update to the UI thread and blocks the reporting thread until the
            // label is set.
            Dispatcher.Invoke(() => lblEstado.Text = text);
        }

        #region Orden

        private void NuevaOrden()
        {
            orden = HelperOrden.CreateNewOV(Context, sucursalId);
            datosEnvio = null;
            // Mostrar comes before SetCliente, so the grids show the new order's collections
            // before its totals are recalculated.
            Mostrar();
            // Resets to final consumer, reloads the invoice types and recalculates the empty
            // order.
            SetCliente(null);
            // The seller of the logged-in user, when there is one.
            cmbVendedores.SelectedItem = cmbVendedores.Items.Cast<VendedoresHabituales>()
                .FirstOrDefault(v => General.loginInformation != null && v.VEHA_USUARIO_DE_CALMEFEN == General.loginInformation.userId);
        }

        /// <summary>
        /// Opened from SelectOrder. The customer is read again from the server when it answers, so
        /// its perception rates are current; otherwise from the local copy or the order itself.
        /// </summary>
        public void RenderOrder(OrdenVenta order)
        {
            // The order replaces the current one as it is; Mostrar below rewraps its lines and
            // returns.
            orden = order;
            datosEnvio = null;
            ClienteModel clienteDeLaOrden = null;
            // When the server lookup fails, the customer is read from the local table; when it
            // succeeds, the server copy is kept.
            if (order.CLIE_ID_CLIE.HasValue && !CalmeFenAPIUtils.TryGetClientePOS(order.CLIE_ID_CLIE.Value, Context, out clienteDeLaOrden))
                clienteDeLaOrden = (ClienteModel)new RepCliente().GetInstance(Context, order.CLIE_ID_CLIE.Value);
            // With no customer id, or none found, a customer is rebuilt from the name stored on
            // the order; with neither, the order shows as final consumer.
            if (clienteDeLaOrden == null && order.ORDV_CLIE_NOMBRE != null)
                clienteDeLaOrden = HelperCustomer.GetCustomerFromOV(order);

            // SetCliente writes the selected invoice type and seller into the order, so the
            // order's own are read first.
            var tipoFacturaId = order.TIFA_ID_TIFA;
            var vendedorId = order.VEHA_ID_VEHA;
            Mostrar();
            SetCliente(clienteDeLaOrden);
            // Restores the saved invoice type; when its id is not in the list SetCliente loaded,
            // the combo ends with no selection.
            cmbTiposDeFactura.SelectedItem = cmbTiposDeFactura.Items.Cast<TipoDeFactura>().FirstOrDefault(t => t.id == tipoFacturaId);
            cmbVendedores.SelectedItem = cmbVendedores.Items.Cast<VendedoresHabituales>().FirstOrDefault(v => v.id == vendedorId);
            lblEstado.Text = $"Orden {order.ORDV_NRO_ORDEN} retomada.";
        }

        private void Mostrar()
        {
            // Rewrapping as ObservableCollection lets Add and Remove in this window refresh the
            // grids; a null list becomes an empty one.
            orden.Detalle = new ObservableCollection<OrdenVentaDetalle>(orden.Detalle ?? new List<OrdenVentaDetalle>());
            orden.Devoluciones = new ObservableCollection<Devolucion>(orden.Devoluciones ?? new List<Devolucion>());
            grdDetalle.ItemsSource = orden.Detalle;
            grdDevoluciones.ItemsSource = orden.Devoluciones;
            grdCobros.ItemsSource = orden.Cobros;
        }

        /// <summary>
        /// Copies customer, delivery data, seller and invoice type into the order, recalculates its
        /// perceptions, refreshes the return payments with them and shows the totals.
        /// </summary>
        private void ActualizarOrden()
        {
            HelperCustomer.SetCustomerToOV(cliente, datosEnvio, orden);
            var vendedor = cmbVendedores.SelectedItem as VendedoresHabituales;
            // No seller selected clears the seller id, name and code in the order.
            orden.VEHA_ID_VEHA = vendedor?.id;
            orden.ORDV_VEHA_NOMBRE = vendedor?.VEHA_NOMBRE;
            orden.CodigoVendedor = vendedor?.VEHA_CODIGO;
            var tipo = cmbTiposDeFactura.SelectedItem as TipoDeFactura;
            // Likewise, an empty invoice-type selection leaves the order without a type, which
            // butFacturar_Click later passes on as 0.
            orden.TIFA_ID_TIFA = tipo?.id;
            orden.TIFA_NOMBRE = tipo?.TIFA_NOMBRE;
            // Perceptions first, since the return payments refreshed next are built with them.
            HelperOrden.CalculatePercepciones(orden, Context);
            try
            {
                HelperDevolucion.ActualizarCobrosDeDevolucion(orden, sucursalId, Context);
            }
            catch (Exception ex)
            {
                // A failure here is shown, but the totals below are still refreshed.
                ShowError(ex);
            }

            lblTotales.Text = $"Total: {orden.Total:N2}   Pagado: {orden.ORDV_TOTAL_CANCELADO:N2}   Pendiente: {orden.pendienteDePago:N2}";
            // The amount box is prefilled with what is still owed: with pendienteDePago at 400 it
            // shows 400; at 0 or below it is emptied.
            numImporte.Value = orden.pendienteDePago > 0 ? (double?)orden.pendienteDePago : null;
        }

        private void Seleccion_Changed(object sender, SelectionChangedEventArgs e)
        {
            // Selection events can arrive before the first order exists; without this check
            // ActualizarOrden would work on a null order.
            if (orden != null)
                ActualizarOrden();
        }

        public void AddProduct(Material m)
        {
            var det = new OrdenVentaDetalle();
            det.MATE_ID_MATE = m.id;
            // A missing generic flag counts as not generic, and a missing VAT rate as 0.
            det.MATE_ES_GENERICO = m.MATE_ES_GENERICO ?? false;
            det.MATE_NOMBRE = m.MATE_NOMBRE;
            det.MATE_PROV_CODIGO = m.MATE_PROV_CODIGO;
            det.PrecioUnitario = m.MATE_PRECIO_DE_VENTA;
            det.PrecioUnitarioFinal = m.PAPL_PRECIO_FINAL;
            det.PrecioUnitarioFinalTachado = m.PAPL_PRECIO_TACHADO;
            det.porcentajeIva = m.PorcentajeIVA ?? 0;
            det.porcentajeImpuestoInterno = m.IMPUESTO_INTERNO;
            // Each new line starts with one unit and no discount; RecalcularDescuentoDetalle below
            // then applies what it derives with the current customer.
            det.PorcentajeDto = 0;
            det.TotalDescontado = 0;
            det.Cantidad = 1;
            det.AsignarARemito = true;
            det.TIPO = "D";

            // The stock location chosen in SelectProduct comes in the material.
            var stock = HelperStock.ResolveStockForArticulo(m.CEDI_ID_CEDI, sucursalId, m.id.Value, Context);
            // The line takes the stock location and stock the resolver returns for this branch and
            // material.
            det.CEDI_ID_CEDI = stock.CediId;
            det.Stock = stock.Stock;
            // The no-stock warning is skipped when the configuration turns stock validation off.
            if (stock.ShowNoStockWarning && !General.clientConfiguration.NoValidaStock)
                ShowAlert("No existe stock en la sucursal del artículo: " + det.MATE_NOMBRE);
            det.DEDO_ARTICULO_CODIGO_BARR = m.MATE_CODIGO_DE_BARRA;
            // Read-only is derived from the generic flag alone.
            det.ISREADONLY = HelperOrden.CalcularEsReadOnly(det.MATE_ES_GENERICO);
            HelperOrden.RecalcularDescuentoDetalle(det, cliente, false);

            // Added before ActualizarOrden, so the new line counts in the totals.
            orden.Detalle.Add(det);
            ActualizarOrden();
        }

        public void AddDevolucion(Material m)
        {
            // The return is built from the material, with every stock location of the branch
            // available to it.
            var dev = HelperDevolucion.CreateDevolucion(m, new Devolucion(), RepUbicacionPorSucursal.GetAllUbicacionStockInSucursal(sucursalId, Context));
            // Recalculated with the same "cant" argument the returns grid uses after an edit.
            HelperDevolucion.RecalcularPercepcion(dev, "cant");
            orden.Devoluciones.Add(dev);
            ActualizarOrden();
        }

        private void grdDetalle_CellEditEnded(object sender, GridViewCellEditEndedEventArgs e)
        {
            // The edited row is recalculated with the current customer before the order totals.
            HelperOrden.RecalcularDescuentoDetalle((OrdenVentaDetalle)e.Cell.ParentRow.Item, cliente, false);
            ActualizarOrden();
        }

        private void grdDevoluciones_CellEditEnded(object sender, GridViewCellEditEndedEventArgs e)
        {
            HelperDevolucion.RecalcularPercepcion((Devolucion)e.Cell.ParentRow.Item, "cant");
            ActualizarOrden();
        }

        /// <summary>
        /// Delete takes the selected line, return or payment out of the order; a return takes its
        /// payment with it.
        /// </summary>
        private void Grilla_KeyUp(object sender, KeyEventArgs e)
        {
            // Shared by the grids; a Delete typed inside a cell's text box belongs to the editor
            // and is ignored.
            if (e.Key != Key.Delete || e.OriginalSource is TextBox)
                return;

            // At most one pattern below matches; with nothing selected, nothing is removed, but
            // the totals still refresh.
            var item = ((RadGridView)sender).SelectedItem;
            if (item is OrdenVentaDetalle det)
                orden.Detalle.Remove(det);
            if (item is Devolucion dev)
            {
                orden.Devoluciones.Remove(dev);
                // A return's linked payment goes too, so no payment remains for a return that is
                // gone.
                if (dev.cobro != null)
                    orden.Cobros.Remove(dev.cobro);
            }
            if (item is Cobro cobro)
                orden.Cobros.Remove(cobro);
            ActualizarOrden();
        }

        #endregion

        #region Cliente

        private void SetCliente(ClienteModel nuevoCliente)
        {
            cliente = nuevoCliente;
            // The label shows name and CUIT, or "Consumidor final" when there is no customer.
            lblCliente.Text = cliente == null ? "Consumidor final" : cliente.CLIE_NOMBRE + " " + cliente.CLIE_CUIT;
            // Invoice types depend on the customer's VAT condition, so they are reloaded before
            // recalculating.
            CargarTiposDeFactura();
            ActualizarOrden();
        }

        /// <summary>
        /// The invoice types allowed by the configuration; for a customer with a VAT condition,
        /// those its condition calls for, the first one selected.
        /// </summary>
        private void CargarTiposDeFactura()
        {
            // The empty filter reads every invoice type.
            var todos = RepTipoDeFactura.GetInstances(Context, "").ToList();
            var tipos = AfipLookupService.FiltrarTiposComprobante(todos, General.clientConfiguration).ToList();
            // The default is the configuration's invoice type, or null when the filtered list
            // lacks it.
            var seleccionado = tipos.FirstOrDefault(t => t.id == General.clientConfiguration.TipoDeFacturaId);
            if (cliente?.COIV_ID_COIV != null)
            {
                // The condition rows for the customer's VAT condition go to the selector, with all
                // types and the permitted list.
                var seleccion = TipoDeFacturaSelector.ResolveTiposDeFactura(cliente.COIV_ID_COIV,
                    RepFactSCondic.GetInstances(Context, "COIV_ID_COIV=" + cliente.COIV_ID_COIV), todos, todos,
                    General.clientConfiguration.TiposDeFacturasPermitidos);
                // When the selector fell back, the configuration's list and default stay.
                if (!seleccion.UsedFallback)
                {
                    tipos = seleccion.Tipos.ToList();
                    seleccionado = seleccion.SelectedTipo;
                }
            }
            cmbTiposDeFactura.ItemsSource = tipos;
            cmbTiposDeFactura.SelectedItem = seleccionado;
        }

        /// <summary>
        /// Enter searches the local customers; when none is found, the server's by document number.
        /// </summary>
        private void txtBuscarCliente_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key != Key.Enter)
                return;

            // The local search comes first, with the typed text.
            var encontrados = RepCliente.SearchInstances(Context, txtBuscarCliente.Text).ToList();
            if (encontrados.Count == 0)
            {
                try
                {
                    // The server is searched only when nothing local matched; on failure the error
                    // is shown and the list stays empty.
                    encontrados = CalmeFenAPIUtils.SearchClientePOS(txtBuscarCliente.Text, Context).ToList();
                }
                catch (Exception ex)
                {
                    ShowError(ex);
                }
            }
            cmbClientes.ItemsSource = encontrados;
            // The drop-down opens only when there is something to pick.
            cmbClientes.IsDropDownOpen = encontrados.Count > 0;
        }

        private void cmbClientes_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // A null selection, as when the list is replaced, keeps the current customer.
            if (cmbClientes.SelectedItem != null)
                SetCliente((ClienteModel)cmbClientes.SelectedItem);
        }

        private void butNuevoCliente_Click(object sender, RoutedEventArgs e)
        {
            AbrirCliente(null);
        }

        private void butEditarCliente_Click(object sender, RoutedEventArgs e)
        {
            if (cliente == null)
            {
                ShowAlert("Debe seleccionar un cliente");
                return;
            }
            AbrirCliente(cliente);
        }

        private void AbrirCliente(ClienteModel modelo)
        {
            // A null model opens the window for a new customer.
            var ventana = new CustomerWindow(modelo) { Owner = this };
            // Only an accepted window that returns a result changes the customer.
            if (ventana.ShowDialog() == true && ventana.Respuesta != null)
                SetCliente(ventana.Respuesta);
        }

        private void butEnvio_Click(object sender, RoutedEventArgs e)
        {
            if (cliente == null)
            {
                ShowAlert("Debe seleccionar un cliente");
                return;
            }
            // The current delivery data and the order's delivery date, observation and time range
            // prefill the window.
            var envio = new EnvioWindow { Owner = this, cliente = cliente, datosDeEnvio = datosEnvio };
            envio.ActivateWhenOpen(orden.ORDV_FECHA_DE_ENTREGA, orden.ORDV_OBSERVACION, orden.ORDV_RANGO_HORARIO);
            envio.ShowDialog();
            // Accepting builds new delivery data; closing the window otherwise leaves the old one.
            if (envio.datosDeEnvio != null && envio.datosDeEnvio != datosEnvio)
            {
                datosEnvio = envio.datosDeEnvio;
                datosEnvio.Observaciones = envio.observacion;
                datosEnvio.FechaDeEntrega = envio.fechaEntrega;
                datosEnvio.RangoHorario = envio.rango;
                // The recalculation copies the new delivery data into the order through
                // SetCustomerToOV.
                ActualizarOrden();
            }
        }

        #endregion

        #region Cobros y descuentos

        private void cmbTiposDeCobro_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Cash (id 0) takes no bank or instalments.
            var tipo = cmbTiposDeCobro.SelectedItem as ConceptoCobroElectronico;
            // Cards get the banks that accept them at this branch; cash, or no selection, clears
            // the list.
            cmbBancos.ItemsSource = tipo != null && tipo.id != 0 ? RepBanco.GetAllForCard(tipo.id.Value, sucursalId, Context).ToList() : null;
            // A single bank is selected for the cashier; with none or several, none is.
            cmbBancos.SelectedIndex = cmbBancos.Items.Count == 1 ? 0 : -1;
        }

        private void cmbBancos_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var tipo = cmbTiposDeCobro.SelectedItem as ConceptoCobroElectronico;
            var banco = cmbBancos.SelectedItem as Banco;
            // Active instalment options for the bank and payment type at this branch; cleared when
            // either is missing.
            cmbCuotas.ItemsSource = banco != null && tipo != null ? new RepDescuentosYRecargosTarjeta().GetActiveCuotas(banco.id.Value, sucursalId, tipo.id.Value, Context) : null;
            // A single option is preselected, as with banks.
            cmbCuotas.SelectedIndex = cmbCuotas.Items.Count == 1 ? 0 : -1;
        }

        private void butAgregarCobro_Click(object sender, RoutedEventArgs e)
        {
            var tipo = cmbTiposDeCobro.SelectedItem as ConceptoCobroElectronico;
            // An empty amount box reads as 0 and is rejected below.
            decimal importe = (decimal)(numImporte.Value ?? 0);
            if (tipo == null || importe <= 0)
            {
                ShowAlert("Seleccione un medio de pago e ingrese un importe mayor a 0.");
                return;
            }
            // Cash needs only the amount.
            if (tipo.id == 0)
            {
                orden.AddCobro(HelperCobro.CrearCobro(importe, tipo, sucursalId, Context, General.clientConfiguration));
            }
            else if (cmbBancos.SelectedItem == null || cmbCuotas.SelectedItem == null)
            {
                ShowAlert("Seleccione el banco y las cuotas de la tarjeta.");
                return;
            }
            else
            {
                // Card payments are built from the amount, the chosen instalment count, the bank
                // and the payment type.
                orden.AddCobro(HelperCobro.CalculoCuotasYRecargosDescuentos(0, importe, (int)cmbCuotas.SelectedItem, (Banco)cmbBancos.SelectedItem, tipo, sucursalId, Context));
            }
            // The totals refresh, and the amount box then shows what remains, ready for another
            // payment.
            ActualizarOrden();
        }

        private void AplicarDescuento(decimal? porcentaje)
        {
            foreach (var det in orden.Detalle)
            {
                // The same percentage goes on every line, replacing any earlier one; each line is
                // recalculated, and the totals once at the end.
                det.PorcentajeDto = porcentaje;
                HelperOrden.RecalcularDescuentoDetalle(det, cliente, false);
            }
            ActualizarOrden();
        }

        private void butDescuentoGral_Click(object sender, RoutedEventArgs e)
        {
            var popup = new DescuentoGralPopup { Owner = this };
            // A cancelled popup or an empty result leaves the discounts as they were.
            if (popup.ShowDialog() == true && popup.Resultado.HasValue)
                AplicarDescuento(popup.Resultado);
        }

        /// <summary>
        /// The prepaid card pays the discount it grants: its balance is charged and its percentage
        /// goes to every line.
        /// </summary>
        private void butTarjeta_Click(object sender, RoutedEventArgs e)
        {
            // The amount offered to the card is the total before the discount it grants.
            decimal monto = orden.Total ?? 0;
            var popup = new TarjetaConsumucionPopup(monto) { Owner = this };
            popup.ShowDialog();
            if (popup.CobroOk)
            {
                // The balance is charged only after the popup reports CobroOk.
                new HelperTarjetaConCarga().DescontarSaldo(Context, popup.GetTarjNumber(), monto);
                // The popup's value is multiplied by 100 before reaching the lines, so 0.1 becomes
                // a discount of 10.
                AplicarDescuento(popup.GetPorcentajeDescuento * 100);
            }
        }

        #endregion

        #region Facturación

        private void butFacturar_Click(object sender, RoutedEventArgs e)
        {
            // The order's fields are brought up to date before the scenario is chosen from them.
            ActualizarOrden();
            // Classified with the flag false and the configuration's CtaCteBoton; a scenario not
            // listed here goes on with the order unmarked.
            switch (HelperOrden.ClasificarFacturacion(orden, false, General.clientConfiguration.CtaCteBoton))
            {
                case HelperOrden.FacturacionEscenario.SeñaPorPagoPrevio:
                    HelperOrden.MarcarSeñaPorPagoPrevio(orden);
                    break;
                case HelperOrden.FacturacionEscenario.FacturarTodo:
                    HelperOrden.MarcarFacturarTodo(orden);
                    break;
                case HelperOrden.FacturacionEscenario.RechazarSinCobros:
                    // Rejected before anything is saved.
                    ShowAlert("No se puede emitir sin cobros.");
                    return;
                case HelperOrden.FacturacionEscenario.ConfirmarVuelto:
                case HelperOrden.FacturacionEscenario.ConfirmarEmitirSinCobros:
                    // Change due and issuing without payments both need the cashier's
                    // confirmation, then everything is invoiced.
                    if (!ConfirmarFacturarSinCobrar())
                        return;
                    HelperOrden.MarcarFacturarTodo(orden);
                    break;
                case HelperOrden.FacturacionEscenario.ConfirmarSeña:
                    if (!ConfirmarFacturarSinCobrar())
                        return;
                    // After confirming, the cashier also says whether the goods stay behind; the
                    // answer goes to MarcarSeñaConEntrega.
                    ShowConfirm("Confirma que no se entregan ahora los productos", noEntregar => HelperOrden.MarcarSeñaConEntrega(orden, noEntregar));
                    break;
            }

            var validacion = HelperOrden.IsValidToSave(orden, Context);
            // A failure passes only when it asks for discount authorization and AutorizarDescuento
            // grants it; any other code, or a refused authorization, shows the message and stops.
            if (!validacion.ok &&
                (validacion.code != OrderValidationResult.OrderValidationCode.DiscountAuthorizationRequired || !AutorizarDescuento()))
            {
                ShowAlert(validacion.message);
                return;
            }

            if (General.clientConfiguration.ImprimeRemito)
            {
                // With delivery notes configured, the number is asked here; cancelling stops
                // before anything is saved.
                var remito = new NroRemitoPopup { Owner = this };
                remito.ShowDialog();
                if (remito.cancelar)
                    return;
                orden.ORDV_NRO_REMITO = remito.NroRemito;
                orden.ORDV_IMPRIME_REMITO = true;
            }

            // Checked after the dialogs, so a closed cash register still stops the sale before
            // anything is saved.
            if (!CajaOperationsService.CashIsOpen(Context, General.clientConfiguration))
            {
                ShowAlert("No se puede facturar ya que la caja está cerrada");
                return;
            }
            // Stock is checked only when validation is on, as are the deductions in
            // GuardarEImprimir.
            if (!General.clientConfiguration.NoValidaStock && !HelperStock.ValidateStock(orden, sucursalId, Context))
            {
                ShowAlert("Faltante de stock");
                return;
            }

            TipoDeDocumentoModel tipoDeDocumento = null;
            CondicionDeIVAModel condicionDeIVA = null;
            if (cliente != null)
            {
                // With a customer, the document type and VAT condition come from its ids.
                tipoDeDocumento = General.GetTipoDocumentoAFIPFromId(cliente.TIDD_ID_TIDD);
                condicionDeIVA = AfipLookupService.GetCondicionIVAFromId(Context, cliente.COIV_ID_COIV);
            }
            else if (orden.TIFA_NOMBRE == "TFB")
            {
                // Without a customer, only the invoice type named "TFB" gets the final-consumer
                // VAT condition; otherwise both stay null.
                condicionDeIVA = AfipLookupService.GetCondicionIVAConsumidorFinal(Context);
            }

            // A missing invoice type is passed as 0.
            if (GuardarEImprimir(orden.TIFA_ID_TIFA ?? 0, condicionDeIVA, tipoDeDocumento))
            {
                // The number is read before NuevaOrden replaces the order.
                var nroFactura = orden.ORDV_NRO_FACTURA;
                NuevaOrden();
                ShowInfo($"Comprobante {nroFactura} emitido.");
            }
        }

        /// <summary>
        /// Asks the cashier to confirm an invoice whose payments do not match its total.
        /// </summary>
        private bool ConfirmarFacturarSinCobrar()
        {
            // The popup gets the order to show; its facturar flag is the answer.
            var popup = new FacturarSinCobrarPopup { Owner = this, orden = orden };
            popup.ActivateWhenOpen();
            popup.ShowDialog();
            return popup.facturar;
        }

        /// <summary>
        /// A discount above the cashier's limit is allowed by a user whose escalation covers it.
        /// </summary>
        private bool AutorizarDescuento()
        {
            // The highest line discount is the one the authorizer must cover.
            decimal porcentaje = orden.GetMaxDetailDiscountPercent();
            var popup = new PasswordPopup("Autorización de descuento", $"Ingrese usuario y contraseña de un autorizante para el descuento de {porcentaje}%") { Owner = this };
            popup.ShowDialog();
            // Cancelling refuses the authorization.
            if (popup.cancelar)
                return false;

            // Off the UI thread, so the login's own awaits do not wait for it.
            var respuesta = Task.Run(() => new LoginService().AuthenticateAsync(popup.userName, popup.password, General.clientConfiguration, Context)).GetAwaiter().GetResult();
            // When authentication fails, && skips the escalation check, so the login error is the
            // reason; after a good login, that check may set the reason through its out argument.
            string razon = respuesta.error;
            bool autorizado = respuesta.result &&
                HelperOrden.CheckDiscountAuthorization(RepEscalamientoDeDescu.GetInstanceFromLogin(popup.userName, Context), popup.userName, porcentaje, out razon);
            // With no reason given, the wrong-credentials text is shown.
            if (!autorizado)
                ShowAlert(razon ?? "Usuario o contraseña incorrectos");
            return autorizado;
        }

        /// <summary>
        /// Saves the order as a draft, prints the credit note for its returns, the invoice and the
        /// voucher in favour, then moves stock and cash and saves it as done. A failed print leaves
        /// it as a draft.
        /// </summary>
        private bool GuardarEImprimir(long tipoFacturaId, CondicionDeIVAModel condicionDeIVA, TipoDeDocumentoModel tipoDeDocumento)
        {
            var cfg = General.clientConfiguration;
            // Saved as a draft first, so a print failure below leaves a stored draft rather than
            // nothing.
            orden.draft = true;
            HelperOrden.SaveOrder(orden, true, true, Context);

            decimal valeAFavor = 0;
            int? numeroImpreso = null;
            // The credit note prints only when there are returns and a credit-note type matches
            // the order's invoice type.
            if (orden.Devoluciones.Count > 0 && AfipLookupService.GetTipoNCFromTipoFactura(Context, orden.TIFA_ID_TIFA) != null)
            {
                var respuestaNC = General.PrintTicket(cfg.Driver1, HelperTicket.CrearTicketDevolucion(orden), this, cfg.Driver1Path);
                if (!respuestaNC.Ok)
                {
                    ShowError(respuestaNC.ErrorMessage + " - " + respuestaNC.ErrorCode);
                    // A failed credit note stops before the invoice, with the order still a draft.
                    return false;
                }
                HelperNumeracion.SaveInvoiceNumber(orden, respuestaNC.Number, tipoFacturaId, "NC", false, cfg, Context);
                // The voucher amount is worked out once the credit note's number is saved.
                valeAFavor = HelperTicketBuilder.CalcularValeAFavor(orden);
            }

            // No lines means no invoice; an order with only returns goes on to the voucher.
            if (orden.Detalle.Count > 0)
            {
                var ticket = HelperTicket.CreateTicketFromOV(orden, cfg.Puerto1, condicionDeIVA?.COIV_NOMBRE, tipoDeDocumento?.TIDD_NUMERO_AFIP, cfg.IP1);
                // Some invoice types print only when ImprimeSiempre is set; they are numbered anyway.
                if (HelperTicketPrinting.ShouldPrint(ticket.tipoFactura, cfg.ImprimeSiempre))
                {
                    // The type sent to the printer comes from ResolveTipoFacturaParaImprimir, not
                    // the ticket's own.
                    ticket.tipoFactura = HelperTicketPrinting.ResolveTipoFacturaParaImprimir(ticket.tipoFactura);
                    var respuesta = General.PrintTicket(cfg.Driver1, ticket, this, cfg.Driver1Path);
                    if (!respuesta.Ok)
                    {
                        ShowError(respuesta.ErrorMessage + " - " + respuesta.ErrorCode);
                        return false;
                    }
                    // Stays null when the ticket is not printed, and SaveInvoiceNumber then
                    // receives null.
                    numeroImpreso = respuesta.Number;
                }
                HelperNumeracion.SaveInvoiceNumber(orden, numeroImpreso, tipoFacturaId, "FV", false, cfg, Context);
            }

            if (valeAFavor > 0)
            {
                // The voucher number is the printed invoice's, else the order's saved invoice
                // number, else 0.
                var vale = HelperTicketBuilder.BuildValeAFavorTicket(valeAFavor, numeroImpreso ?? (int)(orden.ORDV_NRO_FACTURA ?? 0), cfg.Puerto1, cfg.IP1);
                General.PrintTicket(cfg.Driver1, vale, this, cfg.Driver1Path);
            }

            // Stock moves only when stock validation is on: sold lines are deducted and returned
            // items added back.
            if (!cfg.NoValidaStock)
            {
                foreach (var item in orden.Detalle)
                    HelperStock.DiscountStock(item, Context);
                foreach (var devolucion in orden.Devoluciones)
                    HelperDevolucion.AddStock(devolucion, Context);
            }

            // The cash movement is registered before the final save marks the order as done.
            CajaOperationsService.RegistroUnMovimientoCaja(Context, orden);
            orden.draft = false;
            HelperOrden.SaveOrder(orden, true, true, Context);
            return true;
        }

        private void butEnviarACaja_Click(object sender, RoutedEventArgs e)
        {
            ActualizarOrden();
            // Sent with the recalculated fields, after which the screen starts a fresh order.
            HelperOrden.SendToCashier(orden, Context);
            NuevaOrden();
            ShowInfo("Orden enviada a caja.");
        }

        private void butNuevaOrden_Click(object sender, RoutedEventArgs e)
        {
            NuevaOrden();
        }

        #endregion

        #region Ventanas

        private void butProductos_Click(object sender, RoutedEventArgs e)
        {
            // The dialog receives this window; AddProduct and AddDevolucion are where materials
            // enter the order.
            new SelectProduct(this) { Owner = this }.ShowDialog();
        }

        private void butOrdenes_Click(object sender, RoutedEventArgs e)
        {
            // The order picked there comes back through RenderOrder.
            new SelectOrder(this) { Owner = this }.ShowDialog();
        }

        private void butDepositos_Click(object sender, RoutedEventArgs e)
        {
            // The cash and report windows open modal, owned by this window.
            new DepositosWindow { Owner = this }.ShowDialog();
        }

        private void butRetiros_Click(object sender, RoutedEventArgs e)
        {
            new RetirosWindow { Owner = this }.ShowDialog();
        }

        private void butSaldoDeCaja_Click(object sender, RoutedEventArgs e)
        {
            new SaldoDeCaja { Owner = this }.ShowDialog();
        }

        private void butLastOperations_Click(object sender, RoutedEventArgs e)
        {
            new LastOperations { Owner = this }.ShowDialog();
        }

        private void butCierreDeCaja_Click(object sender, RoutedEventArgs e)
        {
            new CierreDeCajaWindow { Owner = this }.ShowDialog();
        }

        #endregion
    }
}

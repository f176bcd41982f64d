/*
 * Manages the open-orders window, which shows unsent or open sales orders in a grid that a view
 * timer rebinds. The user can load an order into the main order form, complete a draft by entering
 * its ticket number, pull a voucher back from the central server into the list, or cancel an
 * order. Cancellation runs the annulment service, prints a credit note through the configured
 * driver, refreshes the list and synchronizes in the background. Each step is logged under one
 * parent operation. The order list is cached lazily and reloaded only after Refrescar clears it.
 */
using DriversPOSCommon;
using CalmeFen.Libs;
using CalmeFen.POS.App_GlobalResources;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Windows;
using CalmeFen.POS.Windows.Interfaces;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using Telerik.Windows.Controls;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.POS.Core.Logging;

namespace CalmeFen.POS.Business.Presenters
{
    public class OrdenesAbiertasPresenter : Presenter
    {
        /// <summary>
        /// Lazy cache behind OrdenesAbiertas. Null means the list must be fetched from the
        /// repository again.
        /// </summary>
        IEnumerable<OrdenVenta> ordenesAbiertas;

        /// <summary>
        /// Order form that receives the order chosen in Seleccionar.
        /// </summary>
        IOrderForm mainView;

        public OrdenesAbiertasPresenter(IOrdenesAbiertasView view, IOrderForm mainView)
            : base(view)
        {
            Tracker.Instance.TrackEvent("Ingreso a OrdenesAbiertas");
            this.mainView = mainView;
        }

        #region propiedades

        public IOrdenesAbiertasView View
        {
            get { return (IOrdenesAbiertasView)base.View; }
        }

        /// <summary>
        /// The first read loads open orders from the repository, and later reads return the same
        /// cached sequence until Refrescar sets the field to null.
        /// </summary>
        public IEnumerable<OrdenVenta> OrdenesAbiertas
        {
            get
            {
                if (ordenesAbiertas == null)
                {
                    ordenesAbiertas = SingletonPOS<Repository.Repository>.Instance.Orden.GetOpenOrders();
                }
                return ordenesAbiertas;
            }
        }

        #endregion

        protected override void CargarDatosIniciales()
        {
            CargarOrdenes();

            // Passes 300 and Timer_Tick to the view timer. Cerrar stops it.
            View.Timer.Start(300, Timer_Tick);
        }

        void CargarOrdenes()
        {
            View.GridOrdenesAbiertas.DataSource = OrdenesAbiertas;
        }

        void Timer_Tick(object sender, System.EventArgs e)
        {
            // Rebinds the grid to OrdenesAbiertas. Unless Refrescar has cleared the cache, this is
            // the same cached collection.
            CargarOrdenes();
        }

        public override void Cerrar()
        {
            View.Timer.Stop();
            base.Cerrar();
        }

        public void Refrescar()
        {
            // Clearing the cache forces the next bind to query the repository, and the
            // initial-load path binds the grid again.
            ordenesAbiertas = null;
            CargarDatosIniciales();
        }

        public OrdenVenta OrdenSeleccionada
        {
            get
            {
                // Null when no row is selected. A selected item that is not an OrdenVenta makes
                // the cast throw.
                return (OrdenVenta)View.GridOrdenesAbiertas.SelectedItem;
            }
        }

        public void Seleccionar()
        {
            if (OrdenSeleccionada != null)
            {
                // A draft order is not opened. The user is asked for its ticket number instead,
                // and OnClosed handles the answer.
                if (OrdenSeleccionada.draft)
                {
                    RadWindow.Prompt(
                        new DialogParameters
                        {
                            Content = "La orden no se guardó correctamente. Ingrese el número de ticket (sólo números)",
                            Closed = this.OnClosed
                        });
                }
                else
                {
                    using (var partialUploadCtx = new StructuredLogContext(LogEventType.ClientPartialUpload, "SelectOrder", Context))
                    {
                        partialUploadCtx.AddProperty("orderGuid", OrdenSeleccionada.ORDV_GUID);
                        partialUploadCtx.AddProperty("orderNumber", OrdenSeleccionada.ORDV_NRO_ORDEN);
                        partialUploadCtx.AddProperty("isDraft", OrdenSeleccionada.draft);

                        // Sets the currency description on the order before the main form renders
                        // it. The window then closes.
                        HelperCobro.SetDescripcionMoneda(OrdenSeleccionada, Context);
                        mainView.RenderOrder(OrdenSeleccionada);
                        Cerrar();
                    }
                }
            }
            else
            {
                View.ShowAlert(GlobalizationDictionary.DebeSeleccionarUnaOrden);
            }
        }

        public void BuscarComprobanteEnElCentral()
        {
            RadWindow.Prompt(
                new DialogParameters
                {
                    Content = "Nro. de comprobante a recuperar del central (o #id interno de la orden en el online)",
                    Closed = this.OnComprobanteIngresado
                });
        }

        void OnComprobanteIngresado(object sender, WindowClosedEventArgs e)
        {
            // A missing or blank answer does nothing. A leading '#' selects the internal id, and
            // anything else is treated as a voucher number.
            var valor = (e.PromptResult ?? "").Trim();
            if (string.IsNullOrEmpty(valor)) return;

            try
            {
                // '#<id>' fuerza el id interno (desempata cuando dos comprobantes del central comparten el mismo n°)
                if (valor.StartsWith("#"))
                {
                    int remoteIdDesambiguado;
                    // For example, "#812" recovers internal id 812 directly, while "#8a" shows an
                    // alert.
                    if (!int.TryParse(valor.Substring(1), out remoteIdDesambiguado))
                    {
                        General.ShowAlert("Después del # tiene que ir el id interno, sólo números.");
                        return;
                    }
                    RecuperarYRefrescar(remoteIdDesambiguado);
                    return;
                }

                long nroBuscado;
                // The text must pass both checks. For example, "4501" searches for voucher 4501,
                // while "45-01" is rejected.
                if (!StringUtils.IsNumeric(valor) || !long.TryParse(valor, out nroBuscado))
                {
                    General.ShowAlert("Debe ingresarse un número de comprobante, o #id interno.");
                    return;
                }

                var encontrados = RecuperacionDeComprobanteService.BuscarPorNroComprobante(nroBuscado, General.GetContext(), General.clientConfiguration);

                if (encontrados.Count == 0)
                {
                    General.ShowAlert($"No se encontró el comprobante {nroBuscado} en el central.");
                    return;
                }

                // A single match is recovered unless the central server already lists it as
                // annulled.
                if (encontrados.Count == 1)
                {
                    if (encontrados[0].YaAnulada)
                    {
                        General.ShowAlert($"El comprobante {nroBuscado} ya figura anulado en el central.");
                        return;
                    }
                    RecuperarYRefrescar(encontrados[0].RemoteId);
                    return;
                }

                // With several matches, nothing is recovered. Each match is listed as "#id —
                // description" so the user can retry with the internal id.
                var lista = string.Join("\n", encontrados.Select(c => $"#{c.RemoteId} — {c.Descripcion}"));
                General.ShowAlert($"Hay {encontrados.Count} comprobantes con ese número. Reintentá con el id interno:\n\n{lista}");
            }
            catch (System.Exception ex)
            {
                Log.wl("[BuscarComprobanteEnElCentral]", ex, General.GetContext());
                General.ShowAlert("No se pudo recuperar el comprobante: " + ex.Message);
            }
        }

        private void RecuperarYRefrescar(int remoteId)
        {
            // Brings the remote voucher into the local open orders and reloads the list, so the
            // recovered order can be selected and annulled.
            var recuperada = RecuperacionDeComprobanteService.TraerAOrdenesAbiertas(remoteId, General.GetContext(), General.clientConfiguration);
            Refrescar();
            General.ShowAlert($"Comprobante recuperado (orden {recuperada.ORDV_NRO_ORDEN}). Ya podés anularlo desde la lista.");
        }

        void OnClosed(object sender, global::Telerik.Windows.Controls.WindowClosedEventArgs e)
        {
            // Handles the draft ticket prompt. The order is the one selected when the prompt
            // closes.
            string numero = e.PromptResult;

            if (StringUtils.IsNumeric(numero))
            {
                OrdenVenta orden = OrdenSeleccionada;
                // Replaces the order's tickets with a single ticket that carries the typed number
                // and the order total, then clears the draft flag so that Seleccionar opens the
                // order normally.
                orden.TicketDeOv = new List<TicketDeOv>()
                {
                    new TicketDeOv
                    {
                        TIDO_NRO_FACTURA = int.Parse(numero),
                        TIDO_TOTAL = orden.Total
                    }
                };
                orden.draft = false;
                // forceInsert false saves the order by its local identity.
                new RepOrden(General.GetContext(), General.clientConfiguration).SaveInstance(orden, General.GetContext(), forceInsert: false);

                Refrescar();
            }
            else
            {
                General.ShowAlert("Debe ingresarse un número");
            }
        }

        public void Anular()
        {
            if (OrdenSeleccionada != null)
            {
                // Iniciar un parent operation para agrupar todos los eventos
                // de anulación (delete, storno, update, etc) bajo un mismo BusinessTransactionId
                using var cancellationParentCtx = PosStructuredLogger.StartParentOperation(
                    $"CancelOrder_{OrdenSeleccionada.ORDV_NRO_ORDEN}",
                    LogEventType.ClientCancellation,
                    General.GetContext(),
                    new Dictionary<string, object>
                    {
                        ["orderGuid"] = OrdenSeleccionada.ORDV_GUID,
                        ["orderNumber"] = OrdenSeleccionada.ORDV_NRO_ORDEN,
                        ["total"] = OrdenSeleccionada.Total ?? 0,
                        ["restoresStock"] = OrdenSeleccionada.ORDV_CODIGO_POS != OrdenVenta.CodigoPos.ParaRecuperar,
                        ["printsNC"] = true
                    });

                try
                {
                    OrdenVenta orden = OrdenSeleccionada;

                    // Validar la orden antes de anular (sub-operación)
                    using (var validateCtx = PosStructuredLogger.CreateSubOperation(
                        cancellationParentCtx,
                        "ValidateOrderBeforeCancellation",
                        LogEventType.ClientBusiness,
                        General.GetContext(),
                        new Dictionary<string, object>
                        {
                            ["orderStatus"] = orden.ORDV_ANULADA,
                            ["orderTotal"] = orden.Total,
                            ["detailCount"] = orden.Detalle?.Count ?? 0
                        }))
                    {
                    }

                    // Ejecutar la anulación transaccional (sub-operación)
                    using (var deleteCtx = PosStructuredLogger.CreateSubOperation(
                        cancellationParentCtx,
                        "ExecuteCancellation",
                        LogEventType.ClientCancel,
                        General.GetContext()))
                    {
                        // The view is cast to IProgress for credit-note printing, so the view must
                        // implement it or the cast throws before anything is annulled.
                        Anular(orden, (IProgress)this.View);
                        deleteCtx.AddProperty("orderStatus", orden.ORDV_ANULADA);
                        deleteCtx.AddProperty("syncStatus", orden.sincronized);
                    }

                    // Refrescar UI (después de anulación confirmada)
                    using (PosStructuredLogger.CreateSubOperation(
                        cancellationParentCtx,
                        "RefreshView",
                        LogEventType.ClientBusiness,
                        General.GetContext()))
                    {
                        Refrescar();
                        View.ShowInfo("Orden anulada exitosamente");
                    }

                    // Sincronizar con servidor en background (sub-operación)
                    using (var syncOperation = PosStructuredLogger.CreateSubOperation(
                        cancellationParentCtx,
                        "SyncAfterCancellation",
                        LogEventType.ClientHost,
                        General.GetContext()))
                    {
                        // Synchronization starts without waiting. Its failures are logged on the
                        // sync sub-operation and do not affect the completed cancellation.
                        System.Threading.Tasks.Task.Run(() =>
                        {
                            try
                            {
                                General.Sincronize(this.View);
                            }
                            catch (System.Exception ex)
                            {
                                syncOperation.LogError(ex, "Sync after cancellation failed");
                            }
                        });
                    }

                    // Marcar cancelación como completada
                    cancellationParentCtx.AddProperty("cancellationStatus", "Completed");
                }
                catch (System.Exception ex)
                {
                    // Marks the parent operation as failed and rethrows, so Cerrar at the end is
                    // not reached on failure.
                    cancellationParentCtx.LogError(ex, "Error during order cancellation");
                    cancellationParentCtx.MarkAsFailed();
                    throw;
                }
            }
            else
            {
                View.ShowAlert(GlobalizationDictionary.DebeSeleccionarUnaOrden);
            }

            // Runs after a successful cancellation and also after the no-selection alert.
            this.Cerrar();
        }

        /// <summary>
        /// Anula una orden mediante el servicio de anulación, imprimiendo
        /// la nota de crédito con el driver configurado.
        /// </summary>
        static void Anular(OrdenVenta order, IProgress progress)
        {
            // Loggear la anulación con operación correlacionada
            using var cancellationCtx = PosStructuredLogger.LogOrderCancellation(
                order.ORDV_GUID,
                order.ORDV_NRO_ORDEN,
                order.Total ?? 0,
                restoresStock: order.ORDV_CODIGO_POS != OrdenVenta.CodigoPos.ParaRecuperar,
                printsNC: true,
                context: General.GetContext());

            try
            {
                cancellationCtx.AddProperty("codigoPos", order.ORDV_CODIGO_POS);

                // Anular e imprimir la nota de crédito
                Core.Services.OrdenAnulacionService.Anular(
                    order,
                    General.GetContext(),
                    General.clientConfiguration,
                    ticket => General.PrintTicket(
                        General.clientConfiguration.Driver1,
                        ticket,
                        progress,
                        General.clientConfiguration.Driver1Path));

                // The synchronized state is recorded after the service call returns, and the
                // checkpoint marks that the annulment completed.
                cancellationCtx.AddProperty("orderSincronized", order.sincronized);
                cancellationCtx.LogCheckpoint("OrderSavedSuccessfully");
            }
            catch (System.Exception ex)
            {
                // The failure is logged on this operation and then rethrown, so the caller's
                // parent operation also records it.
                cancellationCtx.LogError(ex, "Error during order cancellation");
                cancellationCtx.MarkAsFailed();
                throw;
            }
        }

        protected override void CargarViewDesdeModel()
        {
        }

        protected override void CargarModelDesdeView()
        {
        }
    }
}

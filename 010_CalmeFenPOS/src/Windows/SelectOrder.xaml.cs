/*
 * Shows the open orders in a grid and passes every user action to an OrdenesAbiertasPresenter,
 * which gets this window as its IOrdenesAbiertasView along with the order form handed in. Buttons
 * and keys map onto presenter calls: F6 selects, F5 refreshes, F7 searches a voucher in the
 * central, and Escape closes. The presenter reaches the grid and a timer only through the lazily
 * created wrappers behind GridOrdenesAbiertas and Timer. Voiding asks for confirmation first and
 * selects the row whose button was pressed.
 */
namespace CalmeFen.POS.Windows
{
    using CalmeFen.POS.Business.Interfaces.IViews;
    using CalmeFen.POS.Business.Presenters;
    using CalmeFen.POS.ControlWrappers;

    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Threading;
    using System.Threading;

    using CalmeFen.POS.Windows.Interfaces;
    using Telerik.Windows.Controls;
    using Telerik.Windows.Controls.GridView;

    /// <summary>
    /// Lógica de interacción para SelectOrder.xaml
    /// </summary>
    public partial class SelectOrder : BasePOSWindow, IOrdenesAbiertasView
    {
        private RadGridViewWrapper gridOrdenesAbiertas;

        private TimerWrapper timerWrapper;

        public SelectOrder(IOrderForm mainView)
        {
            // InitializeComponent runs first so grdOrdenes and the other controls exist before the
            // presenter is built and InitializeView is called.
            this.InitializeComponent();
            this.Presenter = new OrdenesAbiertasPresenter(this, mainView);
            this.Presenter.InitializeView();
        }

        public OrdenesAbiertasPresenter Presenter
        {
            get { return (OrdenesAbiertasPresenter) base.Presenter; }
            set { base.Presenter = value; }
        }

        public CalmeFen.POS.Business.Interfaces.IViews.ITimer Timer
        {
            get
            {
                // EnsureInitialized creates the wrapper on first read and returns the same
                // instance afterwards; its DispatcherTimer ticks on the UI thread.
                return LazyInitializer.EnsureInitialized(ref this.timerWrapper, () => new TimerWrapper(new DispatcherTimer()));
            }
        }

        public IGridView GridOrdenesAbiertas
        {
            get
            {
                return LazyInitializer.EnsureInitialized(ref this.gridOrdenesAbiertas, () => new RadGridViewWrapper(this.grdOrdenes));
            }
        }

        private void butSelectProduct_Click(object sender, RoutedEventArgs e)
        {
            this.Presenter.Seleccionar();
        }

        private void butBuscarComprobante_Click(object sender, RoutedEventArgs e)
        {
            this.Presenter.BuscarComprobanteEnElCentral();
        }

        private void productGrid_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.F6)
            {
                this.Presenter.Seleccionar();
            }

            if (e.Key == Key.F5)
            {
                this.Presenter.Refrescar();
            }
            else if (e.Key == Key.F7)
            {
                this.Presenter.BuscarComprobanteEnElCentral();
            }
            else if (e.Key == Key.Escape)
            {
                this.Presenter.Cerrar();
            }
        }

        private void AnularOrden(object sender, RoutedEventArgs e)
        {
            var window = new ConfirmarAnular();
            window.ShowDialog();
            // anular is read only after ShowDialog returns, so nothing is voided unless the dialog
            // set it.
            if (window.anular)
            {
                var obj = e.OriginalSource as FrameworkElement;
                // Only a click coming straight from a Button selects its enclosing GridViewRow, so
                // that row is the selected one when Anular runs; otherwise the current selection
                // stays.
                if (obj is Button)
                {
                    var row = obj.ParentOfType<GridViewRow>();
                    if (row != null)
                    {
                        row.IsSelected = true;
                    }
                }
                this.Presenter.Anular();
            }
            
        }

        public void InformProgress(string text, int percent)
        {
        }

        private void BasePOSRadWindow_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                this.Presenter.Cerrar();
            }
        }

        private void butActualizar_Click(object sender, RoutedEventArgs e)
        {
            this.Presenter.Refrescar();
        }

        #region IView Members

        void IView.Close()
        {
            this.Close();
        }
        #endregion

        private void BasePOSRadWindow_Unloaded(object sender, RoutedEventArgs e)
        {
        }

        private void BasePOSRadWindow_Closed(object sender, EventArgs e)
        {
            // Routes any close of the window, not just Escape, through the presenter's Cerrar.
            this.Presenter.Cerrar();
        }
    }
}

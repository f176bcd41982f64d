/*
 * Lets the user search products by stock in the current branch, see where each is stocked, and
 * pass the chosen one to the IProductConteiner given to the constructor, as a product or, when the
 * devolucion toggle is on, as a return. Each key release in the search box restarts a 500 ms
 * DispatcherTimer, and only a tick with changed text requeries the product grid through RepStock.
 * Selecting a product row fills the branch and external stock grids and picks a stock location
 * held in ubiId; UpdateSelected rebuilds selected from the row and stamps that location on it
 * before SelectItem hands it over.
 */
namespace CalmeFen.POS.Windows
{
    using System;
    using System.Threading;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Threading;

    using CalmeFen.POS.Business.Interfaces.IViews;
    using CalmeFen.POS.Business.Presenters;
    using CalmeFen.POS.ControlWrappers;
    using CalmeFen.POS.Model;

    using CalmeFen.POS.Windows.Interfaces;
    using CalmeFen.POS.Repository;
    using Telerik.Windows.Controls.GridView;
    using Telerik.Windows.Controls;

    /// <summary>
    /// Lógica de interacción para SelectProduct.xaml
    /// </summary>
    public partial class SelectProduct : BasePOSWindow, ISelectProductView
    {
        /// <summary>
        /// Material built by UpdateSelected from the selected product row; null until a row has
        /// been selected, and it keeps its last value while no row is selected.
        /// </summary>
        public Material selected;

        /// <summary>
        /// CEDI_ID_CEDI of the chosen branch stock row, copied into selected by UpdateSelected;
        /// null when the product has no branch stock rows.
        /// </summary>
        private long? ubiId = null;

        // Se instancia el timer para la busqueda
        private DispatcherTimer searchEventDelayTimer;
        // Se guarda el valor que estaba puesto en la caja de texto
        private string lastText;

        private ButtonWrapper botonSincronizarStock;
        public CheckBoxWrapper checkSoloConStock;

        #region Constructors

        public SelectProduct(IProductConteiner parent)
        {
            // ConfigurarControles runs before the presenter exists, and RefreshGrid runs after
            // InitializeView so the grid is loaded once before any typing.
            this.InitializeComponent();
            this.ConfigurarControles();
            this.Presenter = new SelectProductPresenter(this, parent);

            this.Presenter.InitializeView();
            this.RefreshGrid();
        }

        #endregion

        #region Properties

        public SelectProductPresenter Presenter
        {
            get { return (SelectProductPresenter) base.Presenter; }
            set { base.Presenter = value; }
        }

        public void InformProgress(string text, int percent)
        {
        }


        #endregion

        private void ConfigurarControles()
        {
            // Establece el foco en la barra de busqueda apenas se vea la ventana
            this.Dispatcher.BeginInvoke(new Action(() => { txtSearch.Focus(); }));

            // Inicializa el timer
            this.searchEventDelayTimer = new DispatcherTimer();
            // Half a second without key releases is needed before a search runs; see
            // SearchBox_KeyUp.
            this.searchEventDelayTimer.Interval = TimeSpan.FromMilliseconds(500);
            this.searchEventDelayTimer.Tick += this.OnSeachEventDelayTimerTick;

            // OcultarStock hides the stock column and both stock detail grids; SoloFinales hides
            // only the colPrecioNeo column.
            if (General.clientConfiguration.OcultarStock)
            {
                this.colStock.IsVisible = false;
                this.grdStockEnSucursal.Visibility = Visibility.Collapsed;
                this.grdStockExterno.Visibility = Visibility.Collapsed;
            }

            if (General.clientConfiguration.SoloFinales)
            {
                this.colPrecioNeo.IsVisible = false;
            }
        }

        public IButton BotonSincronizarProductos
        {
            // First read wraps the control, later reads return that same wrapper.
            get { return LazyInitializer.EnsureInitialized(ref this.botonSincronizarStock, () => new ButtonWrapper(this.butSincronizarProductos)); }
        }

        public ICheckBox CheckSoloConStock
        {
            get { return LazyInitializer.EnsureInitialized(ref this.checkSoloConStock, () => new CheckBoxWrapper(this.chkSoloConStock)); }
        }

        private void RefreshGrid()
        {
            // The checkbox is inverted: checked passes sinStock false, unchecked passes true.
            bool sinStock = !chkSoloConStock.IsChecked.Value;
            // Words are split on single spaces, so "tornillo 10" gives two words and a double
            // space adds an empty entry; FastSearch only chooses which RepStock query gets the
            // same arguments.
            var words = txtSearch.Text.Split(new char[]{' '});
            if (General.clientConfiguration.FastSearch)
            {
                grdProducts.ItemsSource = RepStock.GetAllStockInSucursalFast(General.GetSucursalId(), sinStock, words, General.K_MAX_PRODUCT_COUNT, General.GetContext());
            }
            else
            {
                grdProducts.ItemsSource = RepStock.GetAllStockInSucursal(General.GetSucursalId(), sinStock, words, General.K_MAX_PRODUCT_COUNT, General.GetContext());
            }
        }

        /// <summary>
        /// Se ejecuta cuando se acaba el tiempo de espera de teclas presionadas en el textbox de busqueda de producto
        /// </summary>
        private void OnSeachEventDelayTimerTick(object sender, EventArgs e)
        {
            // Stopping makes the timer fire once per pause instead of every 500 ms.
            this.searchEventDelayTimer.Stop();

            // lastText starts null, so the first tick refreshes; later, keys that leave the text
            // unchanged, such as arrows, cause no new query.
            if (lastText != this.txtSearch.Text)
            {
                this.RefreshGrid();
                lastText = this.txtSearch.Text;
            }
        }


        /// <summary>
        /// Se ejecuta cuando se suelta una tecla
        /// </summary>
        private void SearchBox_KeyUp(object sender, KeyEventArgs e)
        {
            // Stop then Start restarts the countdown on each key release, so typing "abc" with
            // under half a second between keys produces one query after the last key.
            this.searchEventDelayTimer.Stop();
            this.searchEventDelayTimer.Start();
        }

        private void butSelectProductClose_Click(object sender, RoutedEventArgs e)
        {
            
            bool devolucion = false;
            if (ButAgregarDevolucion.IsChecked.GetValueOrDefault())
            {
                devolucion = true;
            }
            this.SelectItem(true, devolucion);
        }
            
        private void productGrid_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // The detail grids are cleared first so they don't keep the previous product's stock
            // if the method returns early.
            this.grdStockEnSucursal.ItemsSource = null;
            this.grdStockExterno.ItemsSource = null;

            var obj = e.OriginalSource as FrameworkElement;
            if (obj is TextBlock)
            {
                // por algun motivo, si no se hace esto en mouseup no te selecciona la fila :$
                var row = obj.ParentOfType<GridViewRow>();
                if (row != null)
                {
                    row.IsSelected = true;
                } 
            }
            this.UpdateSelected();
            // The lines below use selected, so nothing is shown until a product has been selected at
            // some point before this click.
            if (this.selected == null)
            {
                return;
            }
            PosLogEntry.WriteToLog(String.Format("[productGrid_MouseLeftButtonUp] materialId={0}, materialName={1}", selected.id, selected.MATE_NOMBRE), 0, General.GetContext());
            // These grids are filled from the Material's own StockEnSucursal and StockExterno,
            // whereas a selection change queries RepStock.
            this.grdStockEnSucursal.ItemsSource = selected.StockEnSucursal;
            this.grdStockExterno.ItemsSource = selected.StockExterno;
        }

        private void SelectItem(bool close, bool devolucion)
        {
            // Re-reading the row here picks up the current ubiId, including a location chosen in
            // the branch stock grid after the product row was selected.
            this.UpdateSelected();
            if (this.selected == null)
            {
                return;
            }
            // The Material goes to AddDevolucion or AddProduct on Presenter.Parent, never both.
            if (devolucion)
            {
                this.Presenter.Parent.AddDevolucion(this.selected);
            }
            else
            {
                this.Presenter.Parent.AddProduct(this.selected);
            }

            PosLogEntry.WriteToLog(String.Format("[SelectAndClose] materialId={0}, materialName={1}, devolucion={2}", selected.id, selected.MATE_NOMBRE, devolucion), 0, General.GetContext());
            // With close false the window stays open so more products can be added.
            if (close)
            {
                this.Close();
            }
        }

        private void productGrid_KeyUp(object sender, KeyEventArgs e)
        {
            // F6 adds and closes, F7 adds and keeps the window open, Escape closes without adding.
            if (e.Key == Key.F6)
            {
                bool devolucion = false;
                if (ButAgregarDevolucion.IsChecked.GetValueOrDefault())
                {
                    devolucion = true;
                }               
                this.SelectItem(true, devolucion);
            }

            if (e.Key == Key.F7)
            {
                bool devolucion = false;
                if (ButAgregarDevolucion.IsChecked.GetValueOrDefault())
                {
                    devolucion = true;
                }
                this.SelectItem(false, devolucion);
            }
            else if (e.Key == Key.Escape)
            {
                this.Close();
            }
        }

        private void RadWindow_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                this.Close();
            }
        }

        private void productGridSelectionChanged(object sender, Telerik.Windows.Controls.SelectionChangeEventArgs e)
        {
            this.grdStockEnSucursal.ItemsSource = null;
            this.grdStockExterno.ItemsSource = null;

            // UpdateSelected runs before ubiId is reset below, so selected briefly carries the
            // previous product's location; SelectItem calls UpdateSelected again, which replaces
            // it with the location found here.
            this.UpdateSelected();

            long materialId = (long)this.selected.id;
            this.grdStockEnSucursal.ItemsSource = RepStock.GetDetailedStockInSucursal(General.GetSucursalId(), materialId, General.GetContext());

            // The first location in the branch is the default. If the branch has no stock rows,
            // no stock location is set.
            this.ubiId = null;
            if (this.grdStockEnSucursal.Items.TotalItemCount > 0)
            {
                this.grdStockEnSucursal.SelectedItem = this.grdStockEnSucursal.Items[0];
                this.ubiId = RepStock.GetFromDR((System.Data.DataRow)this.grdStockEnSucursal.SelectedItem, General.GetContext()).CEDI_ID_CEDI;
                PosLogEntry.WriteToLog(String.Format("[productGridSelectionChanged] materialId={0}, materialName={1}, stockCount={2}", 
                    selected.id, selected.MATE_NOMBRE, this.grdStockEnSucursal.Items.TotalItemCount), 0, General.GetContext());
            }
            this.grdStockExterno.ItemsSource = RepStock.GetDetailedStockOutsideSucursal(General.GetSucursalId(), materialId, General.GetContext());
        }

        private void UpdateSelected()
        {
            if (this.grdProducts.SelectedItem != null) {
                // Each call builds a new Material from the DataRow, so anything set on the
                // previous selected object is not carried over.
                this.selected = RepMaterial.GetFromDR((System.Data.DataRow)this.grdProducts.SelectedItem, General.GetContext());
                this.selected.CEDI_ID_CEDI = this.ubiId; // actualiza la ubicacion del stock
            }
        }

        private void stockGridSelectionChanged(object sender, Telerik.Windows.Controls.SelectionChangeEventArgs e)
        {
            // Picking another branch stock row changes only ubiId; it reaches selected at the next
            // UpdateSelected.
            this.ubiId = RepStock.GetFromDR((System.Data.DataRow)this.grdStockEnSucursal.SelectedItem, General.GetContext()).CEDI_ID_CEDI;
        }

        private void RadWindow_Activated(object sender, EventArgs e)
        {
        }

        private void RadWindow_Initialized(object sender, EventArgs e)
        {
        }

        private void butSelectProduct_Click(object sender, RoutedEventArgs e)
        {
            bool devolucion = false;
            if (ButAgregarDevolucion.IsChecked.GetValueOrDefault())
            {
                devolucion = true;
            }
            // Unlike the close button and F6, this adds the product and leaves the window open.
            this.SelectItem(false, devolucion);
        }

        private void chkSoloConStock_Click(object sender, RoutedEventArgs e)
        {
            // The checkbox refreshes at once, without the search delay.
            this.RefreshGrid();
        }

        private void butClose_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        #region IView Members

        void IView.Close()
        {
            this.Close();
        }
        #endregion

        private void butSincronizarProductos_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The wait indicator uses the Windows Forms cursor; the grid is refreshed only
                // when SincronizarProductos returns true.
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

                if (this.Presenter.SincronizarProductos())
                {
                    RefreshGrid();
                }

                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
            }
            catch (Exception)
            {
                // On failure the cursor is restored and the exception rethrown with its original
                // stack trace.
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
                throw;
            }
        }
    }
}

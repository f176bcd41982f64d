/*
 * Presenter for the product picker. It keeps the IProductConteiner it serves and sets the
 * stock-only check box from the NoValidaStock setting. It also localizes the sync button caption
 * and allows product synchronization only when EsVistaVendedor() is false.
 */
using CalmeFen.POS.App_GlobalResources;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Windows.Interfaces;

namespace CalmeFen.POS.Business.Presenters
{
    public class SelectProductPresenter : Presenter
    {
        public SelectProductPresenter(ISelectProductView view, IProductConteiner parent) : base(view)
        {
            Parent = parent;
        }

        /// <summary>
        /// The container this picker serves, set once in the constructor.
        /// </summary>
        public IProductConteiner Parent { get; private set; }

        public new ISelectProductView View
        {
            get { return (ISelectProductView)base.View; }
        }

        protected override void CargarDatosIniciales()
        {
        }

        protected override void ConfigurarControles()
        {
            // The stock-only filter starts checked unless NoValidaStock is set; NoValidaStock true
            // gives an unchecked box.
            View.CheckSoloConStock.IsChecked = !General.clientConfiguration.NoValidaStock;
        }

        protected override void Traducir()
        {
            View.BotonSincronizarProductos.Text = GlobalizationDictionary.SincronizarProductos;
        }

        /// <summary>
        /// Returns true after running General.SincronizarProductos with the view passed in. Returns
        /// false after an alert when EsVistaVendedor() is true.
        /// </summary>
        public bool SincronizarProductos()
        {
            if (!General.clientConfiguration.EsVistaVendedor())
            {
                General.SincronizarProductos(View);
                return true;
            }
            else
            {
                View.ShowAlert("Este puesto POS esta configurado como VENDEDOR. El proceso de sincronización debe ejecutarse desde el puesto CAJA");
                return false;
            }
        }


        /// <summary>
        /// Empty overrides, because this presenter moves no fields between model and view.
        /// </summary>
        protected override void CargarViewDesdeModel()
        {

        }

        protected override void CargarModelDesdeView()
        {

        }
    }
}

/*
 * Grid window driven by LastOperationsPresenter. The constructor builds the XAML controls, then
 * creates the presenter and has it initialize the view. The presenter reaches the grid only
 * through the GridOperations wrapper, which is created on first access and reused afterwards.
 */
using CalmeFen.POS.Business.Presenters;
using CalmeFen.POS.ControlWrappers;
using System.Windows.Input;
using CalmeFen.POS.Business.Interfaces.IViews;
using System.Threading;

namespace CalmeFen.POS.Windows
{
    /// <summary>
    /// Interaction logic for LastOperations.xaml
    /// </summary>
    public partial class LastOperations : BasePOSWindow, ILastOperationsView
    {
        RadGridViewWrapper gridOperations;

        public LastOperations()
        {
            InitializeComponent();
            
            Presenter = new LastOperationsPresenter(this);
            Presenter.InitializeView();
        }

        public new LastOperationsPresenter Presenter
        {
            get { return (LastOperationsPresenter)base.Presenter; }
            set { base.Presenter = value; }
        }

        public IGridView GridOperations
        {
            get
            {
                return LazyInitializer.EnsureInitialized(ref gridOperations, () => new RadGridViewWrapper(grdOperations));
            }
        }

        /// <summary>
        /// Only Escape is handled, and it closes the window. Because this runs on KeyUp, the window
        /// closes when the key is released; every other key is ignored here.
        /// </summary>
        private void productGrid_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                this.Close();
            }
        }

        
        #region IView
        
        void IView.Close()
        {
            this.Close();
        }

        #endregion

    }
}

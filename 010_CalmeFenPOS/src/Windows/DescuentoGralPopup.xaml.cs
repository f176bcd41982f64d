/*
 * Popup for entering a general discount percentage, built as a passive view. The constructor
 * creates its DescuentoGralPresenter with itself and has it initialize the view. The button
 * forwards to the presenter's Aceptar, the percentage control is exposed to it through the
 * DecimalBoxPorcentaje wrapper, and Resultado is read back from the presenter. The explicit
 * IView.Close lets code holding the view interface close the window.
 */
using System.Windows;
using System.Windows.Controls;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Business.Presenters;
using CalmeFen.POS.ControlWrappers;

namespace CalmeFen.POS.Windows
{
    /// <summary>
    /// Interaction logic for DescuentoGralPopup.xaml
    /// </summary>
    public partial class DescuentoGralPopup : BasePOSWindow, IDescuentoGralView
    {
        private CalmeFen.POS.ControlWrappers.RadNumericUpDownWrapper decimalBoxPorcentaje;
        public bool cancelar;

        /// <summary>
        /// Hides the base property behind the concrete presenter type; the getter's cast throws if
        /// a different presenter type is stored.
        /// </summary>
        public new CalmeFen.POS.Business.Presenters.DescuentoGralPresenter Presenter
        {
            get
            {
                return (CalmeFen.POS.Business.Presenters.DescuentoGralPresenter)base.Presenter;
            }
            set
            {
                base.Presenter = (CalmeFen.POS.Business.Presenters.DescuentoGralPresenter)value;
            }
        }

        public DescuentoGralPopup()
        {
            InitializeComponent();
            Presenter = new DescuentoGralPresenter(this);
            Presenter.InitializeView();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            Presenter.Aceptar();
        }

        public IDecimalBox DecimalBoxPorcentaje
        {
            get
            {
                // The wrapper around the Porcent control is created on first access and reused
                // afterwards.
                return System.Threading.LazyInitializer.EnsureInitialized<CalmeFen.POS.ControlWrappers.RadNumericUpDownWrapper>(ref decimalBoxPorcentaje, () => { return new CalmeFen.POS.ControlWrappers.RadNumericUpDownWrapper(Porcent); });
            }
        }

        public decimal? Resultado
        {
            // Reads straight from the presenter, so it returns whatever the presenter holds at the
            // moment it is read.
            get { return Presenter.Resultado; }
        }

        void CalmeFen.POS.Business.Interfaces.IViews.IView.Close()
        {
            this.Close();
        }
    }
}

/*
 * Window for recording a cash withdrawal, acting as the view of a RetiroPresenter that it creates
 * and initializes in its constructor. The presenter reaches the form only through the IRetiroView
 * properties, which wrap the XAML controls. The new-withdrawal button hands control back to the
 * presenter's CrearRetiro.
 */
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls;
using CalmeFen.POS;
using CalmeFen.POS.Windows;
using CalmeFen.POS.Model;
using CalmeFen.POS.Business;
using CalmeFen.POS.Business.Helpers;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Business.Presenters;
using CalmeFen.POS.ControlWrappers;



namespace CalmeFen.POS
{
    /// <summary>
    /// Interaction logic for RetirosWindow.xaml
    /// </summary>
    public partial class RetirosWindow : BasePOSWindow, IRetiroView
    {

        #region Atributos
        private ControlWrappers.RadComboBoxWrapper<Caja> comboCajasDestino;
        private ControlWrappers.RadNumericUpDownWrapper decimalBoxMonto;
        private ControlWrappers.TextBoxWrapper textObservaciones;
        private ControlWrappers.CheckBoxWrapper chkRetiroDeTickets;

        #endregion


        #region Constructor
        public RetirosWindow()
        {
            InitializeComponent();
            this.Presenter = new CalmeFen.POS.Business.Presenters.RetiroPresenter(this);
            this.Presenter.InitializeView();
        }
        #endregion

        #region Propiedades
        /// <summary>
        /// Hides the base Presenter with the concrete type. The getter casts, so it assumes the
        /// stored presenter is a RetiroPresenter, which is what the constructor assigns.
        /// </summary>
        public new RetiroPresenter Presenter
        {
            get { return (RetiroPresenter)base.Presenter; }
            set { base.Presenter = value; }
        }
        public IComboBox<Caja> ComboCajasDestino
        {
            // Each wrapper is created on first access and cached in its field, so every call
            // returns the same wrapper around the same control.
            get { return comboCajasDestino ?? (comboCajasDestino = new ControlWrappers.RadComboBoxWrapper<Caja>(ddlCajaDestino)); }
        }

        public IDecimalBox DecimalBoxMonto
        {
            get { return decimalBoxMonto ?? (decimalBoxMonto = new ControlWrappers.RadNumericUpDownWrapper(Monto)); }
        }
        public ITextBox TextObservaciones
        {
            get { return textObservaciones ?? (textObservaciones = new ControlWrappers.TextBoxWrapper(Observaciones)); }
        }
        public ICheckBox ChkRetiroDeTickets
        {
            get { return chkRetiroDeTickets ?? (chkRetiroDeTickets = new ControlWrappers.CheckBoxWrapper(RetiroDeTickets)); }
        }

        #endregion


        #region Eventos
        private void butNuevoRetiro_Click(object sender, RoutedEventArgs e)
        {
            this.Presenter.CrearRetiro();
        }


        #endregion

        /// <summary>
        /// Explicit IView implementation, so the presenter can close the window through its
        /// interface.
        /// </summary>
        void IView.Close()
        {
            this.Close();
        }

    }
}

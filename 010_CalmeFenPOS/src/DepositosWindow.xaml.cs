/*
 * Shows a form for recording a deposit and passes user actions to a DepositoPresenter. The
 * constructor loads the XAML controls, then creates the presenter and asks it to initialize the
 * view. The presenter reaches the deposit type combo, the amount box and the observations box
 * through interface wrappers that are built on first use. The new-deposit button hands control to
 * the presenter. A key handler on the amount box turns the comma, period and numeric-pad decimal
 * keys into the control's own decimal separator.
 */
using System;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Telerik.Windows.Controls;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Business.Presenters;
using CalmeFen.POS.ControlWrappers;
using CalmeFen.POS.Windows;

namespace CalmeFen.POS
{
    /// <summary>
    /// Lógica de interacción para DepositosWindow.xaml
    /// </summary>
    public partial class DepositosWindow : BasePOSWindow, IDepositoView
    {
        #region View attributes

        /// <summary>
        /// Each wrapper is created on the first read of its property below and is reused
        /// afterwards.
        /// </summary>
        private RadComboBoxWrapper<TipoDeDepositoModel> comboTiposDeDeposito;
        private RadNumericUpDownWrapper decimalBoxMonto;
        private TextBoxWrapper textObservaciones;

        #endregion

        #region Class constructors

        public DepositosWindow() : base()
        {
            InitializeComponent();

            // InitializeComponent must run first so that the named controls exist when the
            // presenter starts using the view's wrappers.
            this.Presenter = new DepositoPresenter(this);
            this.Presenter.InitializeView();
        }

        #endregion

        #region Properties

        /// <summary>
        /// This property hides the base Presenter. The getter casts the base value, so the cast
        /// throws if the base holds any other presenter type.
        /// </summary>
        public new DepositoPresenter Presenter
        {
            get => (DepositoPresenter)base.Presenter;
            set => base.Presenter = value;
        }


        #endregion

        #region IDepositoView implementation

        /// <summary>
        /// Gets the combo box of deposit types
        /// </summary>
        public IComboBox<TipoDeDepositoModel> ComboTiposDeDeposito
        {
            // EnsureInitialized builds the wrapper only while the field is null and returns the
            // same instance on every later call.
            get { return LazyInitializer.EnsureInitialized(ref comboTiposDeDeposito, () => new RadComboBoxWrapper<TipoDeDepositoModel>(DepositoTipo)); }
        }

        /// <summary>
        /// Gets the decimal box of amount of deposit
        /// </summary>
        public IDecimalBox DecimalBoxMonto
        {
            get { return LazyInitializer.EnsureInitialized(ref decimalBoxMonto, () => new RadNumericUpDownWrapper(Monto)); }
        }

        /// <summary>
        /// Gets the text box of observations
        /// </summary>
        public ITextBox TextObservaciones
        {
            get { return LazyInitializer.EnsureInitialized(ref textObservaciones, () => new TextBoxWrapper(Observaciones)); }
        }

        /// <summary>
        /// Closes the view
        /// </summary>
        void IView.Close()
        {
            this.Close();
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Event fired when the user clicked to new deposit button
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void butNuevoDeposito_Click(object sender, RoutedEventArgs e)
        {
            this.Presenter.CrearDeposito();
        }

        #endregion

        private void Monto_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            RadNumericUpDown numericUpDown = sender as RadNumericUpDown;
            // All three keys act as the control's separator. For example, with text "12" and
            // separator ",", pressing period gives "12," with the caret at the end.
            if (e.Key == Key.Decimal || e.Key == Key.OemComma || e.Key == Key.OemPeriod)
            {
                System.Windows.Controls.TextBox textBox = (e.OriginalSource as System.Windows.Controls.TextBox);
                // A second separator press changes nothing, so "12,5" stays as it is.
                if (!textBox.Text.Contains(numericUpDown.NumberDecimalSeparator))
                {
                    textBox.Text += numericUpDown.NumberDecimalSeparator;
                    textBox.CaretIndex = textBox.Text.Length;
                }
                // Marking the key handled stops the typed character from also being inserted, so
                // only the control's separator appears.
                e.Handled = true;
            }
        }
    }
}

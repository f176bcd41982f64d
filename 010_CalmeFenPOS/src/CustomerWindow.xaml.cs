using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Business.Presenters;
using CalmeFen.POS.ControlWrappers;
using CalmeFen.POS.Windows;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;

namespace CalmeFen.POS
{
    /// <summary>
    /// Interaction logic for CustomerWindow.xaml
    /// </summary>
    public partial class CustomerWindow : BasePOSWindow, ICustomerView
    {
        #region View attributes

        private RadComboBoxWrapper<PaisModel> comboPaises;
        private RadComboBoxWrapper<TipoDeDocumentoModel> comboTiposDeDocumento;
        private RadComboBoxWrapper<CondicionDeIVAModel> comboCondicionesDeIVA;
        private RadComboBoxWrapper<ProvinciaModel> comboProvincias;
        private RadBusyIndicatorWrapper busyIndicator;
        private TextBoxWrapper textMail;
        private TextBoxWrapper textNombre;
        private TextBoxWrapper textDireccion;
        private TextBoxWrapper textCodigo;
        private TextBoxWrapper textNumeroDeDocumento;
        private TextBoxWrapper textTelefono;
        private TextBoxWrapper textCodigoPostal;
        private TextBoxWrapper textLocalidad;

        #endregion

        #region Class constructors

        /// <summary>
        /// Instantiates the modal to introduce a new customer
        /// </summary>
        public CustomerWindow() : this(null)
        {
        }

        /// <summary>
        /// Instantiates the modal to introduce a new customer or update an existing one
        /// </summary>
        public CustomerWindow(ClienteModel model) : base()
        {
            // InitializeComponent must run first, because every wrapper property below wraps a
            // control field that is only assigned by the generated XAML loading code.
            InitializeComponent();

            // The presenter is created before InitializeView so that the view can reach it through
            // Presenter; a null model means a new customer is being entered.
            Presenter = new CustomerPresenter(this, model);

            // The view is filled before the edit-or-create check, so the read-only flags and
            // button caption set below are applied after whatever the presenter writes into the
            // fields.
            Presenter.InitializeView();
            // A model counts as an existing customer only when it carries an id; a model without
            // one is treated like a new customer and stays fully editable.
            if (model != null && model.id.HasValue)
            {
                butCrear.Content = "Actualizar";
                // Name and document number cannot be edited when updating an existing customer.
                TextNombre.IsReadOnly = true;
                TextNumeroDeDocumento.IsReadOnly = true;
            }
            else
            {
                TextNombre.IsReadOnly = false;
                TextNumeroDeDocumento.IsReadOnly = false;

                butCrear.Content = "Crear";
            }

            // The mail label is only styled bold here; this line does not enforce that an email is
            // entered.
            lblMail.FontWeight = SingletonPOS<ClientConfiguration>.Instance.EmailObligatorio ? FontWeights.Bold : FontWeights.Normal;
        }

        #endregion


        #region Properties

        /// <summary>
        /// This hides the base Presenter with a typed view of it; the cast throws if the base holds
        /// any other presenter type.
        /// </summary>
        public CustomerPresenter Presenter
        {
            get => (CustomerPresenter)base.Presenter;
            set => base.Presenter = value;
        }

        /// <summary>
        /// Reads through the presenter, so it must not be used before the constructor has assigned
        /// Presenter.
        /// </summary>
        public ClienteModel Respuesta
        {
            get => Presenter.Respuesta;
        }

        #endregion


        #region ICustomerView implementation

        /// <summary>
        /// Gets the ComboBoxTow of countries
        /// </summary>
        public IComboBox<PaisModel> ComboPaises
        {
            // Each wrapper is created on first access and then reused, so the presenter always
            // gets the same wrapper instance for a given control.
            get { return LazyInitializer.EnsureInitialized(ref comboPaises, () => new RadComboBoxWrapper<PaisModel>(CliePais)); }
        }

        /// <summary>
        /// Gets the ComboBoxTow of documents types
        /// </summary>
        public IComboBox<TipoDeDocumentoModel> ComboTiposDeDocumento
        {
            get { return LazyInitializer.EnsureInitialized(ref comboTiposDeDocumento, () => new RadComboBoxWrapper<TipoDeDocumentoModel>(ClieTipoDoc)); }
        }

        /// <summary>
        /// Gets the ComboBoxTow of IVA conditions
        /// </summary>
        public IComboBox<CondicionDeIVAModel> ComboCondicionesDeIVA
        {
            get { return LazyInitializer.EnsureInitialized(ref comboCondicionesDeIVA, () => new RadComboBoxWrapper<CondicionDeIVAModel>(ClieCondicionIVA)); }
        }

        /// <summary>
        /// Gets the ComboBoxTow of provinces
        /// </summary>
        public IComboBox<ProvinciaModel> ComboProvincias
        {
            // The provinces wrapper also receives the "prov" label, so the combo box and its
            // caption are managed together.
            get { return LazyInitializer.EnsureInitialized(ref comboProvincias, () => new RadComboBoxWrapper<ProvinciaModel>(ClieProvincia, prov)); }
        }

        /// <summary>
        /// Gets the busy indicator
        /// </summary>
        public IBusyIndicator BusyIndicator
        {
            get { return LazyInitializer.EnsureInitialized(ref busyIndicator, () => new RadBusyIndicatorWrapper(radBusyIndicator)); }
        }

        /// <summary>
        /// Gets the clients mail text box
        /// </summary>
        public ITextBox TextMail
        {
            get { return LazyInitializer.EnsureInitialized(ref textMail, () => new TextBoxWrapper(ClieMail)); }
        }

        /// <summary>
        /// Gets the clients name text box
        /// </summary>
        public ITextBox TextNombre
        {
            get { return LazyInitializer.EnsureInitialized(ref textNombre, () => new TextBoxWrapper(ClieNombre)); }
        }

        /// <summary>
        /// Gets the clients address text box
        /// </summary>
        public ITextBox TextDireccion
        {
            get { return LazyInitializer.EnsureInitialized(ref textDireccion, () => new TextBoxWrapper(ClieDireccion)); }
        }

        /// <summary>
        /// Gets the clients code number text box
        /// </summary>
        public ITextBox TextCodigo
        {
            get { return LazyInitializer.EnsureInitialized(ref textCodigo, () => new TextBoxWrapper(ClieCodigo)); }
        }

        /// <summary>
        /// Gets the clients document number text box
        /// </summary>
        public ITextBox TextNumeroDeDocumento
        {
            get { return LazyInitializer.EnsureInitialized(ref textNumeroDeDocumento, () => new TextBoxWrapper(ClieNumero)); }
        }

        /// <summary>
        /// Gets the clients phone number text box
        /// </summary>
        public ITextBox TextTelefono
        {
            get { return LazyInitializer.EnsureInitialized(ref textTelefono, () => new TextBoxWrapper(ClieTel)); }
        }

        /// <summary>
        /// Gets the clients postal code text box
        /// </summary>
        public ITextBox TextCodigoPostal
        {
            get { return LazyInitializer.EnsureInitialized(ref textCodigoPostal, () => new TextBoxWrapper(ClieCodigoPostal)); }
        }

        /// <summary>
        /// Gets the clients city text box
        /// </summary>
        public ITextBox TextLocalidad
        {
            get { return LazyInitializer.EnsureInitialized(ref textLocalidad, () => new TextBoxWrapper(ClieLocalidad)); }
        }

        /// <summary>
        /// Closes the form
        /// </summary>
        void IView.Close()
        {
            this.Close();
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Event fired when the Crear button is clicked
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void butCrear_Click(object sender, RoutedEventArgs e)
        {
            // The same handler serves both creating and updating; the presenter decides which one
            // applies from the model it was given.
            Presenter.Actualizar();
        }

        /// <summary>
        /// Event fired when the user selects a different country
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Pais_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Provinces depend on the selected country, so the list is reloaded on every country
            // change.
            Presenter.ActualizarProvincias();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // The busy indicator is shown on the UI thread before the background work starts.
            Presenter.View.BusyIndicator.BeginBusy("A ver");
            Task.Run(() =>
            {
                Stopwatch sw = new Stopwatch();
                sw.Start();
                // This loop keeps a thread-pool thread busy for about 3000 ms.
                while (sw.ElapsedMilliseconds < 3000) { }
                // EndBusy is called from the thread-pool thread, not from the UI thread.
                Presenter.View.BusyIndicator.EndBusy();
            });
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            radBusyIndicator.IsBusy = false;
        }

        #endregion
    }
}

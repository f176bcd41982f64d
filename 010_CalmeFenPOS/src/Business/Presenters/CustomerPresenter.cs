/*
 * Creates or edits a customer: it fills lookup combos, copies a ClienteModel into the view's
 * controls and back, validates it, then saves it to the remote CalmeFen API and the local
 * repository. Lookup lists load on first read and stay cached in fields; the province list depends
 * on the selected country and is reset by ActualizarProvincias. Actualizar reads and validates on
 * the calling thread, then runs Grabar inside Task.Run and closes the window through the WPF
 * dispatcher once the save succeeds. Grabar deals with a customer that already exists remotely by
 * document, with a lost connection by asking to continue locally, and with duplicate-customer
 * errors by loading the remote record.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using CalmeFen.Libs;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Helper.Validator;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Business.Presenters
{
    public class CustomerPresenter : Presenter
    {
        /// <summary>
        /// These four caches stay null until their property is first read; only the province cache
        /// is ever cleared.
        /// </summary>
        private ObservableCollection<PaisModel> paises;
        private ObservableCollection<TipoDeDocumentoModel> tiposDeDocumento;
        private ObservableCollection<CondicionDeIVAModel> condicionesDeIVA;
        private ObservableCollection<ProvinciaModel> provincias;

        /// <summary>
        /// With a model, the view is filled from it at once; without one, a blank ClienteModel is
        /// created and the controls keep their defaults.
        /// </summary>
        public CustomerPresenter(ICustomerView view, ClienteModel model) : base(view)
        {
            if (model != null)
            {
                Model = model;
                CargarViewDesdeModel();
            }
            else Model = new ClienteModel();
        }

        /// <summary>
        /// The setter writes through to base.Model, so when Grabar replaces Model with the server's
        /// copy the base class sees the same object.
        /// </summary>
        public new ClienteModel Model
        {
            get
            {
                return (ClienteModel)base.Model;
            }
            set
            {
                base.Model = value;
            }
        }

        public new ICustomerView View
        {
            get
            {
                return (ICustomerView)base.View;
            }
        }

        /// <summary>
        /// An empty filter loads every country; the list is fetched once and reused.
        /// </summary>
        public ObservableCollection<PaisModel> Paises
        {
            get
            {
                if (paises == null)
                {
                    var allPaises = RepPais.GetInstances(this.Context, "");
                    paises = new ObservableCollection<PaisModel>(allPaises.Cast<PaisModel>());
                }
                return paises;
            }
        }

        public ObservableCollection<TipoDeDocumentoModel> TiposDeDocumento
        {
            get
            {
                if (tiposDeDocumento == null)
                {
                    // solo mostrar los que tengan numero de AFIP
                    var allTipos = RepTipoDeDocumento.GetInstances(this.Context, " TIDD_NUMERO_AFIP <> '' AND TIDD_NUMERO_AFIP IS NOT NULL");
                    tiposDeDocumento = new ObservableCollection<TipoDeDocumentoModel>(allTipos.Cast<TipoDeDocumentoModel>());
                }
                return tiposDeDocumento;
            }
        }

        public ObservableCollection<CondicionDeIVAModel> CondicionesDeIVA
        {
            get
            {
                if (condicionesDeIVA == null)
                {
                    var allTipos = RepCondicionIVA.GetInstances(this.Context, "");
                    condicionesDeIVA = new ObservableCollection<CondicionDeIVAModel>(allTipos.Cast<CondicionDeIVAModel>());
                }
                return condicionesDeIVA;
            }
        }

        /// <summary>
        /// The filter uses the id of the country selected in the combo at the moment of the first
        /// read, so the cached list stays tied to that country until ActualizarProvincias clears
        /// it.
        /// </summary>
        public ObservableCollection<ProvinciaModel> Provincias
        {
            get
            {
                if (provincias == null)
                {
                    var selectedPais = View.ComboPaises.SelectedItem;
                    var allProvincias = RepProvincia.GetInstances(this.Context, "PAIS_ID_PAIS=" + selectedPais.id);
                    provincias = new ObservableCollection<ProvinciaModel>(allProvincias.Cast<ProvinciaModel>());
                }
                return provincias;
            }
        }

        /// <summary>
        /// Only three combos are bound here; provinces are bound by ActualizarProvincias once a
        /// country is selected.
        /// </summary>
        protected override void CargarDatosIniciales()
        {
            View.ComboPaises.DataSource = Paises;
            View.ComboTiposDeDocumento.DataSource = TiposDeDocumento;
            View.ComboCondicionesDeIVA.DataSource = CondicionesDeIVA;
        }

        /// <summary>
        /// Defaults apply only to combos with no selection, which includes a selected item whose id
        /// is 0.
        /// </summary>
        protected override void AsignarValoresPorDefecto()
        {
            if (!View.ComboPaises.TieneItemSeleccionado)
            {
                // The match trims and upper-cases the name, so " Argentina" also matches; if no
                // country matches, the selection is set to null.
                var pais = Paises.FirstOrDefault(p => p.PAIS_PAIS.Trim().ToUpper() == "ARGENTINA");
                View.ComboPaises.SelectedItem = pais;
            }

            if (!View.ComboCondicionesDeIVA.TieneItemSeleccionado)
            {
                // Either "Consumidor Final" or "CF" is accepted, ignoring case and surrounding
                // spaces, and entries with blank names are skipped.
                var condicion = CondicionesDeIVA
                    .FirstOrDefault(c =>
                        !string.IsNullOrWhiteSpace(c.COIV_NOMBRE) &&
                        (string.Equals(c.COIV_NOMBRE.Trim(), "Consumidor Final", StringComparison.OrdinalIgnoreCase) ||
                         string.Equals(c.COIV_NOMBRE.Trim(), "CF", StringComparison.OrdinalIgnoreCase)));

                if (condicion != null)
                {
                    View.ComboCondicionesDeIVA.SelectedItem = condicion;
                }
            }
        }

        /// <summary>
        /// Clearing the cache first makes the next Provincias read query again for the newly
        /// selected country; with no country selected, the province combo keeps its previous
        /// visibility and source.
        /// </summary>
        public void ActualizarProvincias()
        {
            this.provincias = null;
            if (View.ComboPaises.TieneItemSeleccionado)
            {
                View.ComboProvincias.Visible = true;
                View.ComboProvincias.DataSource = Provincias;
            }
        }

        /// <summary>
        /// The model is logged as JSON before it is copied into the controls.
        /// </summary>
        protected override void CargarViewDesdeModel()
        {
            POS.Model.PosLogEntry.WriteToLog("[envioWindow.ActivateWhenOpen]cliente" + Newtonsoft.Json.JsonConvert.SerializeObject(this.Model), 0, General.GetContext());
            
            View.TextNombre.Text = Model.CLIE_NOMBRE;
            View.TextCodigo.Text = Model.CLIE_CODIGO;
            View.TextNumeroDeDocumento.Text = Model.CLIE_CUIT;
            // Ids are compared after Convert.ToInt64, and FirstOrDefault leaves the combo with no
            // selection when nothing matches.
            View.ComboTiposDeDocumento.SelectedItem = TiposDeDocumento.Cast<TipoDeDocumentoModel>()
                .Where(t => t.id == Convert.ToInt64(YUtils.IsNull(Model.TIDD_ID_TIDD, 0)))
                .FirstOrDefault();
            View.TextDireccion.Text = Model.CLIE_DOMICILIO;
            View.TextMail.Text = Model.CLIE_MAIL;
            View.TextTelefono.Text = Model.CLIE_TE1;
            View.TextCodigoPostal.Text = Model.CLIE_CP;
            View.TextLocalidad.Text = Model.CLIE_LOCALIDAD;
            // The country must be selected before ActualizarProvincias runs, because the province
            // query filters on the combo's selected country.
            View.ComboPaises.SelectedItem = Paises.Cast<PaisModel>()
                .Where(t => t.id == Convert.ToInt64(YUtils.IsNull(Model.PAIS_ID_PAIS, 0)))
                .FirstOrDefault();

            // Provinces are reloaded and selected only when the model has a country id.
            if (Model.PAIS_ID_PAIS != null)
            {
                ActualizarProvincias();
                View.ComboProvincias.SelectedItem = Provincias.Cast<ProvinciaModel>()
                    .Where(t => t.id == Convert.ToInt64(YUtils.IsNull(Model.PROV_ID_PROV, 0)))
                    .FirstOrDefault();
            }

            View.ComboCondicionesDeIVA.SelectedItem = CondicionesDeIVA.Cast<CondicionDeIVAModel>()
                .Where(f => f.id == Convert.ToInt64(YUtils.IsNull(Model.COIV_ID_COIV, 0)))
                .FirstOrDefault();
        }

        /// <summary>
        /// Copies every control back into the model; the id of a combo with no selection comes back
        /// as null.
        /// </summary>
        protected override void CargarModelDesdeView()
        {
            var helperTiposDeDocumento = new Business.Helpers.TipoDeDocumentoHelper();
            Model.CLIE_NOMBRE = View.TextNombre.Text;
            Model.CLIE_CODIGO = View.TextCodigo.Text;
            // The document type is stored first because EsCUIT reads it to decide how the number
            // is stored.
            Model.TIDD_ID_TIDD = View.ComboTiposDeDocumento.SelectedId;
            if (helperTiposDeDocumento.EsCUIT(Model.TIDD_ID_TIDD))
            {
                // For CUIT documents the number typed in the view is passed through
                // DriversPOSCommon.CUIT and its NumeroSinGuiones value is kept; other document
                // types keep the text exactly as typed.
                Model.CLIE_CUIT = new DriversPOSCommon.CUIT(this.View.TextNumeroDeDocumento.Text).NumeroSinGuiones;
            }
            else
            {
                Model.CLIE_CUIT = this.View.TextNumeroDeDocumento.Text;
            }
            Model.CLIE_DOMICILIO = View.TextDireccion.Text;
            Model.CLIE_MAIL = View.TextMail.Text;
            Model.CLIE_TE1 = View.TextTelefono.Text;
            Model.CLIE_CP = View.TextCodigoPostal.Text;
            Model.CLIE_LOCALIDAD = View.TextLocalidad.Text;
            Model.PAIS_ID_PAIS = View.ComboPaises.SelectedId;
            Model.PROV_ID_PROV = View.ComboProvincias.SelectedId;
            Model.COIV_ID_COIV = View.ComboCondicionesDeIVA.SelectedId;
        }

        /// <summary>
        /// Set only after Grabar returns without an exception; it stays null if the save fails or
        /// the window is closed another way.
        /// </summary>
        public ClienteModel Respuesta { get; private set; }

        /// <summary>
        /// Errors from reading the view or from validation are shown and stop the save before any
        /// background work begins.
        /// </summary>
        public void Actualizar()
        {
            try
            {
                CargarModelDesdeView();
                Validar();
            }
            catch (Exception e)
            {
                View.ShowError(e);
                return;
            }

            // The remote call runs off the UI thread; the busy indicator does its own dispatching,
            // but CerrarAceptando is sent to the dispatcher here because it acts on the window.
            Task.Run(() => {
                try
                {
                    View.BusyIndicator.BeginBusy("Actualizando en CalmeFen...");
                    Grabar();
                    Respuesta = Model;
                    View.BusyIndicator.EndBusy();
                    System.Windows.Application.Current.Dispatcher.Invoke(() => {
                        CerrarAceptando();
                    });
                }
                catch (Exception e)
                {
                    View.BusyIndicator.EndBusy();
                    View.ShowError(e);
                }
            });
        }
        /// <summary>
        /// HelperCustomer, built with a MailValidator, returns a list of messages; any message
        /// turns into one exception with the messages joined by newlines, which Actualizar shows.
        /// </summary>
        private void Validar()
        {
            var helper = new HelperCustomer(new MailValidator());
            var mensajes = helper.Validate(Model);
            if (mensajes.Count != 0)
                throw new Exception(string.Join("\n", mensajes));
        }
        /// <summary>
        /// A customer without an id is first looked up remotely by document number; if found, that
        /// record replaces the model and is saved locally, and the early return skips the remote
        /// create. Otherwise the model is created or updated remotely and the returned copy is
        /// saved locally.
        /// </summary>
        private void Grabar()
        {
            View.BusyIndicator.BeginBusy("Creando cliente en CalmeFen...");
            bool pudoGrabar = false;
            try
            {
                if (!Model.id.HasValue)
                {
                    var remote = CalmeFenAPIUtils.FindClientePOSByDocument(Model.CLIE_CUIT, Context);
                    if (remote != null)
                    {
                        Model = remote;
                        SaveLocalCustomer(Model);
                        View.ShowAlert("Ya existía un cliente con ese documento. Se cargó el cliente que está en el servidor.");
                        pudoGrabar = true;
                        return;
                    }
                }

                View.BusyIndicator.InformProgress("Creando cliente en CalmeFen...", 10);
                Model = CalmeFenAPIUtils.CreateOrUpdateRemoteCurstomer(Model, Context);
                View.BusyIndicator.InformProgress("Actualizando información local...", 90);
                SaveLocalCustomer(Model);
                View.BusyIndicator.InformProgress("Cerrando ventana...", 100);
                pudoGrabar = true;
            }
            catch (HttpRequestException)
            {
                string msg = "No se pudo consultar CalmeFen. Parece que no hay internet. Se continuará operando con la información local del cliente. Si hubiera cambios remotos o percepciones actualizadas, no estarán disponibles ahora. ¿Desea continuar de todas formas?";
                View.ShowConfirm(msg, (ok) => {
                    if (ok)
                    {
                        View.BusyIndicator.InformProgress("Actualizando información local...", 90);
                        SaveLocalCustomer(Model);
                        View.BusyIndicator.InformProgress("Cerrando ventana...", 100);
                        pudoGrabar = true;
                    }
                    else
                    {
                        Cerrar();
                    }
                });
            }
            catch (Exception e)
            {
                // A duplicate-customer error leads to a lookup of the remote record by model; if
                // it is found it is adopted, and if not the error is shown and rethrown.
                if (CalmeFenAPIUtils.IsDuplicateCustomerError(e.Message))
                {
                    var remote = CalmeFenAPIUtils.FindClientePOS(Model, Context);
                    if (remote != null)
                    {
                        Model = remote;
                        SaveLocalCustomer(Model);
                        View.ShowAlert("Ya existía un cliente con ese documento. Se cargó el cliente que está en el servidor.");
                        pudoGrabar = true;
                    }
                    else
                    {
                        View.ShowError("Ya existía un cliente con ese documento. \nNo se pudo recuperar el registro remoto en este momento.");
                        throw;
                    }
                }
                else
                {
                    View.ShowError(e);
                    throw;
                }
            }
            finally
            {
                // The indicator is ended on every path, including the early return and rethrows.
                View.BusyIndicator.EndBusy();
            }
            if (!pudoGrabar) throw new Exception("No se pudo completar la creación o recuperación del cliente.");
        }
        /// <summary>
        /// Inserts when the customer has no id or no local row has that id (looked up without
        /// loading related data), and updates otherwise. For example, a server record with id 42
        /// that is not yet stored locally is saved as new.
        /// </summary>
        private void SaveLocalCustomer(ClienteModel customer)
        {
            var repCliente = new RepCliente();
            bool saveAsNew = !customer.id.HasValue || repCliente.GetInstance(this.Context, customer.id.Value, recursive: false) == null;
            RepCliente.SaveInstance(customer, this.Context, saveAsNew);
        }
    }
}

/*
 * Collects shipping details for an order in a dialog. The document type and country lists are
 * loaded from the repositories when the window is built, and choosing a country fills and reveals
 * the province list. The caller sets cliente, and optionally a previous datosDeEnvio, then calls
 * ActivateWhenOpen to prefill the form before showing it. On confirmation the form is copied into
 * a new datosDeEnvio and into the observacion, fechaEntrega and rango fields, which the caller
 * reads after the window closes. Edits to the address fields set cambiaDomicilio, which this class
 * never clears.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

using CalmeFen.POS.Repository;
using CalmeFen.POS.Business.Models;
using System.Collections.ObjectModel;
using CalmeFen.POS.Business.Presenters;
using Telerik.Windows.Controls;
using CalmeFen.POS.Business.Helpers;






namespace CalmeFen.POS
{
    /// <summary>
    /// Interaction logic for EnvioWindow.xaml
    /// </summary>
    public partial class EnvioWindow : Window
    {
        private CalmeFen.Interfaces.IContext context;
        /// <summary>
        /// Null until the window is confirmed unless the caller assigns one first. ActivateWhenOpen
        /// uses a non-null value to restore an address already entered, and CreateClientAndClose
        /// replaces it with a new instance.
        /// </summary>
        public CalmeFen.POS.Model.DatosEnvio datosDeEnvio;

        /// <summary>
        /// Must be assigned before ActivateWhenOpen, which reads its fields without a null check.
        /// </summary>
        public ClienteModel cliente;
        private ObservableCollection<TipoDeDocumentoModel> tipoDoc;
        private IEnumerable<TipoDeDocumentoModel> docs;

        private ObservableCollection<PaisModel> paisLista;
        private IEnumerable<PaisModel> paises;

        /// <summary>
        /// Filled only by completoItemSourceProvincia, so it stays null until a country with a
        /// nonzero id has been selected.
        /// </summary>
        private ObservableCollection<ProvinciaModel> provLista;
        private IEnumerable<ProvinciaModel> provincias;

        /// <summary>
        /// The three text-change handlers below set this to true, and nothing in this class resets
        /// it.
        /// </summary>
        public bool cambiaDomicilio;

        public string observacion;
        public DateTime? fechaEntrega;
        public string rango;

        public EnvioWindow()
        {
            InitializeComponent();
            context = General.GetContext();

            docs = RepTipoDeDocumento.GetInstances(context, "");
            tipoDoc = new ObservableCollection<TipoDeDocumentoModel>(from TipoDeDocumentoModel t in docs select t);
            ClieTipoDoc.ItemsSource = tipoDoc;

            paises = RepPais.GetInstances(context, "");
            paisLista = new ObservableCollection<PaisModel>(from PaisModel t in paises select t);
            CliePais.ItemsSource = paisLista;

            // The province combo and its label stay hidden until completoItemSourceProvincia loads
            // provinces for a chosen country.
            ClieProvincia.Visibility = Visibility.Collapsed;
            prov.Visibility = Visibility.Collapsed;
           

        }
        
        private void butSelectClient_Click(object sender, RoutedEventArgs e)
        {
            CreateClientAndClose();
        }

        private void CreateClientAndClose()
        {
               
                // A new object is built on every confirmation, so it keeps only the values copied
                // below.
                datosDeEnvio = new Model.DatosEnvio();
                this.datosDeEnvio.Direccion = this.ClieDireccion.Text;
                this.datosDeEnvio.CodigoPostal = this.ClieCodigoPostal.Text;
                this.datosDeEnvio.Localidad = this.ClieLocalidad.Text;

                //GUARDAR EL RANGO HORARIO DE ENTREGA
                this.datosDeEnvio.RangoHorario = this.ClieRango.Text;

                // The null-conditional operator leaves the country or province id null when
                // nothing is selected.
                this.datosDeEnvio.PAIS_ID_PAIS = ((PaisModel)this.CliePais.SelectedValue)?.id;
                this.datosDeEnvio.PROV_ID_PROV = ((ProvinciaModel)this.ClieProvincia.SelectedValue)?.id;
                this.observacion = this.ClieObservacion.Text;

                this.fechaEntrega = txtFechaHora.SelectedValue;
                this.rango = this.ClieRango.Text;

                this.Close();
           

        }
        public void ActivateWhenOpen(DateTime? entregaF, string observ, string rangoHorario)
        {
            //Si viene un cliente, se carga
            ClieNombre.Text = cliente.CLIE_NOMBRE;
            ClieNumero.Text = cliente.CLIE_CUIT;
            // Selects the document type whose id equals the client's TIDD_ID_TIDD converted to
            // Int64. FirstOrDefault leaves the selection empty when no type matches.
            ClieTipoDoc.SelectedValue = tipoDoc.Cast<TipoDeDocumentoModel>().Where(t => t.id == Convert.ToInt64(CalmeFen.Libs.YUtils.IsNull(cliente.TIDD_ID_TIDD, 0))).FirstOrDefault();
            ClieMail.Text = cliente.CLIE_MAIL;
            ClieTel.Text = cliente.CLIE_TE1;
            ClieObservacion.Text = observ;
            ClieRango.Text = rangoHorario;
           

            // Se compruebaque la fecha de entrega este cargada
            fechaEntrega = entregaF ?? DateTime.Now;
            txtFechaHora.SelectedValue = fechaEntrega;

            //Si ya habia comenzado a cargar datos de envio, los veros
            if (datosDeEnvio != null)
            {
                ClieDireccion.Text = datosDeEnvio.Direccion;
                ClieCodigoPostal.Text = datosDeEnvio.CodigoPostal;
                ClieLocalidad.Text = datosDeEnvio.Localidad;
                CliePais.SelectedValue = paisLista.Cast<PaisModel>().Where(t => t.id == Convert.ToInt64(CalmeFen.Libs.YUtils.IsNull(datosDeEnvio.PAIS_ID_PAIS, 0))).FirstOrDefault();
               
                if (datosDeEnvio.PAIS_ID_PAIS != null)
                {
                    
                    // Loading the provinces here makes provLista match the restored country before
                    // the province is looked up below. When nothing is loaded, provLista can still
                    // be null, which the ?. on the next line tolerates.
                    completoItemSourceProvincia();

                    ClieProvincia.SelectedValue = provLista?.Cast<ProvinciaModel>().Where(t => t.id == Convert.ToInt64(CalmeFen.Libs.YUtils.IsNull(datosDeEnvio.PROV_ID_PROV, 0))).FirstOrDefault();

                }
            }
        }
        private void completoItemSourceProvincia()
        {
            if(CliePais.SelectedItem!=null)
            {
                // A country id of 0 loads nothing and leaves the province combo as it was.
                if (((((PaisModel)CliePais.SelectedItem).id == 0) == false))
                {
                    PaisModel itemPais = ((PaisModel)CliePais.SelectedItem);

                    ClieProvincia.Visibility = Visibility.Visible;
                    prov.Visibility = this.Visibility;
                    // The provinces are filtered with a condition string; for example, country id
                    // 7 gives "PAIS_ID_PAIS=7".
                    provincias = RepProvincia.GetInstances(context, "PAIS_ID_PAIS=" + itemPais.id);
                    provLista = new ObservableCollection<ProvinciaModel>(from ProvinciaModel t in provincias select t);
                    ClieProvincia.ItemsSource = provLista;
                }
            }
        }
       
        private void Pais_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
           
            completoItemSourceProvincia();

           
        }
        private void CambioDomicilio(object sender, TextChangedEventArgs e)
        {
            this.cambiaDomicilio = true;
        }

        private void cambioLocalidad(object sender, TextChangedEventArgs e)
        {
            this.cambiaDomicilio = true;
        }

        private void cambioCP(object sender, TextChangedEventArgs e)
        {
            this.cambiaDomicilio = true;
        }
    }
}

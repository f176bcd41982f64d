using System;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using Avalonia;
using Avalonia.Controls;
using Avalonia.Interactivity;
using Avalonia.Media;
using Avalonia.Threading;
using CalmeFen.Interfaces;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Avalonia.Views.Dialogs;

/// <summary>
/// Formulario para dar de alta (o editar) un cliente. Hace el POST directo a la
/// API de CalmeFen desde el mismo dialogo (sin navegar a otra vista) y, cuando el
/// cliente se crea bien, lo guarda tambien en la base local y cierra devolviendo
/// el cliente creado (con su ID del backend).
/// </summary>
public partial class CustomerContent : UserControl, IDialogContent
{
    private readonly IContext context;
    private readonly ClientConfiguration clientConfiguration;
    private readonly ClienteModel existingCustomer;

    public event Action<object> RequestClose;

    /// <summary>
    /// This leaves context and configuration null and fills no combo boxes.
    /// </summary>
    public CustomerContent()
    {
        InitializeComponent();
        context = null;
        clientConfiguration = null;
    }

    public CustomerContent(IContext context, ClientConfiguration clientConfiguration, ClienteModel existing = null)
        : this()
    {
        this.context = context;
        this.clientConfiguration = clientConfiguration;
        existingCustomer = existing;

        // Only document types with a non-empty TIDD_NUMERO_AFIP are offered.
        var tiposDocumento = RepTipoDeDocumento.GetInstances(context, " TIDD_NUMERO_AFIP <> '' AND TIDD_NUMERO_AFIP IS NOT NULL").Cast<TipoDeDocumentoModel>().ToList();
        TipoDocBox.ItemsSource = tiposDocumento;
        var condicionesIva = RepCondicionIVA.GetInstances(context, "").Cast<CondicionDeIVAModel>().ToList();
        CondIvaBox.ItemsSource = condicionesIva;
        // A bold label marks the mail as required by configuration.
        MailLabel.FontWeight = clientConfiguration.EmailObligatorio ? FontWeight.Bold : FontWeight.Normal;

        if (existing != null)
        {
            TitleText.Text = "Editar cliente";
            AcceptButton.Content = "Actualizar cliente";
            NombreBox.Text = existing.CLIE_NOMBRE;
            NombreBox.IsEnabled = false; // identificador estable: no se renombra desde aca
            NroDocBox.Text = existing.CLIE_CUIT;
            // El documento / CUIT identifica al cliente: una vez creado no se
            // cambia desde aca.
            NroDocBox.IsEnabled = false;
            // If no item matches, the box stays empty and the saved model gets a null type.
            TipoDocBox.SelectedItem = tiposDocumento.FirstOrDefault(t => t.id == existing.TIDD_ID_TIDD);
            CondIvaBox.SelectedItem = condicionesIva.FirstOrDefault(c => c.id == existing.COIV_ID_COIV);
            DomicilioBox.Text = existing.CLIE_DOMICILIO;
            TelefonoBox.Text = existing.CLIE_TE1;
            MailBox.Text = existing.CLIE_MAIL;
            CodigoPostalBox.Text = existing.CLIE_CP;
            LocalidadBox.Text = existing.CLIE_LOCALIDAD;
        }
        else
        {
            // Por defecto se propone Consumidor Final.
            CondIvaBox.SelectedItem = condicionesIva.FirstOrDefault(c =>
                !string.IsNullOrWhiteSpace(c.COIV_NOMBRE)
                && (string.Equals(c.COIV_NOMBRE.Trim(), "Consumidor Final", StringComparison.OrdinalIgnoreCase)
                    || string.Equals(c.COIV_NOMBRE.Trim(), "CF", StringComparison.OrdinalIgnoreCase)));
        }

        // Focus is deferred until the control is in the visual tree. When editing, the name box is
        // disabled, so focus goes to the address.
        AttachedToVisualTree += (_, _) =>
        {
            (existing != null ? DomicilioBox : NombreBox).Focus();
        };
    }

    private void Accept_Click(object sender, RoutedEventArgs e)
    {
        var nombre = (NombreBox.Text ?? string.Empty).Trim();
        if (nombre.Length == 0)
        {
            ShowError("Ingresá el nombre o razón social.");
            return;
        }

        // Only digits are kept, so "20-12345678-9" becomes "20123456789". Input with no digits
        // gives an empty string, which skips the lookup by document.
        var documento = new string((NroDocBox.Text ?? string.Empty).Where(char.IsDigit).ToArray());
        var model = new ClienteModel
        {
            id = existingCustomer?.id,
            CLIE_NOMBRE = nombre,
            TIDD_ID_TIDD = (TipoDocBox.SelectedItem as TipoDeDocumentoModel)?.id,
            CLIE_CUIT = documento,
            COIV_ID_COIV = (CondIvaBox.SelectedItem as CondicionDeIVAModel)?.id,
            CLIE_DOMICILIO = DomicilioBox.Text,
            CLIE_TE1 = TelefonoBox.Text,
            CLIE_MAIL = MailBox.Text,
            CLIE_CP = CodigoPostalBox.Text,
            CLIE_LOCALIDAD = LocalidadBox.Text,
        };

        SetBusy(true, existingCustomer != null ? "Actualizando cliente en CalmeFen..." : "Creando cliente en CalmeFen...");
        // The background work reads these locals instead of the fields. Every UI change from that
        // work is posted back through Dispatcher.UIThread.
        var clientConfigurationCapturada = clientConfiguration;
        var contextCapturado = context;

        // The remote calls run off the UI thread so the dialog stays responsive. Buttons stay
        // disabled by SetBusy until a result is posted back.
        Task.Run(() =>
        {
            try
            {
                // Si estamos creando y hay un documento valido, chequeamos por
                // "busqueda por documento" antes de darlo de alta: si el cliente ya
                // existe, reutilizamos lo que CalmeFen devuelve (registro existente) en
                // vez de intentar crearlo de nuevo y caer en el error de duplicado.
                if (existingCustomer == null && !string.IsNullOrEmpty(documento))
                {
                    // The lookup runs only when creating with a non-empty document. An edit always
                    // goes straight to create-or-update with the existing id.
                    var existente = ClienteApiService.FindClientePOSByDocument(documento, clientConfigurationCapturada, contextCapturado);
                    if (existente != null)
                    {
                        ClienteApiService.SaveLocalCustomer(existente, contextCapturado);
                        Dispatcher.UIThread.Post(() => RequestClose?.Invoke(existente));
                        return;
                    }
                }

                var creado = ClienteApiService.CreateOrUpdateRemoteCustomer(model, clientConfigurationCapturada, contextCapturado);
                ClienteApiService.SaveLocalCustomer(creado, contextCapturado);
                Dispatcher.UIThread.Post(() => RequestClose?.Invoke(creado));
            }
            catch (HttpRequestException)
            {
                // Sin internet o servidor caido: ofrecemos avanzar solo con el cliente local.
                Dispatcher.UIThread.Post(() =>
                {
                    // The model is kept so that OfflineConfirmYes_Click can save exactly what was
                    // submitted. The panel is shown only after this is set.
                    modeloPendienteOffline = model;
                    SetBusy(false);
                    ShowOfflineConfirm();
                });
            }
            catch (Exception exception)
            {
                // Si el backend contesta un error de "ya existe", en vez de dejar
                // al operador sin poder seguir intentamos recuperar el registro
                // existente buscandolo en CalmeFen.
                if (ClienteApiService.IsDuplicateCustomerError(exception.Message))
                {
                    try
                    {
                        var existente = ClienteApiService.FindClientePOS(model, clientConfigurationCapturada, contextCapturado);
                        if (existente != null)
                        {
                            ClienteApiService.SaveLocalCustomer(existente, contextCapturado);
                            Dispatcher.UIThread.Post(() => RequestClose?.Invoke(existente));
                            return;
                        }
                    }
                    catch (Exception)
                    {
                        // Si la busqueda tambien falla, se informa el mensaje de abajo.
                    }

                    Dispatcher.UIThread.Post(() =>
                    {
                        SetBusy(false);
                        ShowError("Ya existía un cliente con ese documento. No se pudo recuperar el registro remoto en este momento.");
                    });
                    return;
                }

                Dispatcher.UIThread.Post(() =>
                {
                    SetBusy(false);
                    ShowError("No se pudo crear el cliente: " + exception.Message);
                });
            }
        });
    }

    private void Cancel_Click(object sender, RoutedEventArgs e)
    {
        // A null result tells the caller that no customer was chosen.
        RequestClose?.Invoke(null);
    }

    private ClienteModel modeloPendienteOffline;

    private void OfflineConfirmYes_Click(object sender, RoutedEventArgs e)
    {
        // The pending model is cleared before use, so a repeated click finds null and returns
        // without saving twice.
        var modelo = modeloPendienteOffline;
        modeloPendienteOffline = null;
        OfflineConfirmPanel.IsVisible = false;
        if (modelo == null)
        {
            return;
        }
        // Modo offline: guardamos el cliente localmente (sin id remoto todavia).
        ClienteApiService.SaveLocalCustomer(modelo, context);
        RequestClose?.Invoke(modelo);
    }

    private void OfflineConfirmNo_Click(object sender, RoutedEventArgs e)
    {
        modeloPendienteOffline = null;
        OfflineConfirmPanel.IsVisible = false;
        // This undoes ShowOfflineConfirm so the operator can retry or cancel.
        AcceptButton.IsEnabled = true;
        CancelButton.IsEnabled = true;
    }

    private void ShowOfflineConfirm()
    {
        // Accept and Cancel stay disabled while the offline question is open, so the only way out
        // is one of its two buttons.
        AcceptButton.IsEnabled = false;
        CancelButton.IsEnabled = false;
        OfflineConfirmPanel.IsVisible = true;
    }

    private void SetBusy(bool busy, string legend = null)
    {
        // SetBusy(false) only re-enables the buttons. The last legend stays visible until
        // ShowError replaces it.
        AcceptButton.IsEnabled = !busy;
        CancelButton.IsEnabled = !busy;
        if (busy && legend != null)
        {
            ErrorText.Classes.Set("error", false);
            ErrorText.Classes.Set("muted", true);
            ErrorText.Text = legend;
            ErrorText.IsVisible = true;
        }
    }

    private void ShowError(string message)
    {
        ErrorText.Classes.Set("muted", false);
        ErrorText.Classes.Set("error", true);
        ErrorText.Text = message;
        ErrorText.IsVisible = true;
    }
}

/*
 * Runs the prompts of the sell flow through a dialog host: a yes/no confirmation, a three-way
 * choice about change ("vuelto"), and discount authorization. Authorization shows a credential
 * dialog, authenticates the typed user with the stored configuration and context, and then checks
 * that user's discount escalation against the requested percentage.
 */
using System.Threading.Tasks;
using CalmeFen.Interfaces;
using CalmeFen.POS.Avalonia.ViewModels;
using CalmeFen.POS.Avalonia.Views.Dialogs;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Avalonia.Views
{
    public sealed class SellInteraction : ISellInteraction
    {
        private readonly DialogHost host;
        private readonly IContext context;
        private readonly ClientConfiguration clientConfiguration;
        private readonly LoginService loginService = new();

        public SellInteraction(DialogHost host, IContext context, ClientConfiguration clientConfiguration)
        {
            this.host = host;
            this.context = context;
            this.clientConfiguration = clientConfiguration;
        }

        public async Task<bool> ConfirmAsync(string message, string title = "")
        {
            var dialog = new ConfirmContent(string.IsNullOrEmpty(title) ? "Confirmar" : title, message, "Sí", "No");
            var result = await host.ShowAsync<int?>(dialog);
            // Index 0 is the first button ("Sí"); a null result from a dismissed dialog, or index
            // 1, gives false.
            return result == 0;
        }

        public async Task<VueltoDecision> ConfirmVueltoAsync(decimal vuelto)
        {
            var dialog = new ConfirmContent("Vuelto", $"El vuelto es {vuelto:N2}. ¿Cómo desea proceder?", "Dar vuelto", "No devolver", "Cancelar");
            var result = await host.ShowAsync<int?>(dialog);
            // Button indexes 0 and 1 map to the first two options. Null from a dismissed dialog,
            // index 2 or any other value all fall to Cancelar.
            return result switch
            {
                0 => VueltoDecision.DarVuelto,
                1 => VueltoDecision.NoDevolver,
                _ => VueltoDecision.Cancelar
            };
        }

        public async Task<string> RequestDiscountAuthorizationAsync(decimal? porcentajeDescuento)
        {
            var credentials = await host.ShowAsync<CredentialResult>(
                new CredentialContent($"Ingrese usuario y contraseña de un autorizante para el descuento de {porcentajeDescuento}%"));

            // A null result means the credential dialog was closed without entering credentials.
            if (credentials == null)
                return "Operación cancelada";

            var response = await loginService.AuthenticateAsync(
                credentials.User,
                credentials.Password,
                clientConfiguration,
                context);

            // The service's own error text is shown when there is one; otherwise a generic
            // wrong-credentials message is returned.
            if (!response.result)
                return string.IsNullOrEmpty(response.error) ? "Usuario o contraseña incorrectos" : response.error;

            // Starts null; the outcome CheckDiscountAuthorization writes through out is
            // what gets returned.
            string result = null;
            HelperOrden.CheckDiscountAuthorization(
                RepEscalamientoDeDescu.GetInstanceFromLogin(credentials.User, context),
                credentials.User,
                porcentajeDescuento,
                out result);

            // An empty string means authorized, and any other text is a message for the caller.
            // For example, "Autorizado" becomes "", while a refusal message passes through
            // unchanged.
            return result == "Autorizado" ? string.Empty : result;
        }
    }
}

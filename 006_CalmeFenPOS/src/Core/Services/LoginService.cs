/*
 * Authenticates a user by posting form-encoded credentials to the server's /token endpoint on a
 * worker thread and returning a LoginResponse that carries the access token. An empty reply, or
 * one without access_token, gives a failed response instead of an exception. When the call throws
 * an AggregateException or HttpRequestException, control passes to HandleOfflineAsync. If the
 * caller allowed it and supplied a prompt, that method asks for credentials and compares them with
 * the last login cached by LoginCacheService. Any other exception is logged and reported as being
 * offline, with no offline fallback.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Core.Services
{
    /// <summary>
    /// Servicio de autenticación contra el endpoint /token del servidor.
    ///
    ///   POST {ServerURL}/token
    ///   Form: userName=&lt;u&gt;&amp;password=&lt;p&gt;&amp;grant_type=password
    ///   Responde: { "access_token": "...", ... }
    ///
    /// Si no hay conexión y se permite, cae al login offline contra el último acceso guardado localmente.
    /// </summary>
    public class LoginService
    {
        /// <summary>
        /// A null or empty password is not rejected here; it is sent as is. The offline fallback
        /// runs only when both allowOfflineLogin is true and offlineLoginPrompt is non-null.
        /// </summary>
        public async Task<LoginResponse> AuthenticateAsync(string userName, string password, ClientConfiguration clientConfiguration, IContext context, bool allowOfflineLogin = false, IOfflineLoginPrompt offlineLoginPrompt = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (string.IsNullOrWhiteSpace(userName))
                throw new ArgumentException("Value cannot be null or whitespace.", "userName");
            if (clientConfiguration == null)
                throw new ArgumentNullException("clientConfiguration");
            if (context == null)
                throw new ArgumentNullException("context");

            try
            {
                return await Task.Run(() =>
                {
                    // If the token is already cancelled, the OperationCanceledException is not an
                    // AggregateException or HttpRequestException, so it lands in the general catch
                    // and returns the offline message.
                    cancellationToken.ThrowIfCancellationRequested();

                    var postParams = new Dictionary<string, string>
                    {
                        { "userName", userName },
                        { "password", password },
                        { "grant_type", "password" }
                    };

                    string uri = ServerConnectionManager.ServerURL(clientConfiguration) + "/token";
                    // The response content is read as a string; any non-string content becomes
                    // null and is treated below as a failed verification.
                    var response = HTTPUtils.CallRPC(uri, postParams, null, "POST", null, context, "application/x-www-form-urlencoded", null);
                    string content = response.content as string;

                    if (string.IsNullOrEmpty(content))
                    {
                        return new LoginResponse { error = "No se pudo verificar usuario/contraseña.", result = false };
                    }

                    // A reply that parses but lacks access_token gets the same message as an empty
                    // reply, so the caller cannot tell a bad password from an empty answer.
                    var loginResult = JSonUtils.DeserializeObject<LoginResult>(content);

                    if (loginResult == null || string.IsNullOrEmpty(loginResult.access_token))
                    {
                        return new LoginResponse { error = "No se pudo verificar usuario/contraseña.", result = false };
                    }

                    return new LoginResponse { result = true, token = loginResult.access_token };
                }, cancellationToken).ConfigureAwait(false);
            }
            catch (AggregateException ex)
            {
                // The inner exception is preferred for the log message; an aggregate with no inner
                // exception is passed whole.
                return await HandleOfflineAsync(allowOfflineLogin, offlineLoginPrompt, context, ex.InnerException ?? ex).ConfigureAwait(false);
            }
            catch (HttpRequestException ex)
            {
                return await HandleOfflineAsync(allowOfflineLogin, offlineLoginPrompt, context, ex).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                // Unexpected errors, cancellation included, end here; they are logged at level 2
                // and never reach the offline fallback.
                Log.wl("[LoginService] Authentication error: " + ex.Message, 2, context);
                return new LoginResponse { error = "Parece que estamos offline", result = false };
            }
        }

        /// <summary>
        /// Reached only from the two network-style catches. Each failure path returns result =
        /// false with a message, and no path throws on purpose.
        /// </summary>
        private static async Task<LoginResponse> HandleOfflineAsync(bool allowOfflineLogin, IOfflineLoginPrompt offlineLoginPrompt, IContext context, Exception exception)
        {
            // Returns without logging or prompting when offline login was not allowed.
            if (!allowOfflineLogin)
            {
                return new LoginResponse
                {
                    error = "Para aprobar el descuento con otro usuario se requiere una conexión a internet",
                    result = false
                };
            }

            Log.wl("[LoginService] Falling back to offline mode: " + exception.Message, 2, context);

            if (offlineLoginPrompt == null)
            {
                return new LoginResponse { error = "No hay un mecanismo configurado para autenticación offline.", result = false };
            }

            LoginCacheService.LoginCacheEntry cachedLogin;
            // The prompt is skipped when there is no cached login, since there would be nothing to
            // compare against.
            if (!LoginCacheService.TryGetLastLogin(context, out cachedLogin))
            {
                return new LoginResponse { error = "No se puede conectar al servidor y no hay ultimo registro de acceso local.", result = false };
            }

            var promptRequest = new OfflineLoginPromptRequest
            {
                Title = "Ups! Parece que no hay internet",
                Message = "Ingrese el último usuario que accedió al sistema"
            };

            // CancellationToken.None is passed, so the caller's token cannot cancel the prompt.
            OfflineLoginPromptResult promptResponse = await offlineLoginPrompt.RequestCredentialsAsync(promptRequest, CancellationToken.None).ConfigureAwait(false);

            if (promptResponse == null || promptResponse.Cancelled)
            {
                return new LoginResponse { error = "Verfiricación de password cancelada.", result = false };
            }

            // The user name is compared ignoring case and the password exactly. For example,
            // "ANA"/"x1" matches a cached "ana"/"x1" but not "ana"/"X1". On success no token is
            // returned; the caller gets offline = true and the cache entry.
            if (string.Equals(promptResponse.UserName, cachedLogin.UserName, StringComparison.OrdinalIgnoreCase) && string.Equals(promptResponse.Password, cachedLogin.Password, StringComparison.Ordinal))
            {
                return new LoginResponse
                {
                    result = true,
                    offline = true,
                    cacheEntry = cachedLogin
                };
            }

            return new LoginResponse { error = "Credenciales incorrectas.", result = false };
        }
    }
}

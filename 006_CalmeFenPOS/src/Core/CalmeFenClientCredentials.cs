using System;
using System.Configuration;
using System.Text;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Core
{
    /// <summary>
    /// E14-P1 — Credenciales de aplicación que el punto de venta usa hacia el servidor
    /// como <c>client_id</c>/<c>client_secret</c> (OAuth 2.0, client_credentials).
    /// </summary>
    /// <remarks>
    /// No llevan un valor fijo en el código. El mecanismo de resolución es inyectable
    /// (<see cref="SettingReader"/>); por defecto:
    /// <list type="number">
    ///   <item><description><b>App.config</b> (<c>ConfigurationManager.AppSettings</c>)
    ///   con la clave <see cref="ClientIdKey"/>/<see cref="ClientSecretKey"/>.</description></item>
    ///   <item><description><b>Variable de entorno</b> con el mismo nombre.</description></item>
    /// </list>
    /// </remarks>
    public static class CalmeFenClientCredentials
    {
        public const string ClientIdKey = "CALMEFEN_CLIENT_ID";
        public const string ClientSecretKey = "CALMEFEN_CLIENT_SECRET";

        /// <summary>
        /// Resolución por defecto de una clave: App.config y, a falta de ella, la
        /// variable de entorno.
        /// </summary>
        /// <remarks>
        /// Tolera <c>null</c> y entradas en blanco en ambos orígenes; los valores se
        /// devuelven sin espacios alrededor.
        /// </remarks>
        public static string DefaultSettingReader(string key)
        {
            // E14-P6-cleanup E1 — un elemento <add key=...> con value="" (o en blanco)
            // no debe tapar la fallback de abajo: se usa App.config SOLO
            // si trae un valor no vacío; si no, se cae a la variable de entorno.
            try
            {
                // A blank value here does not win. Resolution falls through to the environment
                // variable.
                string fromAppConfig = ConfigurationManager.AppSettings[key];
                if (!string.IsNullOrWhiteSpace(fromAppConfig))
                    return fromAppConfig.Trim();
            }
            catch (Exception)
            {
                // App.config malformado o ConfigurationManager no soportado en este proceso:
                // se ignora y se cae a la variable de entorno.
            }

            string fromEnvironment = Environment.GetEnvironmentVariable(key);
            if (!string.IsNullOrWhiteSpace(fromEnvironment))
                return fromEnvironment.Trim();

            return null;
        }

        /// <summary>
        /// Header Basic con <c>client_id:client_secret</c> en base64, o <c>null</c> si
        /// alguna de las dos mitades falta.
        /// </summary>
        public static string BuildBasicAuthorizationHeader()
        {
            // Both values pass through Read, which trims them and turns blanks into null. A custom
            // SettingReader therefore gets the same blank handling.
            string clientId = Read(ClientIdKey);
            string clientSecret = Read(ClientSecretKey);
            // The header is never built from half a pair. When either value is missing the result
            // is null, and no Authorization header is sent.
            if (clientId == null || clientSecret == null)
                return null;

            // For example, id "abc" and secret "xyz" become "Basic " followed by the base64 of the
            // UTF-8 bytes of "abc:xyz".
            return "Basic " + Convert.ToBase64String(
                Encoding.UTF8.GetBytes(clientId + ":" + clientSecret));
        }

        /// <summary>
        /// El <c>client_id</c> efectivo enmascarado, para mostrarlo sin exponer el valor
        /// completo.
        /// </summary>
        public static string MaskedClientId()
        {
            string clientId = Read(ClientIdKey);
            if (clientId == null)
                return "(sin configurar)";
            // Only the first four characters are ever shown. An id of four characters or fewer is
            // fully masked, for example "ab" becomes "**".
            if (clientId.Length > 4)
                return clientId.Substring(0, 4) + "…";

            return new string('*', clientId.Length);
        }

        /// <summary>
        /// Distingue la respuesta <c>invalid_client</c> (el servidor rechazó la
        /// aplicación) de las otras causas de un login fallido.
        /// </summary>
        public static bool IsInvalidClientResponse(int responseCode, string content)
        {
            // A 401 alone is not enough to flag the client. The body must also mention
            // invalid_client, matched without regard to case, so bad user credentials are told
            // apart.
            return responseCode == 401
                && !string.IsNullOrEmpty(content)
                && content.IndexOf("invalid_client", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        private static string Read(string key)
        {
            // A null SettingReader is tolerated and makes every setting count as missing.
            string value = (SettingReader == null) ? null : SettingReader(key);
            return string.IsNullOrWhiteSpace(value) ? null : value.Trim();
        }

        /// <summary>
        /// Cadena de resolución de los settings, inyectable para tests y para
        /// aplicaciones donde App.config no aplica.
        /// </summary>
        public static Func<string, string> SettingReader { get; set; } = DefaultSettingReader;
    }
}

using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using CalmeFen.Interfaces;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Core.Logging
{
    /// <summary>
    /// Registro de acciones sensibles (auditoría) del punto de venta.
    ///
    /// El sink es inyectable y su implementación por defecto escribe con
    /// <see cref="PosLogEntry.WriteToLog(string, int, IContext)"/> en el log local. Las
    /// entradas llevan la marca <b>[SecurityAudit]</b> y el <see cref="LogEventType"/>
    /// literal en el mensaje.
    ///
    /// Datos registrados: actor, modo, host y motivo de rechazo; jamás la credencial.
    /// </summary>
    public static class SecurityAuditLog
    {
        /// <summary>Prefijo uniforme de las entradas de auditoría en el log local.</summary>
        public const string MarcaDeEvento = "[SecurityAudit]";

        /// <summary>
        /// Implementación por defecto del sink: escribe en el log local.
        /// </summary>
        public static void DefaultSink(string message, int logLevel, IContext context)
        {
            PosLogEntry.WriteToLog(message, logLevel, context);
        }

        /// <summary>
        /// Canal de escritura inyectable; por defecto <see cref="DefaultSink"/>.
        /// </summary>
        public static Action<string, int, IContext> Sink = DefaultSink;

        /// <summary>
        /// Evento de login exitoso o denegado.
        /// </summary>
        public static void RecordLogin(string actor, bool success, string mode, string reason, IContext context)
        {
            // Null fields such as reason or mode are left out of the JSON instead of being written
            // as null. Each entry gets a fresh eventId, so repeated logins can be told apart.
            string payload = JsonConvert.SerializeObject(new Dictionary<string, object>
            {
                ["eventId"] = Guid.NewGuid().ToString("N"),
                ["action"] = "login",
                ["actor"] = actor,
                ["result"] = success ? "ok" : "denegado",
                ["mode"] = mode,
                ["reason"] = reason,
                ["host"] = Environment.MachineName,
                ["timestampUtc"] = DateTime.UtcNow.ToString("o"),
            }, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore, Formatting = Formatting.None });

            // The enum name is written literally in the message prefix, for example "[UserLogIn]",
            // so log searches depend on these names.
            LogEventType type = success ? LogEventType.UserLogIn : LogEventType.UserLogInFail;

            try
            {
                // Successful logins are written at level 1 and denied ones at level 2.
                Sink($"[{type}] {MarcaDeEvento} login | {payload}", success ? 1 : 2, context);
            }
            catch
            {
                // Un fallo del sink no debe trastocar el flujo de login.
            }
        }
    }
}

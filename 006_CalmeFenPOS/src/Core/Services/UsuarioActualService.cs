/*
 * Builds the current user's Identidad from a login response. A null or failed response gives an
 * empty Identidad. An offline login copies the cached entry. An online login calls obtenerOnline,
 * and only in that case. Any failure of that call also yields an empty Identidad instead of an
 * exception.
 */
using System;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Core.Services
{
    /// <summary>
    /// Resuelve la identidad del usuario actual a partir de la respuesta de login.
    /// </summary>
    public static class UsuarioActualService
    {
        public static Identidad Resolver(LoginResponse response, Func<LoginInformation> obtenerOnline, IContext context)
        {
            if (response == null || !response.result)
                return new Identidad();

            if (response.offline)
            {
                // The null-conditional reads leave both fields null when the offline response has
                // no cache entry.
                return new Identidad
                {
                    UserId = response.cacheEntry?.UserId,
                    SchemaName = response.cacheEntry?.SchemaName
                };
            }

            try
            {
                LoginInformation info = obtenerOnline();
                if (info == null)
                    return new Identidad();

                return new Identidad
                {
                    UserId = info.userId > 0 ? info.userId : (long?)null,
                    SchemaName = info.schemaName
                };
            }
            catch (Exception ex)
            {
                // Exceptions from the obtenerOnline callback are logged here and never reach the
                // caller.
                Log.wl("[UsuarioActualService] No se pudo obtener la información del usuario", ex, context, 0);
                return new Identidad();
            }
        }

        public sealed class Identidad
        {
            public long? UserId { get; set; }

            public string SchemaName { get; set; }
        }
    }
}

using System;
using CalmeFen.Interfaces;
using CalmeFen.Libs;

namespace CalmeFen.POS.Core.Services
{
    /// <summary>
    /// Helpers para detectar si una instancia local cambió desde que se tomó su referencia (el JSON
    /// serializado) antes de subirla.
    /// </summary>
    public static class SincronizacionDeInstancias
    {
        /// <summary>
        /// Cuerpo json de referencia de una instancia, o null si no hay instancia.
        /// </summary>
        public static string Serializar(IInstance instancia)
        {
            return instancia == null ? null : JSonUtils.SerializeObject(instancia, false);
        }

        /// <summary>
        /// Lee la fila LOCAL y devuelve Serializar (null si no existe o no se deja leer).
        /// </summary>
        public static string TomarReferencia(IRepository rep, long idLocal, IContext context)
        {
            try { return Serializar(rep.GetInstance(context, idLocal, false)); }
            catch { return null; }
        }

        /// <summary>
        /// ¿La instancia ya es DISTINTA a lo que decía `jsonDeReferencia`?
        /// </summary>
        public static bool CambioDesdeQueSeSubio(IInstance instanciaLocal, string jsonDeReferencia)
        {
            if (jsonDeReferencia == null) return false; // no había referencia: no hay nada para comparar
            if (instanciaLocal == null) return false;   // no hay instancia local
            return !string.Equals(Serializar(instanciaLocal), jsonDeReferencia, StringComparison.Ordinal);
        }

        /// <summary>Igual que el de arriba pero leyendo la fila LOCAL antes de comparar.</summary>
        public static bool CambioDesdeQueSeSubio(IRepository rep, long idLocal, string jsonDeReferencia, IContext context)
        {
            if (jsonDeReferencia == null) return false;
            try { return CambioDesdeQueSeSubio(rep.GetInstance(context, idLocal, false), jsonDeReferencia); }
            catch { return false; }
        }
    }
}

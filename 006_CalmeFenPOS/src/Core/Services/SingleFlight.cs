using System;
using System.Threading;

namespace CalmeFen.POS.Core.Services
{
    /// <summary>
    /// El guard "ya hay uno corriendo": un slot de entrada, sin locks, a prueba de excepciones.
    /// Interlocked.CompareExchange(ref flag, 1, 0) == 0 arranca el trabajo y lo libera un finally, pase lo que
    /// pase; cualquier otro valor es que ya hay una corrida y esta se descarta.
    /// </summary>
    public sealed class SingleFlight
    {
        private int corriendo;

        public bool EstaCorriendo => Volatile.Read(ref corriendo) == 1;

        /// <summary>
        /// Corre 'trabajo' con el slot tomado y lo libera siempre. Si ya hay una corrida, no toca nada y
        /// devuelve 'siYaEnCurso'.
        /// </summary>
        public T Run<T>(Func<T> trabajo, T siYaEnCurso)
        {
            if (trabajo == null) throw new ArgumentNullException(nameof(trabajo));
            if (Interlocked.CompareExchange(ref corriendo, 1, 0) != 0)
                return siYaEnCurso;
            try { return trabajo(); }
            finally { Volatile.Write(ref corriendo, 0); }
        }
    }
}

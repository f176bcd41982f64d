using System;

namespace CalmeFen.POS.Model
{
    /// <summary>
    /// E13-P5 Tarea 5.3 — Estado de una corrida de la sincronización de clientes.
    ///
    /// Se guarda como caché de archivo (remota si hay ruta de base configurada, local si no),
    /// la misma mecánica que usan las demás cachés del POS.
    /// </summary>
    public class CustomerSyncState
    {
        /// <summary>Resultado posible de una corrida terminada correctamente.</summary>
        public const string OUTCOME_COMPLETED = "Completed";

        /// <summary>Resultado posible de una corrida que terminó con excepción.</summary>
        public const string OUTCOME_FAILED = "Failed";

        /// <summary>Cuándo arrancó la corrida, en hora local de la máquina.</summary>
        public DateTime startedAt { get; set; }

        /// <summary>Cuándo terminó la corrida. <c>null</c> mientras sigue corriendo o si el proceso murió.</summary>
        public DateTime? finishedAt { get; set; }

        /// <summary>Resultado de la corrida</summary>
        public string outcome { get; set; }

        /// <summary>Detalle de la excepción cuando el resultado es <see cref="OUTCOME_FAILED"/>.</summary>
        public string error { get; set; }

        /// <summary>Cantidad de registros procesados en esa corrida.</summary>
        public long recordsProcessed { get; set; }

        /// <summary>
        /// Una corrida arrancó pero nunca cerró.
        /// </summary>
        public bool IsInterrupted()
        {
            // A state loaded from a cache that was never saved keeps startedAt at
            // DateTime.MinValue, so it is not reported as interrupted. A run that crashed after
            // MarkStarted keeps finishedAt null and therefore is.
            return this.startedAt != default && this.finishedAt == null;
        }
    }
}

/*
 * Picks the invoice types to offer for a condition. FilterTiposPermitidos narrows a type list to a
 * comma-separated allow-list of names. ResolveTiposDeFactura orders the types linked to the
 * condition by priority and filters them the same way. It falls back to a filtered, deduplicated
 * fallback list when no condition id is given or nothing is left. TipoDeFacturaSelection records
 * whether the fallback was used and exposes the first entry as the default choice.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Helpers
{
    public static class TipoDeFacturaSelector
    {
        /// <summary>
        /// Null input yields an empty sequence, and a blank allow-list returns the input unchanged.
        /// Otherwise names are trimmed, empty pieces are dropped and matching ignores case, so " A,
        /// b ,," keeps types named "a" or "B" and drops entries with no name.
        /// </summary>
        public static IEnumerable<TipoDeFactura> FilterTiposPermitidos(IEnumerable<TipoDeFactura> tipos, string tiposDeFacturasPermitidos)
        {
            if (tipos == null)
            {
                return Enumerable.Empty<TipoDeFactura>();
            }

            if (string.IsNullOrWhiteSpace(tiposDeFacturasPermitidos))
            {
                return tipos;
            }

            var allowed = new HashSet<string>(
                tiposDeFacturasPermitidos
                    .Split(',')
                    .Select(t => t.Trim())
                    .Where(t => !string.IsNullOrEmpty(t)),
                StringComparer.OrdinalIgnoreCase);

            return tipos.Where(t => t != null && !string.IsNullOrEmpty(t.TIFA_NOMBRE) && allowed.Contains(t.TIFA_NOMBRE));
        }

        public static TipoDeFacturaSelection ResolveTiposDeFactura(
            long? coivId,
            IEnumerable<FacturaSegunCondicion> facturasSegunCondicion,
            IEnumerable<TipoDeFactura> tiposSegunCondicion,
            IEnumerable<TipoDeFactura> tiposFallback,
            string tiposDeFacturasPermitidos)
        {
            // Fallback types keep only their first occurrence per id, in input order.
            var fallbackList = FilterTiposPermitidos(tiposFallback, tiposDeFacturasPermitidos)
                .GroupBy(t => t.id)
                .Select(g => g.First())
                .ToList();

            if (!coivId.HasValue)
            {
                return new TipoDeFacturaSelection(fallbackList, true);
            }

            // Rows without a type id are skipped, a null priority sorts last, and ties go by type
            // id. So rows (type 5, prio 2), (type 3, no prio) and (type 7, prio 1) give the order
            // 7, 5, 3.
            var filtered = (facturasSegunCondicion ?? Enumerable.Empty<FacturaSegunCondicion>())
                .Where(f => f != null && f.COIV_ID_COIV == coivId && f.TIFA_ID_TIFA.HasValue)
                .OrderBy(f => f.FASC_PRIORIDAD ?? long.MaxValue)
                .ThenBy(f => f.TIFA_ID_TIFA.Value)
                .ToList();

            if (filtered.Count == 0)
            {
                return new TipoDeFacturaSelection(fallbackList, true);
            }

            var tiposOrdered = filtered.Select(f => f.TIFA_ID_TIFA.Value).ToList();
            var tiposSet = new HashSet<long>(tiposOrdered);
            var tiposDisponibles = FilterTiposPermitidos(
                    (tiposSegunCondicion ?? Enumerable.Empty<TipoDeFactura>()).Where(t => t != null && t.id.HasValue && tiposSet.Contains(t.id.Value)),
                    tiposDeFacturasPermitidos)
                .Where(t => t != null && t.id.HasValue)
                .GroupBy(t => t.id.Value)
                .ToDictionary(g => g.Key, g => g.First());

            // Walking tiposOrdered keeps the priority order in the result, and the grouping drops
            // a type that several rows list.
            var resultado = (from id in tiposOrdered
                             where tiposDisponibles.ContainsKey(id)
                             select tiposDisponibles[id])
                .GroupBy(t => t.id.Value)
                .Select(g => g.First())
                .ToList();

            if (resultado.Count == 0)
            {
                return new TipoDeFacturaSelection(fallbackList, true);
            }

            return new TipoDeFacturaSelection(resultado, false);
        }
    }

    public class TipoDeFacturaSelection
    {
        public TipoDeFacturaSelection(IReadOnlyList<TipoDeFactura> tipos, bool usedFallback)
        {
            // A null list becomes empty, so SelectedTipo is then null instead of failing.
            Tipos = tipos ?? Array.Empty<TipoDeFactura>();
            UsedFallback = usedFallback;
            SelectedTipo = Tipos.FirstOrDefault();
        }

        public IReadOnlyList<TipoDeFactura> Tipos { get; }
        public bool UsedFallback { get; }
        public TipoDeFactura SelectedTipo { get; }
    }
}

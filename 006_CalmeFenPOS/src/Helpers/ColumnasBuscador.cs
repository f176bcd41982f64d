using System;
using System.Collections.Generic;
using System.Linq;

namespace CalmeFen.POS.Helpers
{
    /// <summary>
    /// E13-P5 Tarea 5.1 — Qué columnas muestra el buscador de productos.
    /// </summary>
    /// <remarks>
    /// Lista blanca: las columnas desconocidas se descartan y, si no queda ninguna o el
    /// texto está vacío, se usa el valor por defecto.
    /// </remarks>
    public sealed class ColumnasBuscador
    {
        public const string Codigo = "codigo";
        public const string Grupo = "grupo";
        public const string Precio1 = "precio1";
        public const string Precio2 = "precio2";
        public const string IdUniversal = "iduniversal";
        public const string Stock = "stock";

        /// <summary>Código, grupo, precio1 y stock.</summary>
        private static readonly string[] PorDefecto = new[] { Codigo, Grupo, Precio1, Stock };

        /// <summary>
        /// This is the whitelist that Desde filters against. A new column constant has no effect
        /// until it is added here as well.
        /// </summary>
        private static readonly string[] Conocidas = new[] { Codigo, Grupo, Precio1, Precio2, IdUniversal, Stock };

        private readonly HashSet<string> visibles;

        private ColumnasBuscador(IEnumerable<string> ids)
        {
            // The comparison ignores case, so "Stock" or "STOCK" from the parameter text still
            // match the constants.
            visibles = new HashSet<string>(ids, StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>Código, grupo, precio 1 y stock.</summary>
        public static ColumnasBuscador Default { get { return new ColumnasBuscador(PorDefecto); } }

        /// <summary>Arma la configuración a partir del texto del parámetro, por ejemplo <c>codigo,precio1,stock</c>.</summary>
        public static ColumnasBuscador Desde(string configuracion)
        {
            if (string.IsNullOrWhiteSpace(configuracion))
                return Default;

            // Both comma and semicolon are accepted as separators. Empty pieces are dropped, so
            // "codigo,,stock;" yields two columns.
            var columnas = configuracion.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries)
                .Select((t) => t.Trim())
                .Where((t) => Conocidas.Contains(t, StringComparer.OrdinalIgnoreCase))
                .ToList();

            // When every entry is unknown, for example "foo,bar", the result is the default set
            // rather than an empty one. The finder therefore never ends up with zero columns.
            return columnas.Count > 0 ? new ColumnasBuscador(columnas) : Default;
        }

        public bool MuestraCodigo { get { return visibles.Contains(Codigo); } }
        public bool MuestraGrupo { get { return visibles.Contains(Grupo); } }
        public bool MuestraPrecio1 { get { return visibles.Contains(Precio1); } }
        public bool MuestraPrecio2 { get { return visibles.Contains(Precio2); } }
        public bool MuestraIdUniversal { get { return visibles.Contains(IdUniversal); } }
        public bool MuestraStock { get { return visibles.Contains(Stock); } }
    }
}

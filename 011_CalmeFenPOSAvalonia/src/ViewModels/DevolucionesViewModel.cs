using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Avalonia.ViewModels
{
    /// <summary>
    /// Lógica de la grilla de devoluciones de la Orden de Venta: agregar artículos devueltos,
    /// recalcular sus importes y mantener en la orden el cobro de cada devolución.
    /// </summary>
    public class DevolucionesViewModel : ViewModelBase
    {
        private readonly IContext context;
        private readonly ClientConfiguration clientConfiguration;
        private readonly long sucursalId;

        /// <summary>Lista actual de líneas de devolución.</summary>
        public ObservableCollection<Devolucion> Rows { get; } = new ObservableCollection<Devolucion>();

        /// <summary>Orden a la que se copian las devoluciones y sus cobros.</summary>
        public OrdenVenta Orden { get; set; }

        /// <summary>Se dispara cuando los totales deben recalcularse en la orden.</summary>
        public event Action DevolucionesChanged;

        /// <summary>Permite a la vista mostrar errores/advertencias al usuario.</summary>
        public event Action<string> WarningRaised;

        public DevolucionesViewModel(IContext context, ClientConfiguration clientConfiguration, long sucursalId)
        {
            this.context = context;
            this.clientConfiguration = clientConfiguration;
            this.sucursalId = sucursalId;
        }

        /// <summary>
        /// Reemplaza las devoluciones con las de una orden existente (ninguna si es null).
        /// </summary>
        public void LoadFromOrder(IEnumerable<Devolucion> existing)
        {
            Rows.Clear();
            foreach (var d in existing ?? Enumerable.Empty<Devolucion>())
                Rows.Add(d);
        }

        /// <summary>Devuelve sólo las filas con artículo real (TIPO == "D").</summary>
        public IList<Devolucion> GetDevolucionesParaOrden()
        {
            return Rows.Where(d => d.TIPO == "D").ToList();
        }

        /// <summary>
        /// Agrega una línea con el artículo devuelto. Se agrega ya completa: dos devoluciones
        /// vacías son iguales (Devolucion.Equals), y la grilla no sigue a una que cambia después.
        /// </summary>
        public void AddDevolucion(Material material)
        {
            if (material == null)
                return;

            var det = HelperDevolucion.CreateDevolucion(material, new Devolucion(), RepUbicacionPorSucursal.GetAllUbicacionStockInSucursal(sucursalId, context));
            Rows.Add(det);
            Recalculate(det, "cant");
        }

        /// <summary>Recalcula cuando cambia la cantidad, el precio o el % de descuento.</summary>
        public void OnQuantityChanged(Devolucion det)
        {
            Recalculate(det, "cant");
        }

        /// <summary>Recalcula cuando se ingresa el descuento en importe.</summary>
        public void OnDiscountAmountChanged(Devolucion det)
        {
            Recalculate(det, "desc");
        }

        /// <summary>Quita la devolución y su cobro de la orden.</summary>
        public void RemoveRow(Devolucion det)
        {
            Rows.Remove(det);
            if (det.cobro != null)
                Orden?.Cobros.Remove(det.cobro);
            UpdateOrden();
        }

        private void Recalculate(Devolucion det, string action)
        {
            if (det.TIPO == "D")
                HelperDevolucion.RecalcularPercepcion(det, action);
            UpdateOrden();
        }

        private void UpdateOrden()
        {
            if (Orden != null)
            {
                Orden.Devoluciones = GetDevolucionesParaOrden();
                try
                {
                    HelperDevolucion.ActualizarCobrosDeDevolucion(Orden, sucursalId, context);
                }
                catch (Exception ex)
                {
                    WarningRaised?.Invoke(ex.Message);
                }
            }
            DevolucionesChanged?.Invoke();
        }
    }
}

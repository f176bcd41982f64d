/*
 * A form that renders a given OrdenVenta order.
 */
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Windows.Interfaces
{
    public interface IOrderForm
    {
        void RenderOrder(OrdenVenta order);
    }
}

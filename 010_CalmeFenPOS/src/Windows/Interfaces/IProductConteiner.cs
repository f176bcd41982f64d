/*
 * Receives a Material from a picker, either as a product or as a devolucion.
 */
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Windows.Interfaces
{
    public interface IProductConteiner
    {
        void AddProduct(Material m);
        void AddDevolucion(Material m);
    }
}

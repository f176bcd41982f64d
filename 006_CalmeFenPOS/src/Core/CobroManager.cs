/*
 * Holds the payment-method label for returns, which ticket withdrawals skip.
 */
namespace CalmeFen.POS.Core
{
    public class CobroManager
    {
    
        public static readonly string K_DEVOLUCION = "Devolución";
    }
}

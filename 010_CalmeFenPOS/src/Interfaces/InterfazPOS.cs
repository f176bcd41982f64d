/*
 * Logs a Ticket within an IContext and returns an InterfazResponse; safeMethod and persist default
 * to true.
 */
using DriversPOSCommon;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Interfaces
{
    public interface InterfazPOS
    {
        InterfazResponse logTicket(Ticket ticket, IContext context, bool safeMethod = true, bool persist = true);
    }
}

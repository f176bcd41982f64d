/*
 * A titled amount; Ticket sums these into totalPercepctions.
 */
namespace DriversPOSCommon
{
    public class TicketPerception
    {
        public decimal amount { get; set; }

        public string title { get; set; }
    }
}

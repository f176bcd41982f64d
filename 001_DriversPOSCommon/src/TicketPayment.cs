/*
 * A single payment: concept text and code, an amount, and a count of dues.
 */
namespace DriversPOSCommon
{
    public class TicketPayment
    {
        public string concept { get; set; }

        public decimal amount { get; set; }

        public string conceptCode { get; set; }

        public int dues { get; set; }
    }
}

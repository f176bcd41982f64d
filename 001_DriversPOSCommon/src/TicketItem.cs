/*
 * Line item whose total includes VAT at the rate alicIVA, given as a percent. The subtotal values
 * back that rate out of total or totalWithoutDiscount.
 */
namespace DriversPOSCommon
{
    public class TicketItem
    {
        public decimal quantity;
        public string title;
        public decimal impuestoInterno;

        public decimal alicIVA { get; set; }

        public decimal total { get; set; }

        public decimal subtotal
        {
            get
            {
                // For a total of 121 at 21%, this is 121 / 1.21 = 100.
                return this.total / (1M + this.alicIVA / 100M);
            }
        }

        public decimal subtotalWithoutDiscount
        {
            get
            {
                // If the pre-discount total is below the charged total, for example when it was
                // left at 0, the discounted subtotal is used.
                if (this.total > this.totalWithoutDiscount)
                    return this.subtotal;
                return this.totalWithoutDiscount / (1M + this.alicIVA / 100M);
            }
        }

        public decimal totalWithoutDiscount { get; set; }

        public decimal totalDiscount
        {
            get
            {
                return this.totalWithoutDiscount - this.total;
            }
        }

        public string sku;
    }
}

namespace CalmeFen.POS.Windows
{
    /// <summary>
    /// One row of the sales-by-article grid in SaldoDeCaja: the quantity sold today of one SKU.
    /// </summary>
    public class VentasPorArticulo
    {
        public string SKU { get; set; }
        public string Title { get; set; }
        public decimal Quantity { get; set; }
    }
}

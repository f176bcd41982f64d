/*
 * Describes a sale or credit note passed to a driver: customer, items, perceptions, payments and
 * document data. Net, VAT and total are not stored; they are recomputed from the item and
 * perception lists on each read, and a null list counts as zero.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;

namespace DriversPOSCommon
{
    public class Ticket
    {
        public string customerName { get; set; }

        public long? customerDocumentNumber { get; set; }

        /// <summary>
        /// Emitir sets this to null when there is no document number.
        /// </summary>
        public EnumTipoDocumento? customerDocumentType { get; set; }

        public EnumCondicionIVA customerTipoResponsabilidadIVA { get; set; }

        public string reporte { get; set; }

        public string customerAddress { get; set; }

        public string IP { get; set; }

        public bool facturaManual { get; set; }

        public bool ventaAnulada { get; set; }

        public bool esSeña { get; set; }

        public DateTime fechaDesde { get; set; }

        public DateTime fechaHasta { get; set; }

        public string observaciones { get; set; }

        public decimal total {
            get
            {
                // Item totals 121 and 50, perceptions 3 and internal taxes 2 give 176. The
                // perceptions sit inside the null check, so when items is null they are skipped
                // and only impuestosInternos is returned.
                return (this.items == null ? 0M : this.items.Sum(c => (decimal)YUtils.IsNull(c.total, 0M)) + this.totalPercepctions) + impuestosInternos;
            }
        }

        public decimal totalPercepctions
        {
            get
            {
                if (this.perceptions != null)
                    return this.perceptions.Sum(p => p.amount);
                return 0M;
            }
        }

        /// <summary>
        /// May be null for the derived sums, but TicketValidator rejects a null or empty list.
        /// </summary>
        public List<TicketItem> items;
        public List<TicketPerception> perceptions;
        public DateTime date { get; set; }

        public int? pointOfSaleNumber { get; set; }

        public int? number { get; set; }

        public int port;

        public bool cancelled { get; set; }

        public string companyName;

        public string sellerCode { get; set; }

        public string sellerName { get; set; }

        public decimal neto
        {
            get
            {
                // Sums each item's pre-VAT subtotal. An item totalling 121 at 21% adds 100.
                if (this.items != null)
                    return this.items.Sum(i => i.subtotal);
                return 0M;
            }
        }

        public decimal IVA
        {
            get
            {
                // VAT is computed from each item's subtotal and rate. For that same item, 100 * 21
                // / 100 gives 21.
                if (this.items != null)
                    return this.items.Sum(i => i.subtotal * i.alicIVA / 100M);
                return 0M;
            }
        }

        public EnumTipoFactura tipoFactura;

        public decimal impuestosInternos { get; set; }

        public int? ncNumber;

        public List<TicketPayment> payments { get; set; }

        public string comprobanteAsociado { get; set; }

        public string localFolder { get; set; }
    }
}

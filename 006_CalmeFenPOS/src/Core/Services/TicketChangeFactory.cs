/*
 * Builds change tickets (tipoFactura VUELTO) from a ticket's items. Each item's title and quantity
 * are copied with total and VAT rate set to zero, and the source's port and IP are carried over.
 * One method makes a single-item ticket per item, the other puts every item in one ticket.
 */
using DriversPOSCommon;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Core.Services
{
    public static class TicketChangeFactory
    {
        /// <summary>
        /// One ticket per source item. For example, a ticket with 3 items yields a list of 3
        /// tickets with one line each, and an empty source yields an empty list.
        /// </summary>
        public static List<Ticket> CrearTicketDeCambioPorItem(Ticket ticket)
        {
            List<Ticket> tickets = new List<Ticket>();

            for (int i = 0; i < ticket.items.Count(); i++)
            {
                Ticket tempTicket = new Ticket();
                tempTicket.tipoFactura = EnumTipoFactura.VUELTO;
                tempTicket.port = ticket.port;
                tempTicket.IP = ticket.IP;
                tempTicket.items = new List<DriversPOSCommon.TicketItem>();

                TicketItem tempTicketItem = new TicketItem();
                // Zero VAT and total, so the change ticket lists goods without amounts.
                tempTicketItem.alicIVA = 0;
                tempTicketItem.total = 0;

                tempTicketItem.quantity = ticket.items[i].quantity;
                tempTicketItem.title = ticket.items[i].title;
                tempTicket.items.Add(tempTicketItem);

                tickets.Add(tempTicket);
            }

            return tickets;
        }

        /// <summary>
        /// Same line copying as above, but all items go in one ticket. For example, 3 source items
        /// give one ticket with 3 zero-amount lines.
        /// </summary>
        public static Ticket CrearTicketDeCambio(Ticket ticket)
        {
            Ticket tempTicket = new Ticket();
            tempTicket.tipoFactura = EnumTipoFactura.VUELTO;
            tempTicket.port = ticket.port;
            tempTicket.IP = ticket.IP;
            tempTicket.items = new List<DriversPOSCommon.TicketItem>();

            for (int i = 0; i < ticket.items.Count(); i++)
            {
                TicketItem tempTicketItem = new TicketItem();
                tempTicketItem.alicIVA = 0;
                tempTicketItem.total = 0;

                tempTicketItem.quantity = ticket.items[i].quantity;
                tempTicketItem.title = ticket.items[i].title;
                tempTicket.items.Add(tempTicketItem);
            }

            return tempTicket;
        }
    }
}

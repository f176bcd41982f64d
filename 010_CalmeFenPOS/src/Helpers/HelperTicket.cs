/*
 * Builds fiscal printer tickets for sales, returns and credit notes by forwarding to
 * HelperTicketBuilder. Most methods add the shared context from General.GetContext() and
 * General.clientConfiguration, so callers pass only the order and the printer details. The return
 * ticket for cancellation adds only the context.
 */
using DriversPOSCommon;
using System.Windows;
using CalmeFen.Interfaces;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Helpers
{
    public class HelperTicket
    {
        public static Ticket CreateTicketFromOV(OrdenVenta ov, int puerto, string tipoResponsabilidadIVA, EnumTipoDocumento? tipoDocumento, string ip)
        {
            return HelperTicketBuilder.CreateTicketFromOV(ov, puerto, tipoResponsabilidadIVA, tipoDocumento, ip, General.GetContext(), General.clientConfiguration);
        }
        public static Ticket CreateTicketDevolucionesFromOVParaAnulacion(OrdenVenta ov, int puerto, string ip, CondicionDeIVAModel con, TipoDeDocumentoModel tD)
        {
            return HelperTicketBuilder.CreateTicketDevolucionesFromOVParaAnulacion(ov, puerto, ip, con, tD, General.GetContext());
        }

        internal static Ticket CrearTicketDevolucion(OrdenVenta orden)
        {
            // Uses the builder's sale-return ticket, with the shared context and configuration.
            return HelperTicketBuilder.CrearTicketDevolucionParaVenta(orden, General.GetContext(), General.clientConfiguration);
        }

        public static EnumCondicionIVA GetCondicionIVAFromString(string condicion)
        {
            return HelperTicketBuilder.GetCondicionIVAFromString(condicion);
        }

        public static Ticket CreateNCTicketFromOrder(OrdenVenta orden)
        {
            return HelperTicketBuilder.CreateNCTicketFromOrder(orden, General.GetContext(), General.clientConfiguration);
        }

        /// <summary>
        /// This variant takes the invoice type, document type, VAT condition and printer address
        /// from the caller and passes no context or configuration, so it works without the shared
        /// state.
        /// </summary>
        public static Ticket CreateNCTicketFromOrderContextLess(OrdenVenta orden, EnumTipoFactura tipoFacturaNC, EnumTipoDocumento tipoDocumento, EnumCondicionIVA condicionIVA, string IP, int port)
        {
            return HelperTicketBuilder.CreateNCTicketFromOrderContextLess(orden, tipoFacturaNC, tipoDocumento, condicionIVA, IP, port);
        }

    }
}

/*
 * Checks a ticket against fixed rules in order and throws TicketValidation at the first one
 * broken. It returns nothing on success. Both Factura_A and NC_A require a CUIT document type and
 * a document number. Any ticket with type CUIT and a number must also pass the check digit test.
 */
namespace DriversPOSCommon
{
    public class TicketValidator
    {
        public static void Validate(Ticket ticket)
        {
            if (ticket.items == null)
                throw new TicketValidation("El ticket no tiene ítems (null)");
            if (ticket.items.Count == 0)
                throw new TicketValidation("El ticket no tiene ítems (cantidad 0 de ítems)");

            // Only a quantity of exactly zero is rejected; negative quantities pass.
            foreach (var item in ticket.items)
                if (item.quantity == 0)
                    throw new TicketValidation("Un ítem del ticket tiene cantidad 0");

            // A null payments list is accepted; only more than ten entries is rejected.
            if (ticket.payments != null && ticket.payments.Count > 10)
                throw new TicketValidation("El ticket tiene demasiados medios de pago");

            // A missing document type is replaced by the enum's zero value before the comparison.
            if (ticket.tipoFactura == CalmeFen.Interfaces.EnumTipoFactura.Factura_A && (ticket.customerDocumentType ?? 0) != CalmeFen.Interfaces.EnumTipoDocumento.CUIT)
                throw new TicketValidation("Para ticket factura A el cliente tiene que tener tipo de documento CUIT");
            // - Validaciones para nc - //
            if (ticket.tipoFactura == CalmeFen.Interfaces.EnumTipoFactura.NC_A && (ticket.customerDocumentType ?? 0) != CalmeFen.Interfaces.EnumTipoDocumento.CUIT)
                throw new TicketValidation("Para NC A el cliente tiene que tener tipo de documento CUIT");
            // - Validaciones para comunes - // 
            if (ticket.tipoFactura == CalmeFen.Interfaces.EnumTipoFactura.Factura_A && ticket.customerDocumentNumber == null)
                throw new TicketValidation("Para ticket factura A el cliente tiene que cargarse un CUIT");
            // Checked after the type rule, so an NC_A with the wrong type fails on the type
            // message first.
            if (ticket.tipoFactura == CalmeFen.Interfaces.EnumTipoFactura.NC_A && ticket.customerDocumentNumber == null)
                throw new TicketValidation("Para NC A el cliente tiene que cargarse un CUIT");

            // This runs for every invoice type, not only A documents.
            if (ticket.customerDocumentType == CalmeFen.Interfaces.EnumTipoDocumento.CUIT && ticket.customerDocumentNumber != null)
            {
                // The number is formatted from a long, so leading zeros are lost and it must still
                // have 11 digits to be valid.
                CUIT cUITNumero = new CUIT(ticket.customerDocumentNumber.Value.ToString());
                if (!cUITNumero.EsValido)
                    throw new TicketValidation("El tipo de documento es CUIT, hay un documento cargado pero no es un CUIT válido");
            }
        }      
    }
}

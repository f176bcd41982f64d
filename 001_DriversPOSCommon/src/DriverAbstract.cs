/*
 * Base class for fiscal printer drivers. Emitir normalises the ticket, validates it and only then
 * hands it to the subclass's EmitirTicket. InformMsg sends each message both to the Progress event
 * and to the IProgress given to the constructor, with the percent always 0.
 */
using System;
using CalmeFen.Interfaces;

namespace DriversPOSCommon
{
    public abstract class DriverAbstract
    {
        IProgress _progress;

        public event DriverAbstract.ProgressEventHandler Progress;

        public abstract void ValidateComponent();

        public int? Emitir(Ticket ticket)
        {
            // A document type without a number is cleared, so later code sees either both values
            // or no type.
            if (!ticket.customerDocumentNumber.HasValue)
                ticket.customerDocumentType = new CalmeFen.Interfaces.EnumTipoDocumento?();
            // Throws TicketValidation on the first broken rule, so an invalid ticket never reaches
            // EmitirTicket.
            TicketValidator.Validate(ticket);
            return EmitirTicket(ticket);
        }

        public abstract int? Print(Ticket ticket, string argModel = null);

        public abstract void CierreZ(Ticket ticket);

        public abstract void CierreX(Ticket ticket);

        public abstract DriverResponse ReporteElectronico(Ticket ticket);

        public abstract int? EmitirTicket(Ticket ticket);

        public abstract int? EmitirNC(Ticket ticket);

        public abstract int? EmitirCambio(Ticket ticket);

        public abstract string Estado(Ticket ticket);

        public delegate void ProgressEventHandler(string m);

        public DriverAbstract(IProgress progress)
        {
            _progress = progress;
        }

        protected void InformMsg(string m)
        {
            if (this.Progress != null)
                this.Progress(m);
            // The IProgress may be null; in that case only event subscribers receive the message.
            if (_progress != null)
                _progress.InformProgress(m, 0);
        }
    }
}

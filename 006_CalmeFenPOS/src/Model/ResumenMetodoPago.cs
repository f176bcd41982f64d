/*
 * Per-payment-method cash summary that compares the system balance with the counted amount.
 */
using System;

namespace CalmeFen.POS.Model
{
    public class ResumenMetodoPago
    {
        public String MetodoDePago { get; set; }
        public Decimal SaldoInicial { get; set; }
        public Decimal Ingresos { get; set; }
        public Decimal Egresos { get; set; }
        public Decimal Retiros { get; set; }
        public Decimal ImporteArqueo { get; set; }


        /// <summary>
        /// Adds all four amounts with no subtraction, so any deduction must already be in the
        /// stored value. For example, 100 + 50 + 0 + 0 gives 150, and a count of 145 gives a
        /// difference of -5.
        /// </summary>
        public Decimal SaldoActual => SaldoInicial + Ingresos + Egresos + Retiros;

        public Decimal DiferenciaArqueoSistema => ImporteArqueo - SaldoActual;

    }
}

/*
 * A tax rate paired with an Impuesto name, plus a shared static array holding two Impuesto codes.
 */
using System;

namespace CalmeFen.POS.Model
{
    public class Percepcion
    {
        public Decimal Alicuota { get; set; }
        public String Impuesto { get; set; }
        public static String[] impuestos = { "CABA", "BA"};
    }
}

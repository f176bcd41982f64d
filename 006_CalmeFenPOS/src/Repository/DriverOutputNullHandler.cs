/*
 * Stops the chain with an exception when the output is null, empty or only "\r\n", since no print
 * confirmation can be read from it. Any other output passes on.
 */
using DriversPOSCommon;
using System;

namespace CalmeFen.POS.Repository
{
    public class DriverOutputNullHandler : DriverOutputHandler
    {
        public DriverOutputNullHandler(DriverOutputHandler next, IProgress progress) : base(next, progress)
        {
        }

        protected override DriverResponse DoHandle(string output)
        {
            if (string.IsNullOrEmpty(output) || output == "\r\n")
            {
                throw new Exception("El driver no devolvió ninguna respuesta. No se pudo confirmar la impresión.");
            }

            return null;
        }
    }
}

/*
 * Ends the driver output chain. It reports the raw output as progress and always throws, turning
 * two known printer error texts into clearer messages and otherwise using the output itself as the
 * exception message.
 */
using DriversPOSCommon;
using System;
using System.Web;

namespace CalmeFen.POS.Repository
{
    public class DriverOutputErrorHandler : DriverOutputHandler
    {
        public DriverOutputErrorHandler(DriverOutputHandler next, IProgress progress) : base(next, progress)
        {
        }

        protected override DriverResponse DoHandle(string output)
        {
            Progress.InformProgress(output, 100);
            if (output.Contains("ERROR:Error al cerrar ticket Desbordamiento de Totales"))
            {
                throw new Exception("Los importes en el ticket son mayores a los soportados por la impresora fiscal.");
            }
            else if (output.Contains("ERROR:Error de apertura"))
            {
                throw new Exception("La impresora no esta correctamente conectada. Verifique.");
            }
            throw new Exception(output);
        }
    }
}

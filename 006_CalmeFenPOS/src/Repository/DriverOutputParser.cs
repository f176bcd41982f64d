/*
 * Turns raw driver output into a DriverResponse by running it through the handler chain. Before
 * rethrowing any failure, it logs the error message together with the raw output.
 */
using DriversPOSCommon;
using System;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Repository
{
    public class DriverOutputParser
    {
        private IProgress progress;

        public DriverOutputParser(IProgress progress)
        {
            this.progress = progress;
        }

        public DriverResponse Process(string output)
        {
            try
            {
                return DoProcess(output);
            }
            catch (Exception ex)
            {
                PosLogEntry.WriteToLog($"[DoParseDriverOutput] Error:{ex.Message} Output: {output}");

                throw ex;
            }
        }

        private DriverResponse DoProcess(string output)
        {
            // Builds a new chain for each call, in this order: empty check, plain integer, JSON,
            // multi-line number, then the error handler that throws for whatever the others did
            // not recognize.
            DriverOutputParserHelper handler = new DriverOutputParserHelper(new DriverOutputNullHandler(new DriverOutputTicketNumberHandler(new DriverOutputJsonHandler(new DriverOutputHasar2GNumberHandler(new DriverOutputErrorHandler(null, this.progress), this.progress), this.progress), this.progress), this.progress));
            return handler.Handle(output);
        }
    }
}

/*
 * Holds the head of a handler chain and forwards output to it, returning its response unchanged.
 */
using DriversPOSCommon;

namespace CalmeFen.POS.Repository
{
    public class DriverOutputParserHelper
    {
        private DriverOutputHandler handler;

        public DriverOutputParserHelper(DriverOutputHandler handler)
        {
            this.handler = handler;
        }

        public DriverResponse Handle(string output)
        {
            return handler.Handle(output);
        }
    }
}

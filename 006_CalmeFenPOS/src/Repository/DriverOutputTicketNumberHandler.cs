/*
 * Accepts output that is a single integer and turns it into a successful response carrying that
 * ticket number.
 */
using DriversPOSCommon;
using System;

namespace CalmeFen.POS.Repository
{
    public class DriverOutputTicketNumberHandler : DriverOutputHandler
    {
        public DriverOutputTicketNumberHandler(DriverOutputHandler next, IProgress progress) : base(next, progress)
        {
        }

        protected override DriverResponse DoHandle(string output)
        {
            // int.TryParse allows surrounding whitespace, so "123\r\n" gives Number 123, while
            // text with any other characters falls through as null.
            if (int.TryParse(output, out int number))
            {
                DriverResponse jObj = new DriverResponse();
                Progress.InformProgress("Ticket impreso", 100);
                jObj.Ok = true;
                jObj.Number = number;
                return jObj;
            }

            return null;
        }
    }
}

/*
 * Tries to read the output as a serialized DriverResponse. Any exception from deserialization
 * becomes null, so the chain moves on to the later handlers.
 */
using DriversPOSCommon;
using System;
using CalmeFen.Libs;

namespace CalmeFen.POS.Repository
{
    public class DriverOutputJsonHandler : DriverOutputHandler
    {
        public DriverOutputJsonHandler(DriverOutputHandler next, IProgress progress) : base(next, progress)
        {
        }

        protected override DriverResponse DoHandle(string output)
        {
            try
            {
                return JSonUtils.DeserializeObject<DriverResponse>(output);
            }
            catch
            {
                return null;
            }
        }
    }
}

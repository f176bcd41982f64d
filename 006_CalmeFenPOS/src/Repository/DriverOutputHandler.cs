/*
 * Base of a chain of handlers over driver output. Each handler returns a response, returns null to
 * pass the same text to the next handler, or throws to stop the chain.
 */
using DriversPOSCommon;
using System;

namespace CalmeFen.POS.Repository
{
    public abstract class DriverOutputHandler
    {
        private DriverOutputHandler next;

        public DriverOutputHandler(DriverOutputHandler next, IProgress progress)
        {
            this.next = next;
            this.Progress = progress;
        }

        protected IProgress Progress { get; private set; }

        public DriverResponse Handle(string output)
        {
            DriverResponse response = DoHandle(output);
            if (response != null)
            {
                return response;
            }
            if (next != null)
            {
                return next.Handle(output);
            }
            // Reached only when every handler in the chain returned null.
            return null;
        }

        // can return null 
        protected abstract DriverResponse DoHandle(string output);
    }
}

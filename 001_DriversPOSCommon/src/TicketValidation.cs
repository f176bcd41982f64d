/*
 * Custom exception type that adds no members of its own. Its four constructors pass a message, an
 * inner exception or serialization data straight to the Exception base.
 */
using System;
using System.Runtime.Serialization;

namespace DriversPOSCommon
{
    [Serializable]
    public class TicketValidation : Exception
    {
        public TicketValidation()
        {
        }

        public TicketValidation(string message)
            : base(message)
        {
        }

        public TicketValidation(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        protected TicketValidation(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}

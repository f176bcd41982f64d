/*
 * Base exception for the program: it carries either its own message or a wrapped exception whose
 * Message it reports instead. Alongside it are small exceptions that pass a message straight to
 * Exception, one for a missing state transition that builds its text from the states and
 * transition ids, and one for an invalid schema id with no message.
 */
using System;

namespace CalmeFen.Interfaces.Exceptions
{
    public class CommonException : Exception
    {
        /// <summary>
        /// The wrapped exception goes to mEx, not to the base constructor, so InnerException stays
        /// null and only Message reflects it.
        /// </summary>
        public CommonException(Exception ex)
        {
            mEx = ex;
        }

        public CommonException()
        {
        }

        public CommonException(string message) : base(message)
        {
        }

        Exception mEx = null;

        public override string Message {
            get {
                if(mEx == null)
                {
                    return base.Message;
                }
                else
                    return mEx.Message;
            }
        }

    }

    public class UnknownEntityException : Exception
    {
        public UnknownEntityException(String msg) : base(msg)
        {
        }
    }
    public class UnathorizedException : Exception
    {
        public UnathorizedException(String msg) : base(msg)
        {
        }
    }
    public class InstanceNotFoundException : Exception
    {
        public InstanceNotFoundException(String msg) : base(msg)
        {
        }
    }
    public class EventoSinInstanciaException : Exception
    {
        public EventoSinInstanciaException(String msg) : base(msg)
        {
        }
    }
    public class NoTransitionException : Exception
    {
        public string stateActual { get; set; }
        public string stateTo { get; set; }
        int m_transitionId;
        int[] m_posiblesTransitions;

        public NoTransitionException(string stateActual, string stateTo, int transitionId, int[] posiblesTransitionsId)
        {
            this.stateActual = stateActual;
            this.stateTo = stateTo;
            m_transitionId = transitionId;
            m_posiblesTransitions = posiblesTransitionsId;
        }

        public override string Message {
            get {
                // For example, states "A" to "B", id 3 and candidates {1,2} give "No transition to
                // state B (Actual: A, transitionId: 3, posiblesTransitions: 1,2".
                return "No transition to state " + stateTo + " (Actual: " + stateActual + ", transitionId: " + m_transitionId + ", posiblesTransitions: " + String.Join(",", m_posiblesTransitions);
            }
        }
    }

    public class InvalidSchemaIdException : Exception
    {
        public InvalidSchemaIdException()
        {
        }
    }
}

/*
 * Carries two dates; Message is the default Exception text, a line break, "Original: " with the
 * first date and "Actual: " with the second, both as short dates in the current culture.
 */
using System;
using CalmeFen.Interfaces.Exceptions;
namespace CalmeFen.Utils.Excepciones
{
    public class ObjetoModificadoException : CommonException
    {
        DateTime m_fecOriginal;
        DateTime m_fecActual;
        public override string Message
        {
            get
            {
                return base.Message + "\r\nOriginal: " + m_fecOriginal.ToShortDateString() + "Actual: " + m_fecActual.ToShortDateString();
            }
        }
        public ObjetoModificadoException(DateTime fecOriginal, DateTime fecActual)
        {
            m_fecOriginal = fecOriginal;
            m_fecActual = fecActual;
        }
    }
}

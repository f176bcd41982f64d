/*
 * Exception whose Message is exactly the given text, because the override returns the stored
 * string and ignores the base message.
 */
using CalmeFen.Interfaces.Exceptions;
namespace CalmeFen.Utils.Excepciones
{
    public class NombreObjetoDBInvalidoException : CommonException
    {
        string m_strMessage;
        public override string Message
        {
            get
            {
                return m_strMessage;
            }
        }
        public NombreObjetoDBInvalidoException(string strMensaje)
        {
            m_strMessage = strMensaje;
        }
    }
}

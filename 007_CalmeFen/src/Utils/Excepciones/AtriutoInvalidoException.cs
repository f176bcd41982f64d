/*
 * Exception whose Message is exactly the text passed in, because the override bypasses
 * CommonException's own message logic.
 */
using CalmeFen.Interfaces.Exceptions;
namespace CalmeFen.Utils.Excepciones
{
    public class AtriutoInvalidoException : CommonException
    {
        string m_strMessage;
        public override string Message
        {
            get
            {
                return m_strMessage;
            }
        }
        public AtriutoInvalidoException(string strMensaje)
        {
            m_strMessage = strMensaje;
        }
    }
}

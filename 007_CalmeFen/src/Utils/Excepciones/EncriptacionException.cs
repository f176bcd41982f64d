/*
 * Exception whose Message is exactly the given text; the override returns the stored string and
 * bypasses CommonException's own message handling.
 */
using CalmeFen.Interfaces.Exceptions;


namespace CalmeFen.Utils.Excepciones
{
    /// <summary>
    /// Error de encriptacion/desencriptacipon de mensajes
    /// </summary>
    public class EncriptacionException : CommonException
    {
        string m_strMessage;
        public override string Message
        {
            get
            {
                return m_strMessage;
            }
        }
        public EncriptacionException(string strMensaje)
        {
            m_strMessage = strMensaje;
        }
    }
}

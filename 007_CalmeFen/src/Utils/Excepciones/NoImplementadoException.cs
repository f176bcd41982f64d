/*
 * Message is the default Exception text, then "  --  Método: " and the method name given to the
 * constructor.
 */
using CalmeFen.Interfaces.Exceptions;
namespace CalmeFen.Utils.Excepciones
{
    public class NoImplementadoException : CommonException
    {
        string m_strMetodo;
        public override string Message
        {
            get
            {
                return base.Message + "  --  Método: " + m_strMetodo;
            }
        }

        public NoImplementadoException(string strMetodo)
        {
            m_strMetodo = strMetodo;
        }
    }
}

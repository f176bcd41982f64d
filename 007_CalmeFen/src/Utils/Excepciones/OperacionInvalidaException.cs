using CalmeFen.Interfaces.Exceptions;
namespace CalmeFen.Utils.Excepciones
{
    /// <summary>
    /// Operación inválida
    /// </summary>
    public class OperacionInvalidaException : CommonException
    {
        /// <summary>
        /// StringOperacion
        /// </summary>
        private string m_strOperacion;

        /// <summary>
        /// El mensaje
        /// </summary>
        public string Mensaje
        {
            get
            {
                return m_strOperacion;
            }
        }

        /// <summary>
        /// Mensaje
        /// </summary>
        public override string Message
        {
            get
            {
                return base.Message + " Operación: " + m_strOperacion;
            }
        }

        /// <summary>
        /// Obtiene la operación
        /// </summary>
        public string Operacion
        {
            get
            {
                return m_strOperacion;
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="strOperacion"></param>
        public OperacionInvalidaException(string strOperacion)
        {
            m_strOperacion = strOperacion;
        }
    }
}

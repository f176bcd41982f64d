using CalmeFen.Interfaces.Exceptions;
namespace CalmeFen.Utils.Excepciones
{
    /// <summary>
    /// No se encuentra directorio
    /// </summary>
    public class DirectorioInexistenteException : CommonException
    {
        /// <summary>
        /// Mensaje
        /// </summary>
        public override string Message
        {
            get
            {
                return "Directorio inexistente";
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public DirectorioInexistenteException()
        {
        }
    }
}

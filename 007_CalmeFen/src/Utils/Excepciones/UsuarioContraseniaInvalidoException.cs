using System.Diagnostics;
using CalmeFen.Interfaces.Exceptions;
namespace CalmeFen.Utils.Excepciones
{
    /// <summary>
    /// Excepción si se intenta loggear erroneamente
    /// </summary>
    public class UsuarioContraseniaInvalidoException : CommonException
    {
        /// <summary>
        /// Constructor
        /// </summary>
        [DebuggerNonUserCode]
        public UsuarioContraseniaInvalidoException() : base()
        {
        }
    }    
}

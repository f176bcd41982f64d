/*
 * Parameterless CommonException, so its Message is the default Exception text; the attribute marks
 * the constructor as non-user code for the debugger.
 */
using System.Diagnostics;
using CalmeFen.Interfaces.Exceptions;
namespace CalmeFen.Utils.Excepciones
{
    public class SinAutenticacionException : CommonException
    {
        /// <summary>
        /// Construye la excepción
        /// </summary>
        [DebuggerNonUserCode]
        public SinAutenticacionException()
        {
        }
    }  

}

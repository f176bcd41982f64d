/*
 * Serializable exception derived directly from Exception rather than CommonException, with only a
 * parameterless constructor and the default message.
 */
using System;
using System.Diagnostics;
namespace CalmeFen.Utils.Excepciones
{
    [Serializable]
    public class SinPermisoException : Exception
    {
        /// <summary>
        /// Constructor por defecto
        /// </summary>
        [DebuggerNonUserCode]
        public SinPermisoException()
        {
        }
    }    
}

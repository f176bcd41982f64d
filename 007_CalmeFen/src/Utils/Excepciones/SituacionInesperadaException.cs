/*
 * Serializable exception derived directly from Exception, whose Message is the given text.
 */
using System;
namespace CalmeFen.Utils.Excepciones
{
    [Serializable]
    public class SituacionInesperadaException : Exception
    {
        public SituacionInesperadaException(string strMensaje) : base(strMensaje)
        {
        }
    }    
}

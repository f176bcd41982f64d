/*
 * Wraps another exception; through CommonException, its Message is the wrapped exception's
 * Message.
 */
using System;
using CalmeFen.Interfaces.Exceptions;
namespace CalmeFen.Utils.Excepciones
{
    public class ContraseniaInvalidaException : CommonException
    {
        public ContraseniaInvalidaException(Exception ex) : base(ex)
        {
        }
    }
}

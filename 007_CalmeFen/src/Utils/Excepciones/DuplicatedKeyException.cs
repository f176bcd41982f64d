/*
 * Duplicate-key exception; the parameterless form uses "Clave duplicada" as its Message.
 */
using CalmeFen.Interfaces.Exceptions;



namespace CalmeFen.Utils.Excepciones
{
    public class DuplicatedKeyException : CommonException
    {
        public DuplicatedKeyException() :this("Clave duplicada") 
        {
        }

        public DuplicatedKeyException(string msg) : base(msg)
        {
        }
    }
}

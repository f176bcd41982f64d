/*
 * Mail exception whose Message is always the text given at construction; the two-argument form
 * also passes the cause to CommonException, but Message still returns that text.
 */
using System;
using CalmeFen.Interfaces.Exceptions;

namespace CalmeFen.Interfaces.Excepciones
{
    public class MailException : CommonException
    {
        string m_strMessage;
        public override string Message
        {
            get
            {
                return m_strMessage;
            }
        }
        public MailException(string strMensaje)
        {
            m_strMessage = strMensaje;
        }

        public MailException(Exception inner,string strMensaje) : base(inner)
        {
            m_strMessage = strMensaje;
        }
    }
}

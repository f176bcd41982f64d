/*
 * Validation failure carrying a list of messages. Constructors start the list empty, from one
 * string, or from string or Error sequences. AgregarError and AgregarErrores append to it, and
 * Message joins all entries, each followed by a newline.
 */
using System.Collections.Generic;
using System.Linq;
using CalmeFen.Interfaces;

namespace CalmeFen.Interfaces.Exceptions
{
    public class ValidationException : CommonException
    {
        #region Campos

        List<string> m_oMensajes;
        #endregion


        #region Propiedades

        public List<string> Mensajes
        {
            get { return m_oMensajes; }
        }

        /// <summary>
        /// For messages "a" and "b" this returns "a\nb\n"; an empty list returns an empty string.
        /// </summary>
        public override string Message
        {
            get
            {
                string strAux = null;
                string strMensaje = "";
                foreach (string strValue in m_oMensajes)
                {
                    strAux = strValue;

                    strMensaje += strAux + "\n";

                }

                return strMensaje;
            }
        }
        #endregion


        #region Metodos



        public ValidationException()
        {
            m_oMensajes = new List<string>();
        }

        public ValidationException(string strMensaje)
        {
            m_oMensajes = new List<string>();
            this.AgregarError(strMensaje);
        }

        public void AgregarError(string strMensaje)
        {
            m_oMensajes.Add(strMensaje);
        }
        #endregion

        /// <summary>
        /// Each Error is stored as its ToString text; a null list throws when foreach starts.
        /// </summary>
        public void AgregarErrores(List<Error> errores)
        {
            foreach (Error e in errores)
                AgregarError(e.ToString());
        }

        //Este constructor es para reportar excepciones
        public ValidationException(IEnumerable<string> errors)
        {
            // ToList copies the sequence into a new list, so later changes to the caller's
            // collection are not seen here.
            m_oMensajes = errors.ToList();
        }

        //Este constructor es para reportar excepciones
        public ValidationException(IEnumerable<Error> errors)
        {
            m_oMensajes = errors.Select(e => e.ToString()).ToList();
        }

        public ValidationException(EnumExceptionCode code, string var1 = null, string var2 = null, string var3 = null)
        {
            m_oMensajes = new List<string>();
        }
    }
}

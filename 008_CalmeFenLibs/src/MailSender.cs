/*
 * Builds and sends one email through System.Net.Mail: the constructors and properties fill a
 * single MailMessage, and AdjuntarArchivo adds attachments. Enviar validates the message,
 * configures an SmtpClient and sends. Host, port, credentials and SSL are applied only when set,
 * leaving the client's own defaults otherwise. Enviar disposes the message in its finally block
 * whether or not sending worked, so the message is released after the first call.
 */
using System;
using System.IO;
using System.Net.Mail;
using CalmeFen.Interfaces.Excepciones;

namespace CalmeFen.Libs
{
    public class MailSender
    {
        private MailMessage m_oMailMessage;

        public string Destinatario
        {
            get { return m_oMailMessage.To.ToString(); }
            // Replaces every current recipient; MailAddressCollection.Add also accepts a
            // comma-separated list.
            set { m_oMailMessage.To.Clear();m_oMailMessage.To.Add(value); }
        }
        public string From
        {
            get { return m_oMailMessage.From.ToString(); }
            set { m_oMailMessage.From = new System.Net.Mail.MailAddress(value); }
        }

        public string Sender
        {
            get { if (m_oMailMessage.Sender == null)
                {
                    return null;
                }
                else
                {
                    return m_oMailMessage.Sender.ToString();
                }
            }
            set { m_oMailMessage.Sender =  new System.Net.Mail.MailAddress(value); }
        }

        public string Asunto
        {
            get { return m_oMailMessage.Subject; }
            // Line breaks become spaces so the subject stays on one line; a null value throws
            // here.
            set { m_oMailMessage.Subject = value.Replace("\n"," ").Replace("\r", " "); }
        }
        public string Cuerpo
        {
            get { return m_oMailMessage.Body; }
            set { m_oMailMessage.Body = value; }
        }


        public bool EsHTML
        {
            get { return m_oMailMessage.IsBodyHtml; }
            set { m_oMailMessage.IsBodyHtml = value; }
        }

        public string Copia
        {
            get { return m_oMailMessage.CC.ToString(); }
            // Null clears the copy list without adding anything.
            set { m_oMailMessage.CC.Clear(); if (value != null) {m_oMailMessage.CC.Add(value); } }
        }


        public string Host { get; set; }
        public int? Port { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }

        public bool? EnableSsl { get; set; }



        /// <summary>
        /// Starts with an empty message whose body is treated as HTML.
        /// </summary>
        public MailSender()
        {
            m_oMailMessage = new MailMessage();
            m_oMailMessage.IsBodyHtml = true;
        }

        /// <summary>
        /// Recipient and From are required: To.Add rejects a null or empty address, and MailAddress
        /// rejects a null From. Empty copy or sender arguments are skipped.
        /// </summary>
        public MailSender(string strDestinatario, string strAsunto, string strCuerpo, string strFrom,string strSender, string strCopia)
        {
            m_oMailMessage = new MailMessage();
            m_oMailMessage.To.Add(strDestinatario);
            m_oMailMessage.Subject = strAsunto;
            m_oMailMessage.Body = strCuerpo;
            m_oMailMessage.IsBodyHtml = true;
            if (!string.IsNullOrEmpty(strCopia))
            {
                m_oMailMessage.CC.Add(strCopia);
            }
            m_oMailMessage.From = new MailAddress(strFrom);
            if (!string.IsNullOrEmpty(strSender))
            {
                m_oMailMessage.Sender = new MailAddress(strSender);
            }
        }

        /// <summary>
        /// Without a stream, fileName is a path opened from disk. With one, the stream is the
        /// content and fileName only names the attachment.
        /// </summary>
        public void AdjuntarArchivo(string fileName, Stream content = null)
        {
            Log.wl("[Mail.AdjuntarArchivo]" + fileName + " (" + (content == null).ToString() + ")", 0, (CalmeFen.Interfaces.IContext)null, false);
            if (content == null)
            {
                m_oMailMessage.Attachments.Add(new Attachment(fileName));
            }
            else
            {
                m_oMailMessage.Attachments.Add(new Attachment(content, fileName));
            }
        }

        public void Enviar()
        {
            try
            {
                ValidarEnvio();
                SmtpClient smtp = new SmtpClient();
                // Each setting overrides the SmtpClient only when set, and a Username sends
                // credentials even if Password is null.
                if (Host != null)
                {
                    smtp.Host = Host;
                }
                if (Port != null)
                {
                    smtp.Port = Port.Value;
                }
                if (Username != null)
                {
                    smtp.Credentials = new System.Net.NetworkCredential(Username, Password);
                }
                if(EnableSsl!=null)
                {
                    smtp.EnableSsl= EnableSsl.Value;
                }
                smtp.Send(m_oMailMessage);

            }
            catch (System.Web.HttpException)
            {
                // An HttpException during sending is reported as a MailException saying the SMTP
                // service is unavailable.
                CalmeFen.Interfaces.Excepciones.MailException oEx = new CalmeFen.Interfaces.Excepciones.MailException("No pudo enviarse el mail correspondiente (servicio SMTP no disponible).");
                throw oEx;

            }

            catch (MailException ex)
            {
                // Appends the first recipient, if any, to the message; the class of the exception caught
                // here depends on the imported MailException type.
                throw new MailException(ex.Message + (m_oMailMessage.To.Count > 0 ? " To [0]: " + m_oMailMessage.To[0].Address + "<" + m_oMailMessage.To[0].DisplayName + ">" : ""));
            }
            finally
            {
                m_oMailMessage.Dispose();
            }

        }

        /// <summary>
        /// Checks recipient, subject and body in that order and throws a MailException for the
        /// first missing one. Enviar runs it before any SMTP work.
        /// </summary>
        public void ValidarEnvio()
        {
            MailException oEx=null;
            if (m_oMailMessage.To == null | m_oMailMessage.To.Count == 0)
            {
                oEx= new MailException("No pudo enviarse el mail, no tiene el destinatario definido.");
                throw  oEx;
            }
            if(m_oMailMessage.Subject == null | string.IsNullOrEmpty(m_oMailMessage.Subject))
            {
                oEx = new MailException("No pudo enviarse el mail, no tiene el asunto definido.");
                throw oEx;
            }
            if (m_oMailMessage.Body == null | string.IsNullOrEmpty(m_oMailMessage.Body))
            {
                oEx= new MailException("No pudo enviarse el mail, no tiene el cuerpo definido.");
                throw oEx;

            }

        }


    }
}

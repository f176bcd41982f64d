/*
 * Builds a single MailMessage through properties or a constructor and sends it over SMTP. The To
 * and CC setters split comma-separated text, Asunto flattens line breaks, and AdjuntarArchivo adds
 * files or streams. Enviar runs ValidarEnvio first. It then takes each SMTP setting from its
 * property or, when that is null, from appSettings, and disposes the message in a finally block
 * whether or not sending succeeded. FlattenSmtpException is a standalone static helper that turns
 * an exception chain into log text.
 */
using System;
using System.Net.Mail;
using System.Text;
using System.Configuration;
using CalmeFen.Interfaces.Excepciones;
using System.IO;
using System.Net.Sockets;
using System.Security.Authentication;

namespace CalmeFen.Libs
{
    public class MailSender
    {
        /// <summary>
        /// The message that every property reads and writes; it is created by both constructors and
        /// disposed at the end of Enviar.
        /// </summary>
        private MailMessage m_oMailMessage;

        /// <summary>
        /// Gets or sets the destinatario.
        /// Se pueden especificar múltiples emails a través de un separador coma ','
        /// </summary>
        /// <value>The destinatario.</value>
        public string Destinatario
        {
            set
            {
                // Clearing first makes assignment replace the list rather than add to it, so a
                // null or blank value leaves no recipients.
                m_oMailMessage.To.Clear();

                if (string.IsNullOrWhiteSpace(value)) return;

                string[] lstDest = value.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);

                foreach (string strDest in lstDest)
                    m_oMailMessage.To.Add(strDest.Trim());

            }
            // Returns the collection's own text form of all To addresses, not the string that was
            // assigned.
            get { return m_oMailMessage.To.ToString(); }
        }
        public string From
        {
            set { m_oMailMessage.From = new MailAddress(value); }
            get { return m_oMailMessage.From.ToString(); }
        }
        public string Sender
        {
            set { m_oMailMessage.Sender = new MailAddress(value); }
            // Returns null while no sender has been set.
            get { return (m_oMailMessage.Sender == null ? null : m_oMailMessage.Sender.ToString()); }
        }
        public string Asunto
        {
            // A multi-line value becomes one header line, e.g. "A\r\nB" is stored as "A  B", with
            // each break character turned into a space.
            set { m_oMailMessage.Subject = value.Replace("\n", " ").Replace("\r", " "); }
            get { return m_oMailMessage.Subject; }
        }
        public string Cuerpo
        {
            set { m_oMailMessage.Body = value; }
            get { return m_oMailMessage.Body; }
        }
        public bool EsHTML
        {
            set { m_oMailMessage.IsBodyHtml = value; }
            get { return m_oMailMessage.IsBodyHtml; }
        }
        public string Copia
        {
            set
            {
                // Same rules as Destinatario: replaces the CC list, clears it on blank input and
                // splits on commas with trimming.
                m_oMailMessage.CC.Clear();

                if (string.IsNullOrWhiteSpace(value)) return;

                string[] lstDest = value.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);

                foreach (string strDest in lstDest)
                    m_oMailMessage.CC.Add(strDest.Trim());

            }
            get
            {
                return m_oMailMessage.CC.ToString();
            }
        }

        /* Propiedades para SMTP */
        public string Host { get; set; }
        /// <summary>
        /// Nullable so that null means Enviar falls back to the matching appSettings entry.
        /// </summary>
        public int? Port { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }
        public bool? EnableSsl { get; set; }

        public MailSender()
        {
            m_oMailMessage = new MailMessage();
            // Bodies are treated as HTML unless EsHTML is set to false.
            m_oMailMessage.IsBodyHtml = true;
        }

        public MailSender(string strDestinatario, string strAsunto, string strCuerpo, string strFrom, string strSender, string strCopia)
        {
            m_oMailMessage = new MailMessage();
            // From is always required here, while copy and sender are skipped when null or empty.
            m_oMailMessage.To.Add(strDestinatario);
            m_oMailMessage.Subject = strAsunto;
            m_oMailMessage.Body = strCuerpo;
            m_oMailMessage.IsBodyHtml = true;

            if (!string.IsNullOrEmpty(strCopia))
                m_oMailMessage.CC.Add(strCopia);

            m_oMailMessage.From = new MailAddress(strFrom);

            if (!string.IsNullOrEmpty(strSender))
                m_oMailMessage.Sender = new MailAddress(strSender);
        }

        public void AdjuntarArchivo(string fileName, Stream content = null)
        {
            // The logged flag is true when the attachment will be read from the path rather than
            // from a stream.
            Log.wl($"[Mail.AdjuntarArchivo]{fileName} ({content is null})");
            // Without a stream fileName is a path to read, and with a stream it only names the
            // attachment.
            if (content is null)
                m_oMailMessage.Attachments.Add(new Attachment(fileName));
            else
                m_oMailMessage.Attachments.Add(new Attachment(content, fileName));
        }

        /// <summary>
        /// Aplana una cadena de excepciones interna para loggeo detallado.
        /// </summary>
        /// <param name="ex">Excepción raíz.</param>
        /// <returns>Cadena legible con stack y códigos de SMTP / socket / TLS.</returns>
        public static string FlattenSmtpException(Exception ex)
        {
            var sb = new StringBuilder();
            int depth = 0;
            // Walks the InnerException chain from the outermost exception, numbering each level,
            // so an SmtpException wrapping a SocketException yields a [0] block and a [1] block.
            while (ex is not null)
            {
                // HResult is printed as zero-padded eight-digit uppercase hex.
                sb.AppendLine($"[{depth}] {ex.GetType().FullName}: {ex.Message} (HResult=0x{ex.HResult:X8})");

                if (ex is SmtpException smtp)
                    sb.AppendLine($"    SmtpStatusCode: {(int)smtp.StatusCode} ({smtp.StatusCode})");

                if (ex is SmtpFailedRecipientException failed)
                    sb.AppendLine($"    FailedRecipient: {failed.FailedRecipient} / Status: {(int)failed.StatusCode} ({failed.StatusCode})");

                // Adds one line for each recipient that failed inside an aggregate recipient
                // error.
                if (ex is SmtpFailedRecipientsException failedRecs)
                    foreach (SmtpFailedRecipientException one in failedRecs.InnerExceptions)
                        sb.AppendLine($"    RecipientError: {one.FailedRecipient} / {(int)one.StatusCode} ({one.StatusCode}) msg={one.Message}");

                if (ex is SocketException sock)
                    sb.AppendLine($"    SocketError: {sock.SocketErrorCode} ({(int)sock.SocketErrorCode})");

                if (ex is AuthenticationException)
                    sb.AppendLine("    TLS/Authentication error (verificar certificado/cifrado).");

                sb.AppendLine(ex.StackTrace);
                ex = ex.InnerException;
                depth++;
            }
            return sb.ToString();
        }

        public void Enviar()
        {
            try
            {
                ValidarEnvio();

                // Each setting uses its property first and the appSettings key only when the
                // property is null.
                string?       host = Host ?? System.Configuration.ConfigurationManager.AppSettings["SmtpHost"];
                // A missing or unparseable SmtpPort or SmtpEnableSsl gives null, and the client
                // then keeps its own default.
                int?          port = Port ?? (int.TryParse(System.Configuration.ConfigurationManager.AppSettings["SmtpPort"], out var p) ? (int?)p : null);
                string?       user = Username ?? System.Configuration.ConfigurationManager.AppSettings["SmtpUserName"];
                string?       pass = Password ?? System.Configuration.ConfigurationManager.AppSettings["SmtpPassword"];
                bool?         ssl  = EnableSsl  ?? (bool.TryParse(System.Configuration.ConfigurationManager.AppSettings["SmtpEnableSsl"], out var b) ? (bool?)b : null);

                var oMailMessage = new SmtpClient();

                if (host is not null) oMailMessage.Host = host;
                if (port.HasValue) oMailMessage.Port = port.Value;
                // Credentials are set only when a user name exists, and the password may still be
                // null.
                if (user is not null) oMailMessage.Credentials = new System.Net.NetworkCredential(user, pass);
                if (ssl.HasValue) oMailMessage.EnableSsl = ssl.Value;

                oMailMessage.Send(m_oMailMessage);
            }
            catch (MailException ex)
            {
                // Rethrows unchanged when there is no recipient. Otherwise it rethrows with the
                // first recipient's address and display name appended.
                if (this.m_oMailMessage.To.Count == 0)
                    throw;
                throw new MailException(ex.Message + " To [0]: " + this.m_oMailMessage.To[0].Address + "<" + this.m_oMailMessage.To[0].DisplayName + ">");
            }
            finally
            {
                // Runs after success or failure, so the message is disposed once Enviar returns or
                // throws.
                m_oMailMessage.Dispose();
            }
        }
        public void ValidarEnvio()
        {
            // Checks run in the order recipient, subject, body, and the first missing part throws
            // a MailException.
            if (m_oMailMessage.To is null || m_oMailMessage.To.Count == 0)
            {
                throw new MailException("No pudo enviarse el mail, no tiene el destinatario definido.");
            }
            if (m_oMailMessage.Subject is null || string.IsNullOrEmpty(m_oMailMessage.Subject))
            {
                throw new MailException("No pudo enviarse el mail, no tiene el asunto definido.");
            }
            if (m_oMailMessage.Body is null || string.IsNullOrEmpty(m_oMailMessage.Body))
            {
                throw new MailException("No pudo enviarse el mail, no tiene el cuerpo definido.");
            }
        }
    }
}

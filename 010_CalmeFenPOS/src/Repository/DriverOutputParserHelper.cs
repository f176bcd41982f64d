/*
 * Turns the text returned by a fiscal printer driver into a DriverResponse through a chain of
 * handlers. DriverOutputParser builds the chain in this order: null check, plain ticket number,
 * JSON, last-line number, error. Each handler's DoHandle returns a response to stop the chain or
 * null to pass the output to the next handler. The error handler always throws, so output that no
 * earlier handler recognises ends as an exception. Process logs that exception together with the
 * raw output and rethrows it.
 */
using DriversPOSCommon;
using System;
using System.Runtime.Serialization.Json;

namespace CalmeFen.POS.Repository
{
    /// <summary>
    /// Thin wrapper that holds the head of the chain and forwards output to it.
    /// </summary>
    public class DriverOutputParserHelper
    {
        DriverOutputHandler handler;
        public DriverOutputParserHelper(DriverOutputHandler handler)
        {
            this.handler = handler;
        }

        public DriverResponse Handle(String output)
        {
            return handler.Handle(output);
        }
        
    }

    public class DriverOutputJsonHandler : DriverOutputHandler
    {
        public DriverOutputJsonHandler(DriverOutputHandler next, IProgress progress) : base(next, progress)
        {
        }

        /// <summary>
        /// Any deserialization failure is turned into null, so malformed JSON falls through to the
        /// later handlers instead of stopping the chain.
        /// </summary>
        protected override DriverResponse DoHandle(string output)
        {
            try
            {
                return Libs.JSonUtils.DeserializeObject<DriverResponse>(output);
            }
            catch (Exception ex)
            {
                return null;
            }
        }
    }

    public class DriverOutputHasar2GNumberHandler : DriverOutputHandler
    {
        public DriverOutputHasar2GNumberHandler(DriverOutputHandler next, IProgress progress) : base(next, progress)
        {
        }

        protected override DriverResponse DoHandle(string output)
        {
            // Carriage returns are removed and doubled line feeds collapsed before splitting.
            // Output that ends with a newline then has an empty last element, which is why the
            // second-to-last element is read. For example, "OK\r\n123\r\n" becomes ["OK","123",""]
            // and yields 123.
            String[] parts = output.Replace("\r", "").Replace("\n\n", "\n").Split('\n');
            if (parts.Length >= 2)
            {
                String str = parts[parts.Length - 2];
                if (CalmeFen.Libs.StringUtils.IsNumeric(str))
                {
                    DriverResponse response = new DriverResponse();
                    Progress.InformProgress("Ticket impreso", 100);
                    response.Ok = true;
                    response.Number = Int32.Parse(str);
                    return response;
                }
            }
            return null;

        }
    }

    public class DriverOutputErrorHandler : DriverOutputHandler
    {
        public DriverOutputErrorHandler(DriverOutputHandler next, IProgress progress) : base(next, progress)
        {
        }

        /// <summary>
        /// Terminal handler: it reports the raw output as progress and always throws. Two known
        /// driver messages are replaced by user-facing text, and any other output is used as the
        /// exception message. It must stay last in the chain, because no handler after it would
        /// ever run.
        /// </summary>
        protected override DriverResponse DoHandle(string output)
        {
            Progress.InformProgress(output, 100);
            if (output.Contains("ERROR:Error al cerrar ticket Desbordamiento de Totales")) {
                throw new Exception("Los importes en el ticket son mayores a los soportados por la impresora fiscal.");
            }
            if (output.Contains("ERROR:Error de apertura"))
            {
                throw new Exception("La impresora no esta correctamente conectada. Verifique.");
            }
            
            throw new Exception(output);
        }
    }

    public class DriverOutputParser
    {
        IProgress progress;
        public DriverOutputParser(IProgress progress)
        {
            this.progress = progress;
        }

        /// <summary>
        /// Logs the failure with the full driver output before rethrowing, so the caller still
        /// receives the exception.
        /// </summary>
        public DriverResponse Process(String output)
        {
            try
            {
                return DoProcess(output);
            }
            catch (Exception ex)
            {
                CalmeFen.POS.Model.PosLogEntry.WriteToLog(
                    String.Format("[DoParseDriverOutput] Error:{0} Output: {1}",
                        ex.Message, output));
                throw ex;
            }
        }

        /// <summary>
        /// Per the existing comment, successful prints are expected to end with a number. The
        /// handlers that recognise a number run before the error handler, so numeric output never
        /// reaches the throw.
        /// </summary>
        DriverResponse DoProcess(string output)
        {
            // El aplicacion de impresion siempre devuelve un numero cuando termina de imprimir el ticket
            // La impresora 2G devolve un numero solo si se configura para que lo devuelva.
            // Caso contrario se lo imagina buscando en el output si tiene error.
            // Si output es numeric => ultima linea es el numero
            DriverOutputParserHelper helper = new DriverOutputParserHelper(
                                            new DriverOutputNullHandler(
                                                new DriverOutputTicketNumberHandler(
                                                   new DriverOutputJsonHandler(
                                                    new DriverOutputHasar2GNumberHandler(
                                                        new DriverOutputErrorHandler(null, progress),
                                                        progress),
                                                     progress
                                                   ),
                                                   progress
                                                ),
                                              progress
                                          ));
            return helper.Handle(output);
        }
    }

    public class DriverOutputTicketNumberHandler : DriverOutputHandler
    {
        public DriverOutputTicketNumberHandler(DriverOutputHandler next, IProgress progress) : base(next, progress)
        {
        }

        /// <summary>
        /// Succeeds only when the whole output parses as an int. int.TryParse's default style
        /// accepts leading and trailing whitespace, so "42\r\n" also gives 42. Multi-line output
        /// does not parse and is left to the later handlers.
        /// </summary>
        protected override DriverResponse DoHandle(string output)
        {
            if (int.TryParse(output, out int number))
            {
                DriverResponse response = new DriverResponse();
                Progress.InformProgress("Ticket impreso", 100);
                response.Ok = true;
                response.Number = number;
                return response;
            }
            return null;
        }
    }

    public abstract class DriverOutputHandler
    {
        DriverOutputHandler next;
        protected abstract DriverResponse DoHandle(String output);
        
        public DriverOutputHandler(DriverOutputHandler next, IProgress progress)
        {
            this.next = next;
            Progress = progress;
        }

        protected IProgress Progress { get; private set; }

        /// <summary>
        /// Runs this handler first and returns its result if it is non-null. Otherwise it delegates
        /// to the next handler, and it returns null when the chain ends with no match.
        /// </summary>
        public DriverResponse Handle(String output)
        {
            DriverResponse res = DoHandle(output);
            if (res != null) return res;
            
            if (next != null)
                return next.Handle(output);
                
            return null;
        }
    }
}

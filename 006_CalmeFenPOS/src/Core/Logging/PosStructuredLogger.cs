/*
 * Writes structured log entries for POS operations through PosLogEntry. Each static helper builds
 * a property dictionary and returns a StructuredLogContext, whose constructor immediately writes a
 * Started entry. The caller can then add properties, checkpoints or errors; disposal or
 * MarkAsFailed writes one Completed entry with the elapsed time and the success flag. Every entry
 * holds an event tag, a message and the properties as compact JSON, and its numeric level comes
 * from GetLogLevel. Parent and sub operations are linked by a short operation id and a level of 1
 * or 2.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using Newtonsoft.Json;
using CalmeFen.Interfaces;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Core.Logging
{
    /// <summary>
    /// Logger centralizado especializado para la aplicación POS con cobertura completa de operaciones críticas.
    /// Organizado en: ÓRDENES, SINCRONIZACIÓN, IMPRESIÓN, INVENTARIO, PAGOS, API EXTERNA, BASE DE DATOS y OPERACIONES PADRE-HIJO.
    /// </summary>
    public static class PosStructuredLogger
    {
        #region === ÓRDENES ===

        /// <summary>
        /// Log estructurado para creación de órdenes.
        /// </summary>
        public static StructuredLogContext LogOrderCreation(string orderGuid, IContext context = null)
        {
            // The helper calls the constructor itself, so CallerMemberName and CallerFilePath
            // record this helper method and this file, not the code that called LogOrderCreation.
            // The same applies to every helper in this class.
            var properties = new Dictionary<string, object>
            {
                ["orderGuid"] = orderGuid
            };

            return new StructuredLogContext(LogEventType.OrderCreated, "OrderCreation", context, properties);
        }

        /// <summary>
        /// Log estructurado para guardado de órdenes.
        /// </summary>
        public static StructuredLogContext LogOrderSave(string orderGuid, long? orderNumber, decimal total, bool isNew, IContext context = null)
        {
            // A null orderNumber is left out of the JSON because LogMessage ignores null values.
            var properties = new Dictionary<string, object>
            {
                ["orderGuid"] = orderGuid,
                ["orderNumber"] = orderNumber,
                ["total"] = total,
                ["isNew"] = isNew
            };

            return new StructuredLogContext(LogEventType.OrderSaved, "OrderSave", context, properties);
        }


        /// <summary>
        /// Log estructurado para cancelación de órdenes.
        /// </summary>
        public static StructuredLogContext LogOrderCancellation(string orderGuid, long orderNumber, decimal total, bool restoresStock, bool printsNC, IContext context = null)
        {
            // restoresStock and printsNC are only recorded in the log; nothing here acts on them.
            var properties = new Dictionary<string, object>
            {
                ["orderGuid"] = orderGuid,
                ["orderNumber"] = orderNumber,
                ["total"] = total,
                ["restoresStock"] = restoresStock,
                ["printsNC"] = printsNC
            };

            return new StructuredLogContext(LogEventType.OrderCancelled, "OrderCancellation", context, properties);
        }

        #endregion

        #region === SINCRONIZACIÓN ===

        /// <summary>
        /// Log estructurado para inicio de sincronización.
        /// </summary>
        public static StructuredLogContext LogSyncStart(string entityName = "All", IContext context = null)
        {
            var properties = new Dictionary<string, object>
            {
                ["entityName"] = entityName
            };

            // The entity becomes part of the operation name, giving Sync_All with the default.
            return new StructuredLogContext(LogEventType.SyncStarted, $"Sync_{entityName}", context, properties);
        }

        /// <summary>
        /// Log estructurado para sincronización de entidades.
        /// </summary>
        public static StructuredLogContext LogEntitySync(string entityName, int recordsToSync, IContext context = null)
        {
            var properties = new Dictionary<string, object>
            {
                ["entityName"] = entityName,
                ["recordsToSync"] = recordsToSync
            };

            return new StructuredLogContext(LogEventType.SyncEntityStarted, $"EntitySync_{entityName}", context, properties);
        }

        #endregion

        #region === IMPRESIÓN ===

        /// <summary>
        /// Log estructurado para impresión de tickets.
        /// </summary>
        public static StructuredLogContext LogTicketPrint(string ticketType, string orderGuid, int? invoiceNumber, IContext context = null)
        {
            var properties = new Dictionary<string, object>
            {
                ["ticketType"] = ticketType,
                ["orderGuid"] = orderGuid,
                ["invoiceNumber"] = invoiceNumber
            };

            // A null invoiceNumber is omitted from the JSON. The ticket type is part of the name,
            // so each ticket type shows up as its own operation.
            return new StructuredLogContext(LogEventType.PrintTicketStarted, $"PrintTicket_{ticketType}", context, properties);
        }

        #endregion

        #region === INVENTARIO ===

        /// <summary>
        /// Log estructurado para restauración de stock.
        /// </summary>
        public static StructuredLogContext LogStockRestore(long materialId, long warehouseId, decimal quantity, string orderGuid, IContext context = null)
        {
            var properties = new Dictionary<string, object>
            {
                ["materialId"] = materialId,
                ["warehouseId"] = warehouseId,
                ["quantity"] = quantity,
                ["orderGuid"] = orderGuid
            };

            return new StructuredLogContext(LogEventType.StockRestored, "StockRestore", context, properties);
        }

        #endregion

        #region === PAGOS ===

        /// <summary>
        /// Log estructurado para procesamiento de pagos.
        /// </summary>
        public static StructuredLogContext LogPayment(string paymentGuid, string orderGuid, decimal amount, string paymentMethod, IContext context = null)
        {
            var properties = new Dictionary<string, object>
            {
                ["paymentGuid"] = paymentGuid,
                ["orderGuid"] = orderGuid,
                ["amount"] = amount,
                ["paymentMethod"] = paymentMethod
            };

            return new StructuredLogContext(LogEventType.PaymentStarted, "Payment", context, properties);
        }

        #endregion

        #region === API EXTERNA ===

        /// <summary>
        /// Log estructurado para llamadas a APIs externas.
        /// </summary>
        public static StructuredLogContext LogApiCall(string method, string endpoint, Dictionary<string, object> parameters = null, IContext context = null)
        {
            // When given, parameters is nested as a JSON object under the parameters key. It is
            // stored by reference, so changes made to it before a later entry is written show up
            // in that entry.
            var properties = new Dictionary<string, object>
            {
                ["method"] = method,
                ["endpoint"] = endpoint
            };

            if (parameters != null)
            {
                properties["parameters"] = parameters;
            }

            return new StructuredLogContext(LogEventType.ApiCallStarted, $"ApiCall_{method}", context, properties);
        }

        #endregion

        #region === BASE DE DATOS ===

        /// <summary>
        /// Log estructurado para operaciones de base de datos.
        /// </summary>
        public static StructuredLogContext LogDatabaseOperation(string operation, string entityName, object entityKey = null, IContext context = null)
        {
            var properties = new Dictionary<string, object>
            {
                ["operation"] = operation,
                ["entityName"] = entityName,
                ["entityKey"] = entityKey
            };

            // The name joins operation and entity, so operation Insert on entity X gives
            // DB_Insert_X.
            return new StructuredLogContext(LogEventType.DatabaseSaveStarted, $"DB_{operation}_{entityName}", context, properties);
        }

        #endregion

        #region === OPERACIONES PADRE-HIJO ===

        /// <summary>
        /// Inicia una operación padre que agrupará subtareas relacionadas (ej. venta completa).
        /// </summary>
        public static StructuredLogContext StartParentOperation(
            string operationName,
            LogEventType eventType,
            IContext context = null,
            Dictionary<string, object> properties = null)
        {
            // Level 1 with no parent id marks the root of a group; the helpers outside this region
            // leave the level at 0.
            return new StructuredLogContext(
                eventType,
                operationName,
                context,
                properties,
                parentOperationId: null,
                operationLevel: 1);
        }

        /// <summary>
        /// Crea una operación hija vinculada a una operación padre.
        /// </summary>
        public static StructuredLogContext CreateSubOperation(
            StructuredLogContext parentContext,
            string subOperationName,
            LogEventType eventType,
            IContext context = null,
            Dictionary<string, object> properties = null)
        {
            // The parent is required because its OperationId is what links the sub-operation's
            // entries back to it.
            if (parentContext == null)
                throw new ArgumentNullException(nameof(parentContext));

            // Always level 2, even when the parent is itself a sub-operation.
            return new StructuredLogContext(
                eventType,
                subOperationName,
                context,
                properties,
                parentOperationId: parentContext.OperationId,
                operationLevel: 2);
        }

        /// <summary>
        /// Helper para iniciar una operación de venta completa (alto nivel).
        /// </summary>
        public static StructuredLogContext StartOrderOperation(
            string orderGuid,
            long? orderNumber,
            IContext context = null)
        {
            // A null order number gives the name Order_0.
            return StartParentOperation(
                $"Order_{orderNumber ?? 0}",
                LogEventType.OrderCreated,
                context,
                new Dictionary<string, object>
                {
                    ["orderGuid"] = orderGuid,
                    ["orderNumber"] = orderNumber
                });
        }

        /// <summary>
        /// Helper para iniciar una operación de sincronización completa.
        /// </summary>
        public static StructuredLogContext StartSyncOperation(
            string syncId = null,
            IContext context = null)
        {
            // Without a syncId the name gets 8 random hex characters. The syncId property is then
            // null, so it is left out of the JSON.
            return StartParentOperation(
                $"Sync_{syncId ?? Guid.NewGuid().ToString("N").Substring(0, 8)}",
                LogEventType.SyncStarted,
                context,
                new Dictionary<string, object>
                {
                    ["syncId"] = syncId
                });
        }

        #endregion

    }

    /// <summary>
    /// Contexto de log estructurado que maneja automáticamente el inicio y fin de las operaciones.
    /// </summary>
    public class StructuredLogContext : IDisposable
    {
        /// <summary>
        /// Started in the constructor and stopped on the first end, so elapsedMs is measured from
        /// construction.
        /// </summary>
        private readonly Stopwatch _stopwatch;
        private readonly string _operationId;
        private readonly string _operationName;
        private readonly Dictionary<string, object> _properties;
        private readonly IContext _context;
        private readonly LogEventType _eventType;
        /// <summary>
        /// Filled in by the compiler at the constructor's call site; only used in the caller text
        /// of the Started entry.
        /// </summary>
        private readonly string _callerMemberName;
        private readonly string _callerFilePath;
        private readonly int _callerLineNumber;
        private readonly string _parentOperationId;
        private readonly int _operationLevel;
        private bool _ended;

        /// <summary>
        /// Identificador único de la operación.
        /// </summary>
        public string OperationId => _operationId;

        /// <summary>
        /// Nombre de la operación.
        /// </summary>
        public string OperationName => _operationName;

        public StructuredLogContext(
            LogEventType eventType,
            string operationName,
            IContext context = null,
            Dictionary<string, object> initialProperties = null,
            [CallerMemberName] string callerMemberName = "",
            [CallerFilePath] string callerFilePath = "",
            [CallerLineNumber] int callerLineNumber = 0,
            string parentOperationId = null,
            int operationLevel = 0)
        {
            _stopwatch = Stopwatch.StartNew();
            // Format N gives 32 hex digits with no hyphens, and only the first 8 are kept. This
            // short id is what sub-operations store as their parentOperationId.
            _operationId = Guid.NewGuid().ToString("N").Substring(0, 8); // 8 caracteres del GUID
            _operationName = operationName;
            _context = context;
            _eventType = eventType;
            // initialProperties is kept rather than copied, so AddProperty also changes the
            // caller's dictionary. When it is null, a new dictionary is created.
            _properties = initialProperties ?? new Dictionary<string, object>();
            _callerMemberName = callerMemberName;
            _callerFilePath = callerFilePath;
            _callerLineNumber = callerLineNumber;
            _parentOperationId = parentOperationId;
            _operationLevel = operationLevel;

            // The Started entry is written before the constructor returns, so properties added
            // later only appear in checkpoints, errors and the end entry.
            LogStart();
        }

        /// <summary>
        /// Agrega propiedades adicionales al contexto de log.
        /// </summary>
        public StructuredLogContext AddProperty(string key, object value)
        {
            // Indexer assignment replaces an existing key instead of throwing, and returning this
            // allows calls to be chained.
            _properties[key] = value;
            return this;
        }

        /// <summary>
        /// Marca un checkpoint intermedio en la operación.
        /// </summary>
        public void LogCheckpoint(string checkpoint, Dictionary<string, object> additionalProperties = null)
        {
            // Works on a copy, so checkpoint and elapsedMs are kept out of the shared properties
            // and out of later entries.
            var checkpointProperties = new Dictionary<string, object>(_properties)
            {
                ["checkpoint"] = checkpoint,
                ["elapsedMs"] = _stopwatch.ElapsedMilliseconds
            };

            if (additionalProperties != null)
            {
                foreach (var prop in additionalProperties)
                {
                    // Additional values override context properties with the same name, but only
                    // in this entry.
                    checkpointProperties[prop.Key] = prop.Value;
                }
            }

            LogMessage($"[{_operationName}] Checkpoint: {checkpoint}", LogEventType.Debug, checkpointProperties);
        }

        /// <summary>
        /// Loguea un error en la operación, procesando correctamente AggregateException.
        /// </summary>
        public void LogError(Exception ex, string message = null)
        {
            // Procesar AggregateException para obtener la excepción interna más relevante
            var actualException = GetMostRelevantException(ex);

            // errorMessage and errorType come from the most relevant inner exception, while the
            // originalError keys keep the exception as passed in. stackTrace falls back to the
            // outer trace when the inner exception was never thrown and has none.
            var errorProperties = new Dictionary<string, object>(_properties)
            {
                ["elapsedMs"] = _stopwatch.ElapsedMilliseconds,
                ["errorMessage"] = actualException.Message,
                ["errorType"] = actualException.GetType().Name,
                ["stackTrace"] = actualException.StackTrace ?? ex.StackTrace,
                ["originalErrorMessage"] = ex.Message,
                ["originalErrorType"] = ex.GetType().Name,
                ["exceptionChain"] = GetExceptionChain(ex)
            };

            // Si es AggregateException, también loguear detalles de las excepciones internas
            if (ex is AggregateException aggregateEx)
            {
                // Flatten unwraps nested AggregateExceptions, so every leaf exception is listed
                // once.
                errorProperties["aggregateInnerExceptions"] = aggregateEx.Flatten().InnerExceptions.Select(inner => new Dictionary<string, object>
                {
                    ["errorMessage"] = inner.Message,
                    ["errorType"] = inner.GetType().Name,
                    ["stackTrace"] = inner.StackTrace
                }).ToList();
            }

            // A custom message replaces the default text. The entry is tagged Error at level 3,
            // but it neither ends the operation nor marks it failed.
            LogMessage(message ?? $"[{_operationName}] Error: {actualException.Message}", LogEventType.Error, errorProperties);
        }

        /// <summary>
        /// Obtiene la excepción más relevante de una AggregateException o excepción compleja.
        /// </summary>
        private static Exception GetMostRelevantException(Exception ex)
        {
            // Si es AggregateException, obtener la primera excepción interna no AggregateException
            if (ex is AggregateException aggregateEx)
            {
                // Flatten merges nested AggregateExceptions before the inner list is examined.
                var flattened = aggregateEx.Flatten();
                // A single inner exception is unwrapped further. For example, an aggregate holding
                // an InvalidOperationException that wraps an IOException returns the IOException.
                // With several inner exceptions, the first is returned without further unwrapping,
                // and an empty aggregate returns itself.
                if (flattened.InnerExceptions.Count == 1)
                {
                    return GetMostRelevantException(flattened.InnerExceptions[0]);
                }
                // Si hay múltiples excepciones, retornar la primera
                return flattened.InnerExceptions.FirstOrDefault() ?? aggregateEx;
            }

            // Si es una excepción normal, verificar si tiene inner exceptions
            if (ex.InnerException != null)
            {
                // Follows InnerException down to the deepest one, so A wrapping B wrapping C
                // returns C.
                return GetMostRelevantException(ex.InnerException);
            }

            return ex;
        }

        /// <summary>
        /// Obtiene la cadena completa de excepciones para debugging.
        /// </summary>
        private static List<Dictionary<string, object>> GetExceptionChain(Exception ex)
        {
            // Lists the chain from the exception as passed down to the innermost one, with one
            // entry per link.
            var chain = new List<Dictionary<string, object>>();
            var current = ex;

            while (current != null)
            {
                chain.Add(new Dictionary<string, object>
                {
                    ["errorMessage"] = current.Message,
                    ["errorType"] = current.GetType().Name,
                    ["stackTrace"] = current.StackTrace
                });
                current = current.InnerException;
            }

            return chain;
        }

        private void LogStart()
        {
            // Works on a copy of the properties. The caller text uses only the file name, giving
            // something like Helper.cs:42 (Member).
            var startProperties = new Dictionary<string, object>(_properties)
            {
                ["operationId"] = _operationId,
                ["caller"] = $"{Path.GetFileName(_callerFilePath)}:{_callerLineNumber} ({_callerMemberName})",
                ["operationLevel"] = _operationLevel
            };

            if (!string.IsNullOrEmpty(_parentOperationId))
            {
                startProperties["parentOperationId"] = _parentOperationId;
            }

            // Logged as Debug at level 0, whatever event type the context was created with.
            LogMessage($"[{_operationName}] Started", LogEventType.Debug, startProperties);
        }

        /// <summary>
        /// Only the first call writes an end entry: calling MarkAsFailed and then disposing in a
        /// using block keeps the failed result.
        /// </summary>
        private void LogEnd(bool success)
        {
            if (_ended)
                return;
            _ended = true;

            // Stopping first fixes the elapsed time, so the value in the properties matches the
            // one in the message.
            _stopwatch.Stop();

            var endProperties = new Dictionary<string, object>(_properties)
            {
                ["operationId"] = _operationId,
                ["elapsedMs"] = _stopwatch.ElapsedMilliseconds,
                ["success"] = success,
                ["operationLevel"] = _operationLevel
            };

            if (!string.IsNullOrEmpty(_parentOperationId))
            {
                endProperties["parentOperationId"] = _parentOperationId;
            }

            // The tag and level depend only on success: SyncCompleted at level 1 or SyncFailed at
            // level 3, for every kind of operation.
            LogMessage($"[{_operationName}] Completed in {_stopwatch.ElapsedMilliseconds}ms",
                      success ? LogEventType.SyncCompleted : LogEventType.SyncFailed, endProperties);
        }

        private void LogMessage(string message, LogEventType eventType, Dictionary<string, object> properties)
        {
            // Null values are dropped, and no indentation is applied, so the JSON part stays on
            // one line; newlines inside stack traces are escaped by the serializer.
            var jsonMessage = JsonConvert.SerializeObject(properties, new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore,
                Formatting = Formatting.None
            });

            // Produces text such as "[Debug] [OrderSave] Started | " followed by the JSON.
            string fullMessage = $"[{eventType}] {message} | {jsonMessage}";
            var level = GetLogLevel(eventType);
            PosLogEntry.WriteToLog(fullMessage, level, _context);
        }

        private int GetLogLevel(LogEventType eventType)
        {
            // Error-type events map to 3, Warning to 2, the listed completion and creation events
            // to 1, and Debug to 0. Any type not listed, such as SyncStarted or StockRestored,
            // falls through to 0.
            return eventType switch
            {
                LogEventType.SyncFailed or LogEventType.PrintTicketFailed or
                LogEventType.PaymentFailed or LogEventType.Error or
                LogEventType.DatabaseQueryFailed or LogEventType.DatabaseSaveFailed or
                LogEventType.ApiCallFailed => 3, // Error level

                LogEventType.Warning => 2, // Warn level

                LogEventType.OrderCreated or LogEventType.OrderSaved or LogEventType.OrderCancelled or
                LogEventType.SyncCompleted or LogEventType.PrintTicketCompleted or
                LogEventType.PaymentCompleted or LogEventType.Info => 1, // Info level

                LogEventType.Debug => 0, // Verbose level
                _ => 0
            };
        }

        /// <summary>
        /// Implementación IDisposable para manejo automático con using.
        /// </summary>
        public void Dispose()
        {
            // Dispose reports success unless the operation already ended; a failed operation has
            // to call MarkAsFailed to record success false.
            LogEnd(true);
        }

        /// <summary>
        /// Marca la operación como fallida y finaliza el log.
        /// </summary>
        public void MarkAsFailed()
        {
            // Call this before a using block ends: once Dispose has written the success entry,
            // calling this has no effect.
            LogEnd(false);
        }
    }
}

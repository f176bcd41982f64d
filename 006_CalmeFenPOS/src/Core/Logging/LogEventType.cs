/*
 * Kinds of log events for orders, sync, printing, stock, payments, returns, application lifecycle,
 * database, API, cache, security audit and the client front end.
 */
namespace CalmeFen.POS.Core.Logging
{
    /// <summary>
    /// Members have no explicit values and number from 0 in declaration order. Inserting or
    /// reordering members therefore changes the number of every later member wherever that number
    /// is stored or compared.
    /// </summary>
    public enum LogEventType
    {
        // Orders
        OrderCreated,
        OrderUpdated,
        OrderSaved,
        OrderCancelled,
        OrderSelected,
        OrderPrinted,
        
        // Sync
        SyncStarted,
        SyncEntityStarted,
        SyncEntityCompleted,
        SyncEntityFailed,
        SyncCompleted,
        SyncFailed,
        
        // Print
        PrintTicketStarted,
        PrintTicketCompleted,
        PrintTicketFailed,
        InvoiceNumberSaved,
        
        // Stock
        StockReserved,
        StockRestored,
        StockUpdated,
        
        // Payment
        PaymentStarted,
        PaymentCompleted,
        PaymentFailed,
        
        // Returns
        ReturnCreated,
        ReturnProcessed,
        
        // General
        Error,
        Warning,
        Info,
        Debug,
        
        // Application
        ApplicationStarted,
        ApplicationStopped,
        UserLogin,
        UserLogout,

        // Database
        DatabaseQueryExecuted,
        DatabaseQueryFailed,
        DatabaseSaveStarted,
        DatabaseSaveCompleted,
        DatabaseSaveFailed,

        // API
        ApiCallStarted,
        ApiCallCompleted,
        ApiCallFailed,

        // Cache
        CacheHit,
        CacheMiss,
        CacheUpdated,
        CacheCleared,

        // Security audit
        UserLogIn,
        UserLogInFail,

        // Client (WPF front end)
        ClientPartialUpload,
        ClientCancellation,
        ClientCancel,
        ClientBusiness,
        ClientHost,
    }
}

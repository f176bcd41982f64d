namespace CalmeFen.POS.Core
{
    /// <summary>
    /// Levels passed to Log.wl as int: 0 debug, 3 error.
    /// </summary>
    public enum LogLevel
    {
        DBG = 0,
        ERR = 3
    }
}

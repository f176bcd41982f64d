namespace CalmeFen.POS.Interfaces
{
    /// <summary>
    /// Answer of an external POS interface to InterfazPOS.logTicket. No interface is implemented
    /// yet, so it carries no data.
    /// </summary>
    public class InterfazResponse
    {
    }
}

namespace CalmeFen.POS.Business.Interfaces.IViews
{
    /// <summary>
    /// Marker shared by the control contracts a presenter reaches through its view.
    /// </summary>
    public interface IControl
    {
    }
}

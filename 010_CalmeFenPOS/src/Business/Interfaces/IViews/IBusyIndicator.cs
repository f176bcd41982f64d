/*
 * Contract for a control that holds a busy flag and can begin or end a busy state with text.
 */
using DriversPOSCommon;

namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface IBusyIndicator : IControl, IProgress
    {
        bool IsBusy{ get; set; }

        void EndBusy();
        void BeginBusy(string text);
    }
}

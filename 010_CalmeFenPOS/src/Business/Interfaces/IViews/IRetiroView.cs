/*
 * Form contract used by RetiroPresenter: a Caja destination combo, a decimal amount, observations
 * text and a tickets check box.
 */
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface IRetiroView : IView
    {
        IComboBox<Caja> ComboCajasDestino { get; }
        IDecimalBox DecimalBoxMonto { get; }
        ITextBox TextObservaciones { get; }
        ICheckBox ChkRetiroDeTickets { get; }
    }
}

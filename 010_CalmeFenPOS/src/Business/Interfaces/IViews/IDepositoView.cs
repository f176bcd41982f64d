/*
 * Form contract with a TipoDeDepositoModel combo, a decimal amount box and an observations text
 * box.
 */
using CalmeFen.POS.Business.Models;

namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface IDepositoView : IView
    {
        IComboBox<TipoDeDepositoModel> ComboTiposDeDeposito { get; }
        IDecimalBox DecimalBoxMonto { get; }
        ITextBox TextObservaciones { get; }
    }
}

using System.Threading.Tasks;

namespace CalmeFen.POS.Avalonia.ViewModels;

/// <summary>
/// What the sell page asks of the operator; the view hands an implementation (SellInteraction).
/// </summary>
public interface ISellInteraction
{
    Task<bool> ConfirmAsync(string message, string title = "");

    Task<VueltoDecision> ConfirmVueltoAsync(decimal vuelto);

    /// <summary>
    /// Empty text when the discount is authorised, else the reason it is not.
    /// </summary>
    Task<string> RequestDiscountAuthorizationAsync(decimal? porcentajeDescuento);
}

/// <summary>
/// The operator's answer when the payments exceed the total. Keeping the change leaves it in
/// favour of the customer, so NoDevolver and DejarAFavor are one value.
/// </summary>
public enum VueltoDecision
{
    DarVuelto,
    NoDevolver,
    DejarAFavor = NoDevolver,
    Cancelar
}

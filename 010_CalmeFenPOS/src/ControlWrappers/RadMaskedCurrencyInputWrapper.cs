/*
 * Exposes a RadMaskedCurrencyInput's nullable decimal as a plain decimal for IDecimalBox.
 */
using CalmeFen.POS.Business.Interfaces.IViews;
using Telerik.Windows.Controls;

namespace CalmeFen.POS.ControlWrappers
{
    public class RadMaskedCurrencyInputWrapper : IDecimalBox
    {
        private RadMaskedCurrencyInput control;

        public RadMaskedCurrencyInputWrapper(RadMaskedCurrencyInput control)
        {
            this.control = control;
        }

        public decimal Value 
        { 
            get
            {
                // An empty input reads as 0, so callers cannot tell an empty field from a zero
                // amount.
                if(!control.Value.HasValue)
                    return 0m;

                return control.Value.Value;
            }
            set
            {
                control.Value = value;
            }
        }
    }
}

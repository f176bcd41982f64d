/*
 * Adapts a RadNumericUpDown, whose value is a nullable double, to IDecimalBox's decimal; an empty
 * control reads as 0.
 */
using CalmeFen.POS.Business.Interfaces.IViews;
using Telerik.Windows.Controls;

namespace CalmeFen.POS.ControlWrappers
{
    public class RadNumericUpDownWrapper : IDecimalBox
    {
        private RadNumericUpDown control;

        public RadNumericUpDownWrapper(RadNumericUpDown control)
        {
            this.control = control;
            // The decimal separator is fixed to "." for this control, whatever the current
            // culture.
            this.control.NumberDecimalSeparator = ".";
        }

        public decimal Value 
        { 
            get
            {
                if(!control.Value.HasValue)
                    return 0m;

                // The explicit double-to-decimal cast throws OverflowException for values outside
                // decimal's range.
                return (decimal)control.Value.Value;
            }
            set
            {
                control.Value = (double)value;
            }
        }
    }
}

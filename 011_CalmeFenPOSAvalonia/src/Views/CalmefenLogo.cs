/*
 * Draws the logo by hand. Measuring asks for a box 1.4 times as wide as it is tall. Render scales
 * the ring radius, the stroke and both font sizes from the arranged height, and takes its colours
 * from theme resources looked up for the current theme variant.
 */
using System.Globalization;
using Avalonia;
using Avalonia.Controls;
using Avalonia.Media;

namespace CalmeFen.POS.Avalonia.Views;

/// <summary>
/// The CalmeFen mark drawn in the theme's colours: a cyan ring holding "CF" over the name. Its
/// width follows its height.
/// </summary>
public class CalmefenLogo : Control
{
    protected override Size MeasureOverride(Size availableSize)
    {
        // An unset Height (NaN) falls back to 120, which gives a 168 by 120 box.
        double height = double.IsNaN(Height) ? 120 : Height;
        return new Size(height * 1.4, height);
    }

    public override void Render(DrawingContext context)
    {
        double w = Bounds.Width, h = Bounds.Height;
        IBrush cyan = Brush("CalmefenCyanBrush"), text = Brush("CalmefenTextBrush");
        double radius = h * 0.3;
        // At h = 120 the radius is 36 and the centre sits 40.8 down, so the 4.8-wide stroke
        // reaches 2.4 from the top.
        var center = new Point(w / 2, radius + h * 0.04);
        context.DrawEllipse(null, new Pen(cyan, h * 0.04), center, radius, radius);

        var bold = new Typeface(FontFamily.Default, FontStyle.Normal, FontWeight.Bold);
        var letters = new FormattedText("CF", CultureInfo.InvariantCulture, FlowDirection.LeftToRight, bold, radius * 0.9, cyan);
        context.DrawText(letters, center - new Vector(letters.Width / 2, letters.Height / 2));
        var name = new FormattedText("CalmeFen", CultureInfo.InvariantCulture, FlowDirection.LeftToRight, bold, h * 0.2, text);
        // The name is centred across the width and sits on the bottom edge.
        context.DrawText(name, new Point((w - name.Width) / 2, h - name.Height));
    }

    private IBrush Brush(string key)
    {
        // A missing key, or a resource that is not a brush, draws in gray.
        return this.TryFindResource(key, ActualThemeVariant, out object value) && value is IBrush brush ? brush : Brushes.Gray;
    }
}

using Avalonia;
using Avalonia.Controls;
using Avalonia.Data;
using Avalonia.Data.Converters;
using Avalonia.Layout;
using Avalonia.Media;

namespace CalmeFen.POS.Avalonia.Views;

public partial class SellView : UserControl
{
    /// <summary>
    /// Builds one product row with no DataContext of its own; every ReflectionBinding resolves by
    /// name against the item it is templated for at runtime, so renamed properties fail silently
    /// rather than at compile time.
    /// </summary>
    private static Control BuildMaterialItem()
    {
        // Middle column takes the remaining width; the thumbnail and price columns size to their
        // content.
        var grid = new Grid
        {
            ColumnDefinitions = new ColumnDefinitions("Auto,*,Auto"),
            Margin = new Thickness(0, 2, 12, 2)
        };

        // Thumbnail (optional)
        var thumbnail = new Border
        {
            Width = 44,
            Height = 44,
            Margin = new Thickness(0, 0, 10, 0),
            CornerRadius = new CornerRadius(6),
            ClipToBounds = true
        };
        grid.Children.Add(thumbnail);
        Grid.SetColumn(thumbnail, 0);
        // Brushes and font sizes come from resource observables, so the row follows theme changes
        // without being rebuilt.
        thumbnail.Bind(Border.BackgroundProperty, thumbnail.GetResourceObservable("CalmefenBgSoftBrush"));
        thumbnail.VerticalAlignment = VerticalAlignment.Center;

        var thumbnailPanel = new Panel();
        thumbnail.Child = thumbnailPanel;

        var placeholder = new TextBlock
        {
            Text = "🛒",
            FontSize = 18,
            HorizontalAlignment = HorizontalAlignment.Center,
            VerticalAlignment = VerticalAlignment.Center
        };
        thumbnailPanel.Children.Add(placeholder);
        // Placeholder and image bind to the same Image value with opposite converters, so exactly
        // one of them is visible per row; a null image shows the cart icon.
        placeholder.Bind(Visual.IsVisibleProperty, new ReflectionBinding("Image") { Converter = ObjectConverters.IsNull });

        var image = new Image();
        thumbnailPanel.Children.Add(image);
        image.Bind(Image.SourceProperty, new ReflectionBinding("Image"));
        // UniformToFill crops rather than distorts; the Border's ClipToBounds trims the overflow
        // to the rounded corners.
        image.Stretch = Stretch.UniformToFill;
        image.Bind(Visual.IsVisibleProperty, new ReflectionBinding("Image") { Converter = ObjectConverters.IsNotNull });

        // Name + provider
        var namePanel = new StackPanel();
        grid.Children.Add(namePanel);
        Grid.SetColumn(namePanel, 1);
        namePanel.VerticalAlignment = VerticalAlignment.Center;

        var name = new TextBlock();
        namePanel.Children.Add(name);
        name.Bind(TextBlock.TextProperty, new ReflectionBinding("Material.MATE_NOMBRE"));
        name.Bind(TextBlock.ForegroundProperty, name.GetResourceObservable("CalmefenTextBrush"));
        // Trimming keeps a long name from pushing the price column off the row.
        name.TextTrimming = TextTrimming.CharacterEllipsis;

        var detailsPanel = new StackPanel
        {
            Orientation = Orientation.Horizontal,
            Spacing = 8
        };
        namePanel.Children.Add(detailsPanel);

        var providerCode = new TextBlock();
        detailsPanel.Children.Add(providerCode);
        providerCode.Bind(TextBlock.TextProperty, new ReflectionBinding("Material.MATE_PROV_CODIGO"));
        providerCode.Classes.Add("muted");
        providerCode.Bind(TextBlock.FontSizeProperty, providerCode.GetResourceObservable("CalmefenFontSizeCaption"));

        var grouping = new TextBlock();
        detailsPanel.Children.Add(grouping);
        grouping.Bind(TextBlock.TextProperty, new ReflectionBinding("Material.MATE_AGRUPACION"));
        grouping.Classes.Add("muted");
        grouping.Bind(TextBlock.FontSizeProperty, grouping.GetResourceObservable("CalmefenFontSizeCaption"));
        grouping.TextTrimming = TextTrimming.CharacterEllipsis;

        // Price + stock
        var pricePanel = new StackPanel();
        grid.Children.Add(pricePanel);
        Grid.SetColumn(pricePanel, 2);
        pricePanel.VerticalAlignment = VerticalAlignment.Center;
        pricePanel.HorizontalAlignment = HorizontalAlignment.Right;

        var price = new TextBlock();
        pricePanel.Children.Add(price);
        price.Classes.Add("mono");
        price.HorizontalAlignment = HorizontalAlignment.Right;
        price.Bind(TextBlock.ForegroundProperty, price.GetResourceObservable("CalmefenTextBrush"));
        // N2 formats with two decimals using the current culture, e.g. 1234.5 shows as "1,234.50"
        // under an English culture.
        price.Bind(TextBlock.TextProperty, new ReflectionBinding("Material.PAPL_PRECIO_FINAL") { StringFormat = "N2" });

        var stock = new TextBlock();
        pricePanel.Children.Add(stock);
        stock.Classes.Add("muted");
        stock.HorizontalAlignment = HorizontalAlignment.Right;
        stock.Bind(TextBlock.FontSizeProperty, stock.GetResourceObservable("CalmefenFontSizeCaption"));
        // The format wraps the raw value, so a stock of 7 reads "Stock: 7".
        stock.Bind(TextBlock.TextProperty, new ReflectionBinding("Material.Stock") { StringFormat = "Stock: {0}" });

        return grid;
    }
}

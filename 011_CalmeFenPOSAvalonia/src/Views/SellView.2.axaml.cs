namespace CalmeFen.POS.Avalonia.Views;
using global::Avalonia;
using global::Avalonia.Controls;
using global::Avalonia.Data;
using global::Avalonia.Data.Converters;
using global::Avalonia.Interactivity;
using global::Avalonia.Layout;
using global::Avalonia.Media;
public partial class SellView : UserControl
{
    /// <summary>
    /// Builds one catalogue card whose bindings all resolve against the card's inherited
    /// DataContext, so the same tree serves any item; names such as Material, Image, SinStock and
    /// StockBajo must exist on that item or the bindings stay empty.
    /// </summary>
    private Control BuildCatalogItem()
    {
        var card = new Button
        {
            Width = 200.0,
            Margin = new Thickness(6.0, 6.0, 6.0, 6.0)
        };
        card.Classes.Add("prod-card");
        // Direct plus Bubble with handledEventsToo false means clicks already marked handled by
        // inner content never reach the handler.
        card.AddHandler(Button.ClickEvent, CatalogItem_Click, RoutingStrategies.Direct | RoutingStrategies.Bubble, false);
        // A path-less binding puts the whole item in Tag, which is how the click handler learns
        // which product was pressed.
        card.Bind(Control.TagProperty, new ReflectionBinding());
        card.Bind(ToolTip.TipProperty, new ReflectionBinding("Material.MATE_NOMBRE"));

        var content = new StackPanel { Spacing = 0.0 };
        card.Content = content;

        var imageArea = new Border
        {
            Height = 150.0,
            CornerRadius = new CornerRadius(14.0, 14.0, 0.0, 0.0),
            ClipToBounds = true
        };
        imageArea.Bind(Border.BackgroundProperty, imageArea.GetResourceObservable("CalmefenBgSoftBrush"));
        content.Children.Add(imageArea);

        var imagePanel = new Panel();
        imageArea.Child = imagePanel;

        var placeholder = new TextBlock
        {
            Text = "🛒",
            FontSize = 34.0,
            HorizontalAlignment = HorizontalAlignment.Center,
            VerticalAlignment = VerticalAlignment.Center
        };
        // Placeholder and picture use opposite null tests on the same Image path, so exactly one
        // of them is visible at a time.
        placeholder.Bind(Visual.IsVisibleProperty, new ReflectionBinding("Image") { Converter = ObjectConverters.IsNull });
        imagePanel.Children.Add(placeholder);

        var picture = new Image { Stretch = Stretch.UniformToFill };
        picture.Bind(Image.SourceProperty, new ReflectionBinding("Image"));
        picture.Bind(Visual.IsVisibleProperty, new ReflectionBinding("Image") { Converter = ObjectConverters.IsNotNull });
        imagePanel.Children.Add(picture);

        var outOfStockBadge = new Border
        {
            HorizontalAlignment = HorizontalAlignment.Left,
            VerticalAlignment = VerticalAlignment.Top,
            Margin = new Thickness(8.0, 8.0, 8.0, 8.0)
        };
        outOfStockBadge.Classes.Add("badge");
        outOfStockBadge.Classes.Add("badge-red");
        // Both badges sit at the same top-left spot; if SinStock and StockBajo were both true they
        // would overlap, so the item must keep them exclusive.
        outOfStockBadge.Bind(Visual.IsVisibleProperty, new ReflectionBinding("SinStock"));
        outOfStockBadge.Child = new TextBlock { Text = "Sin stock" };
        imagePanel.Children.Add(outOfStockBadge);

        var lowStockBadge = new Border
        {
            HorizontalAlignment = HorizontalAlignment.Left,
            VerticalAlignment = VerticalAlignment.Top,
            Margin = new Thickness(8.0, 8.0, 8.0, 8.0)
        };
        lowStockBadge.Classes.Add("badge");
        lowStockBadge.Classes.Add("badge-amber");
        lowStockBadge.Bind(Visual.IsVisibleProperty, new ReflectionBinding("StockBajo"));
        var lowStockText = new TextBlock();
        // The format wraps the raw stock, e.g. a stock of 3 shows "Quedan 3".
        lowStockText.Bind(TextBlock.TextProperty, new ReflectionBinding("Material.Stock") { StringFormat = "Quedan {0}" });
        lowStockBadge.Child = lowStockText;
        imagePanel.Children.Add(lowStockBadge);

        var details = new StackPanel
        {
            Margin = new Thickness(12.0, 10.0, 12.0, 12.0),
            Spacing = 4.0
        };
        content.Children.Add(details);

        var name = new TextBlock
        {
            TextWrapping = TextWrapping.Wrap,
            MaxLines = 2,
            TextTrimming = TextTrimming.CharacterEllipsis,
            Height = 36.0,
            VerticalAlignment = VerticalAlignment.Top,
            FontWeight = FontWeight.Medium
        };
        name.Bind(TextBlock.TextProperty, new ReflectionBinding("Material.MATE_NOMBRE"));
        name.Bind(TextBlock.ForegroundProperty, name.GetResourceObservable("CalmefenTextBrush"));
        details.Children.Add(name);

        var price = new TextBlock
        {
            FontWeight = FontWeight.Medium,
            FontSize = 15.0
        };
        price.Classes.Add("mono");
        // N2 gives two decimals with culture grouping, e.g. 1234.5 shows "$ 1,234.50" under an
        // English culture.
        price.Bind(TextBlock.TextProperty, new ReflectionBinding("Material.PAPL_PRECIO_FINAL") { StringFormat = "$ {0:N2}" });
        price.Bind(TextBlock.ForegroundProperty, price.GetResourceObservable("CalmefenTextBrush"));
        details.Children.Add(price);

        var category = new TextBlock();
        category.Classes.Add("muted");
        category.Bind(TextBlock.TextProperty, new ReflectionBinding("Rubro"));
        category.Bind(TextBlock.FontSizeProperty, category.GetResourceObservable("CalmefenFontSizeCaption"));
        details.Children.Add(category);

        return card;
    }
}

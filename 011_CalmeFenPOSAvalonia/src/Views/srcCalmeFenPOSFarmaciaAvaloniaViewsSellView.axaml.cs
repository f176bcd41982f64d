namespace CalmeFen.POS.Avalonia.Views;

using global::Avalonia;
using global::Avalonia.Controls;
using global::Avalonia.Data;


public partial class SellView : UserControl
{
    // Estilo compartido de cada fila del panel de cola.
    private static readonly GridLength ColCliente = new(1, GridUnitType.Star);

    // Fila de ubicación con su cantidad.
    private Control BuildUbicacionRow()
    {
        // The star column takes the remaining width and the Auto column fits the quantity, keeping
        // it flush right.
        var grid = new Grid
        {
            ColumnDefinitions = new ColumnDefinitions
            {
                new ColumnDefinition(new GridLength(1, GridUnitType.Star)),
                new ColumnDefinition(GridLength.Auto)
            },
            Margin = new Thickness(0,1,0,1)
        };

        // Columna 0: Ubicación
        var ubicacion = new TextBlock { TextTrimming = global::Avalonia.Media.TextTrimming.CharacterEllipsis };
        Grid.SetColumn(ubicacion, 0);
        ubicacion.Bind(TextBlock.TextProperty, new ReflectionBinding("Ubicacion"));
        BindResource(ubicacion, TextBlock.ForegroundProperty, "CalmefenTextBrush");
        grid.Children.Add(ubicacion);

        // Columna 1: Cantidad
        var cantidad = new TextBlock { Classes = {"mono"} };
        Grid.SetColumn(cantidad, 1);
        // "N0" rounds to a whole number with group separators, e.g. 1500 becomes "1,500" in an
        // English culture.
        cantidad.Bind(TextBlock.TextProperty, new ReflectionBinding("Cantidad") { StringFormat = "N0" });
        grid.Children.Add(cantidad);

        return grid;
    }

    /// <summary>
    /// Fixed widths of 110, 150 and 110 around one star column keep order, status and total aligned
    /// across every queued row; only the customer column absorbs extra width.
    /// </summary>
    private Control BuildCommandQueueRow()
    {
        var grid = new Grid
        {
            ColumnDefinitions = new ColumnDefinitions
            {
                new ColumnDefinition(new GridLength(110)),
                new ColumnDefinition(ColCliente),
                new ColumnDefinition(new GridLength(150)),
                new ColumnDefinition(new GridLength(110))
            },
            Margin = new Thickness(0,2,12,2)
        };

        // Columna 0: Orden + Fecha
        var numPanel = new StackPanel();
        Grid.SetColumn(numPanel, 0);
        var orden = new TextBlock { Classes = {"mono"} };
        orden.Bind(TextBlock.TextProperty, new ReflectionBinding("ORDV_NRO_ORDEN"));
        BindResource(orden, TextBlock.ForegroundProperty, "CalmefenTextBrush");
        numPanel.Children.Add(orden);
        var fecha = new TextBlock { Classes = {"muted"} };
        // "dd/MM HH:mm" drops the year, so an order from 05/03 14:30 shows as "05/03 14:30"
        // whatever its year.
        fecha.Bind(TextBlock.TextProperty, new ReflectionBinding("ORDV_FECHA") { StringFormat = "dd/MM HH:mm" });
        BindResource(fecha, TextBlock.FontSizeProperty, "CalmefenFontSizeCaption");
        numPanel.Children.Add(fecha);
        grid.Children.Add(numPanel);

        // Columna 1: Cliente
        var cliente = new TextBlock { VerticalAlignment = global::Avalonia.Layout.VerticalAlignment.Center, TextTrimming = global::Avalonia.Media.TextTrimming.CharacterEllipsis };
        Grid.SetColumn(cliente, 1);
        cliente.Bind(TextBlock.TextProperty, new ReflectionBinding("ORDV_CLIE_NOMBRE"));
        BindResource(cliente, TextBlock.ForegroundProperty, "CalmefenTextBrush");
        grid.Children.Add(cliente);

        // Columna 2: Estado
        var estado = new TextBlock
        {
            Classes = {"muted"},
            VerticalAlignment = global::Avalonia.Layout.VerticalAlignment.Center
        };
        Grid.SetColumn(estado, 2);
        estado.Bind(TextBlock.TextProperty, new ReflectionBinding("estadoResumen"));
        grid.Children.Add(estado);

        // Columna 3: Total
        var total = new TextBlock { Classes = {"mono"}, HorizontalAlignment = global::Avalonia.Layout.HorizontalAlignment.Right, VerticalAlignment = global::Avalonia.Layout.VerticalAlignment.Center };
        Grid.SetColumn(total, 3);
        BindResource(total, TextBlock.ForegroundProperty, "CalmefenTextBrush");
        // "N2" uses the current culture, so 1234.5 shows as "1,234.50" or "1.234,50" depending on
        // it.
        total.Bind(TextBlock.TextProperty, new ReflectionBinding("Total") { StringFormat = "N2" });
        grid.Children.Add(total);

        return grid;
    }

    /// <summary>
    /// GetResourceObservable follows the resource lookup up the logical tree, so a theme or
    /// font-size change updates the bound property live instead of copying the value once.
    /// </summary>
    private static void BindResource(Control target, AvaloniaProperty property, string key)
        => target.Bind(property, target.GetResourceObservable(key));
}

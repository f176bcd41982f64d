/*
 * Code-behind for the selling screen. It builds the item templates of its lists in code, routes
 * keyboard shortcuts, grid edits and button clicks to the SellViewModel, and opens the customer
 * dialog and the cash windows. The view keeps no sale state of its own: the handlers read controls
 * declared in the markup and call the view model taken from DataContext, or its Detail,
 * Devoluciones and Payment parts. Templates that wire a click reach this view through a small
 * root-object provider passed to the static builders. The grid edit handlers pick their action by
 * column position, so the column order in the markup is part of how they work.
 */
using System;
using System.Globalization;
using System.Threading.Tasks;
using Avalonia;
using Avalonia.Controls;
using Avalonia.Controls.Templates;
using Avalonia.Data;
using Avalonia.Data.Converters;
using Avalonia.Input;
using Avalonia.Interactivity;
using Avalonia.Layout;
using Avalonia.Markup.Xaml;
using Avalonia.Media;
using Avalonia.Threading;
using CalmeFen.POS.Avalonia.ViewModels;
using CalmeFen.POS.Avalonia.Views.Dialogs;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Avalonia.Views;

public partial class SellView : UserControl
{
    /// <summary>
    /// Null whenever DataContext is not a SellViewModel. Only the shortcut handler checks for that;
    /// the other handlers assume the view model is set.
    /// </summary>
    private SellViewModel Vm => DataContext as SellViewModel;

    public SellView()
    {
        InitializeComponent();
        // The builders below are the item templates of the lists; those that wire a click find
        // this view through the root object provider.
        var root = new RootObjectProvider(this);
        // Each template lambda runs once per generated container, so every row gets its own
        // controls and its own click subscription. The data arrives later through the container's
        // DataContext.
        ChargesList.ItemTemplate = new FuncDataTemplate<object>((_, _) => (Control)SellViewBuilders.BuildChargeRow(root));
        RubrosList.ItemsPanel = new FuncTemplate<Panel>(() => (Panel)SellViewBuilders.BuildPlainWrapPanel(root));
        RubrosList.ItemTemplate = new FuncDataTemplate<object>((_, _) => (Control)SellViewBuilders.BuildRubroFilterButton(root));
        CatalogList.ItemsPanel = new FuncTemplate<Panel>(() => (Panel)SellViewBuilders.BuildEmptyWrapPanel(root));
        // The catalog, article, stock and open-order templates call builders on this class
        // directly, so they need no root provider. Both stock lists share the same location-row
        // layout.
        CatalogList.ItemTemplate = new FuncDataTemplate<object>((_, _) => BuildCatalogItem());
        ArticleList.ItemTemplate = new FuncDataTemplate<object>((_, _) => BuildMaterialItem());
        StockEnSucursalList.ItemTemplate = new FuncDataTemplate<object>((_, _) => BuildUbicacionRow());
        StockFueraSucursalList.ItemTemplate = new FuncDataTemplate<object>((_, _) => BuildUbicacionRow());
        OpenOrdersList.ItemTemplate = new FuncDataTemplate<object>((_, _) => BuildCommandQueueRow());
        // On the window and tunnelling, so the shortcuts work whichever control has the focus.
        TopLevel window = null;
        // The top level is looked up on attach and kept in the captured variable, so the detach
        // handler removes the shortcut handler from the same object it was added to.
        AttachedToVisualTree += (_, _) =>
        {
            window = TopLevel.GetTopLevel(this);
            window?.AddHandler(KeyDownEvent, Shortcut_KeyDown, RoutingStrategies.Tunnel);
        };
        DetachedFromVisualTree += (_, _) => window?.RemoveHandler(KeyDownEvent, Shortcut_KeyDown);
        // Focusing the detail grid on load makes barcode or SKU typing go to the order lines by
        // default.
        Loaded += (_, _) => DetailGrid.Focus();
        // The list marks Enter as handled, so its handler asks for handled events too.
        ArticleList.AddHandler(KeyDownEvent, ArticleList_KeyDown, RoutingStrategies.Bubble, true);
        // Runs each time DataContext changes. When the new context is a SellViewModel, the view
        // model can ask the view to move focus back to the detail grid.
        DataContextChanged += (_, _) =>
        {
            if (Vm != null)
                Vm.FocusDetailGridRequested += () => DetailGrid.Focus();
        };
    }

    /// <summary>
    /// Minimal service provider for the static builders. GetService answers only for
    /// IRootObjectProvider and returns null for any other service type, and RootObject is this
    /// SellView.
    /// </summary>
    private sealed class RootObjectProvider : IServiceProvider, IRootObjectProvider
    {
        public RootObjectProvider(object root) => RootObject = root;
        public object RootObject { get; }
        public object IntermediateRootObject => RootObject;
        public object GetService(Type serviceType) => serviceType == typeof(IRootObjectProvider) ? this : null;
    }

    /// <summary>
    /// async void because it is an event handler. The routed event keeps travelling as soon as the
    /// first await yields.
    /// </summary>
    private async void Shortcut_KeyDown(object sender, KeyEventArgs e)
    {
        // While a dialog is open the keys are its own.
        if (Vm == null || Dialogs.IsVisible)
            return;
        // Each handled key sets Handled, so the focused control does not also act on it. Keys that
        // fall to default return untouched and reach the control normally.
        switch (e.Key)
        {
            case Key.F1:
                Vm.ShortcutsOpen = !Vm.ShortcutsOpen;
                break;
            case Key.F2:
                OpenArticleSearch();
                break;
            // Handled is set before the await. Once the await yields, the routing has already gone
            // on, and a later assignment would no longer stop the key.
            case Key.F8:
                e.Handled = true;
                await NuevoClienteAsync();
                return;
            case Key.F10:
                e.Handled = true;
                await Vm.FacturarSafeAsync();
                return;
            // Escape closes all three popups at once, whichever of them is open.
            case Key.Escape:
                Vm.ArticleSearchOpen = false;
                Vm.OpenOrdersOpen = false;
                Vm.ShortcutsOpen = false;
                break;
            default:
                return;
        }
        e.Handled = true;
    }

    /// <summary>
    /// F8: alta de cliente; el cliente creado pasa a la orden.
    /// </summary>
    private async Task NuevoClienteAsync()
    {
        // Waits until the in-view dialog host returns a ClienteModel, then passes whatever it
        // returned straight to the view model.
        var cliente = await Dialogs.ShowAsync<ClienteModel>(new CustomerContent(Context.Instance, ClientConfiguration.Instance));
        Vm.SetNuevoCliente(cliente);
    }

    private void NuevoCliente_Click(object sender, RoutedEventArgs e) => _ = NuevoClienteAsync();

    /// <summary>
    /// The search runs only on Enter, not on every keystroke.
    /// </summary>
    private void CustomerSearch_KeyDown(object sender, KeyEventArgs e)
    {
        if (e.Key != Key.Enter)
            return;
        Vm.SearchCustomers(CustomerSearchBox.Text);
        // The drop-down opens only when the search produced customers. With no results it is set
        // closed.
        CustomerBox.IsDropDownOpen = Vm.Customers.Count > 0;
    }

    private void ModoTicket_Click(object sender, RoutedEventArgs e) => Vm.SetModo(false);

    private void ModoSalon_Click(object sender, RoutedEventArgs e) => Vm.SetModo(true);

    private void OpenArticleSearch()
    {
        // Clears and focuses the search box after the view model opens the search, so each search
        // starts from empty text.
        Vm.OpenArticleSearch();
        ArticleSearchBox.Text = string.Empty;
        ArticleSearchBox.Focus();
    }

    private void BuscarArticulo_Click(object sender, RoutedEventArgs e) => OpenArticleSearch();

    private void ArticleSearch_KeyDown(object sender, KeyEventArgs e)
    {
        if (e.Key == Key.Enter)
        {
            Vm.SearchArticles(ArticleSearchBox.Text);
            // Preselects the first result so that Enter on the list adds it right away. With no
            // results the selection is cleared to null.
            Vm.SelectedArticle = Vm.ArticleResults.Count > 0 ? Vm.ArticleResults[0] : null;
            // The list takes the focus once its new items are laid out, so Enter adds the article.
            Dispatcher.UIThread.Post(() => ArticleList.ContainerFromIndex(0)?.Focus(), DispatcherPriority.Loaded);
        }
    }

    private void ArticleList_KeyDown(object sender, KeyEventArgs e)
    {
        // With nothing selected, null is passed to AddArticle. Double-tap and the add button
        // follow the same path.
        if (e.Key == Key.Enter)
            Vm.AddArticle(Vm.SelectedArticle?.Material);
    }

    private void ArticleList_DoubleTapped(object sender, TappedEventArgs e) => Vm.AddArticle(Vm.SelectedArticle?.Material);

    private void AgregarArticulo_Click(object sender, RoutedEventArgs e) => Vm.AddArticle(Vm.SelectedArticle?.Material);

    private void CerrarBusqueda_Click(object sender, RoutedEventArgs e) => Vm.ArticleSearchOpen = false;

    /// <summary>
    /// Removes only the row selected in the grid. With no selection, or a row of another type,
    /// nothing happens.
    /// </summary>
    private void QuitarLinea_Click(object sender, RoutedEventArgs e)
    {
        if (DetailGrid.SelectedItem is OrdenVentaDetalle det)
            Vm.Detail.RemoveRow(det);
    }

    private void DescuentoGeneral_KeyDown(object sender, KeyEventArgs e)
    {
        // Parsed with the current culture and NumberStyles.Number. With a comma decimal separator,
        // "12,5" gives 12.5 and "1.000" gives 1000 because thousands separators are allowed. Text
        // that does not parse is ignored without any message.
        if (e.Key == Key.Enter && decimal.TryParse(DescuentoGeneralBox.Text, NumberStyles.Number, CultureInfo.CurrentCulture, out var porcentaje))
            Vm.Detail.ApplyGeneralDiscount(porcentaje);
    }

    /// <summary>
    /// Column index 3 is the final unit price, the same index CellEditEnded sends to
    /// OnPrecioUnitarioFinalChanged.
    /// </summary>
    private void DetailGrid_BeginningEdit(object sender, DataGridBeginningEditEventArgs e)
    {
        // The price is edited only where the row allows it (generic articles or ModificaPrecio).
        if (DetailGrid.Columns.IndexOf(e.Column) == 3 && e.Row.DataContext is OrdenVentaDetalle det && det.ISREADONLY)
            e.Cancel = true;
    }

    /// <summary>
    /// Dispatches a committed cell edit to the matching recalculation on the detail. The indices
    /// follow the column order in the markup, so moving a column changes which handler runs.
    /// </summary>
    private void DetailGrid_CellEditEnded(object sender, DataGridCellEditEndedEventArgs e)
    {
        // Cancelled edits are ignored, so the row keeps its values and nothing is recalculated.
        if (e.EditAction != DataGridEditAction.Commit || e.Row.DataContext is not OrdenVentaDetalle det)
            return;
        switch (DetailGrid.Columns.IndexOf(e.Column))
        {
            case 0:
                // A blank code is skipped. Otherwise the trimmed code is handed over, so " 7790 "
                // is looked up as "7790".
                if (!string.IsNullOrWhiteSpace(det.DEDO_ARTICULO_CODIGO_BARR))
                    Vm.Detail.OnSkuEntered(det, det.DEDO_ARTICULO_CODIGO_BARR.Trim());
                break;
            case 2:
                Vm.Detail.OnQuantityChanged(det);
                break;
            case 3:
                Vm.Detail.OnPrecioUnitarioFinalChanged(det);
                break;
            case 4:
                Vm.Detail.OnDiscountPercentChanged(det);
                break;
            case 5:
                Vm.Detail.OnDiscountAmountChanged(det);
                break;
        }
    }

    /// <summary>
    /// Same dispatch as the detail grid, but for returns. Only column 2 (quantity) and column 4
    /// (discount amount) trigger a recalculation; the other columns are left as edited.
    /// </summary>
    private void DevolucionesGrid_CellEditEnded(object sender, DataGridCellEditEndedEventArgs e)
    {
        if (e.EditAction != DataGridEditAction.Commit || e.Row.DataContext is not Devolucion det)
            return;
        int column = DevolucionesGrid.Columns.IndexOf(e.Column);
        if (column == 2)
            Vm.Devoluciones.OnQuantityChanged(det);
        else if (column == 4)
            Vm.Devoluciones.OnDiscountAmountChanged(det);
    }

    private void QuitarDevolucion_Click(object sender, RoutedEventArgs e)
    {
        if (DevolucionesGrid.SelectedItem is Devolucion det)
            Vm.Devoluciones.RemoveRow(det);
    }

    /// <summary>
    /// When TryAddPayment succeeds the order object is refreshed. When it fails, its error text
    /// goes to the status line and the order is left as it was.
    /// </summary>
    private void AgregarCobro_Click(object sender, RoutedEventArgs e)
    {
        if (Vm.Payment.TryAddPayment(out var error))
            Vm.UpdateOrderObject();
        else
            Vm.StatusMessage = error;
    }

    /// <summary>
    /// Enter in the amount box does what the add button does. KeyEventArgs is a RoutedEventArgs, so
    /// it can be passed as the click arguments.
    /// </summary>
    private void Importe_KeyDown(object sender, KeyEventArgs e)
    {
        if (e.Key == Key.Enter)
            AgregarCobro_Click(sender, e);
    }

    private void RemoveCobro_Click(object sender, RoutedEventArgs e)
    {
        // The Tag is bound to the row's own Cobro in BuildChargeRow, so the button removes exactly
        // the payment of its row.
        if ((sender as Control)?.Tag is Cobro cobro)
        {
            Vm.Payment.RemovePayment(cobro);
            Vm.UpdateOrderObject();
        }
    }

    /// <summary>
    /// The pill's Tag holds the bound category. A Tag that is not a string sets SelectedRubro to
    /// null.
    /// </summary>
    private void RubroFilter_Click(object sender, RoutedEventArgs e) => Vm.SelectedRubro = (sender as Control)?.Tag as string;

    /// <summary>
    /// The card's Tag is bound to its ArticleSearchResult in BuildCatalogItem. Any other Tag passes
    /// null to SelectCatalogItem.
    /// </summary>
    private void CatalogItem_Click(object sender, RoutedEventArgs e) => Vm.SelectCatalogItem((sender as Control)?.Tag as ArticleSearchResult);

    private void AgregarCatalogo_Click(object sender, RoutedEventArgs e) => Vm.AddSelectedCatalogItemToTicket();

    private async void Facturar_Click(object sender, RoutedEventArgs e) => await Vm.FacturarSafeAsync();

    private async void FacturaManual_Click(object sender, RoutedEventArgs e)
    {
        // An empty or non-numeric box passes null, meaning no manual invoice number. "123" passes
        // 123.
        int? nro = int.TryParse(NroFacturaManualBox.Text, out var n) ? n : null;
        await Vm.FacturarManualSafeAsync(nro);
    }

    private async void EnviarACaja_Click(object sender, RoutedEventArgs e) => await Vm.EnviarACajaSafeAsync();

    private void OrdenesAbiertas_Click(object sender, RoutedEventArgs e) => Vm.OpenOrdersPopup();

    private void RetomarOrden_Click(object sender, RoutedEventArgs e) => Vm.LoadOrder(Vm.SelectedOpenOrder);

    private void OpenOrdersList_DoubleTapped(object sender, TappedEventArgs e) => Vm.LoadOrder(Vm.SelectedOpenOrder);

    private async void AnularOrden_Click(object sender, RoutedEventArgs e) => await Vm.AnularOrdenSeleccionadaSafeAsync();

    private async void RecuperarComprobante_Click(object sender, RoutedEventArgs e) => await Vm.BuscarComprobanteEnElCentralAsync();

    private void CerrarOrdenes_Click(object sender, RoutedEventArgs e) => Vm.OpenOrdersOpen = false;

    private void NuevaOrden_Click(object sender, RoutedEventArgs e) => Vm.NuevaOrden();

    private async void CierreZ_Click(object sender, RoutedEventArgs e) => await Vm.HacerCierreZSafeAsync();

    private void Sincronizar_Click(object sender, RoutedEventArgs e) => Vm.Sincronizar();

    private void Atajos_Click(object sender, RoutedEventArgs e) => Vm.ShortcutsOpen = !Vm.ShortcutsOpen;

    /// <summary>
    /// Null when the view is not hosted in a Window.
    /// </summary>
    private Window Owner => TopLevel.GetTopLevel(this) as Window;

    /// <summary>
    /// The three cash windows are shown as dialogs of the owner, and their tasks are discarded:
    /// nothing here reads the result or waits for it to close.
    /// </summary>
    private void Retiro_Click(object sender, RoutedEventArgs e) =>
        _ = new RetiroWindow(new RetiroViewModel(Context.Instance, ClientConfiguration.Instance)).ShowDialog<bool?>(Owner);

    private void SaldoDeCaja_Click(object sender, RoutedEventArgs e) =>
        _ = new SaldoDeCajaWindow(new SaldoDeCajaViewModel(Context.Instance)).ShowDialog(Owner);

    private void UltimosMovimientos_Click(object sender, RoutedEventArgs e) =>
        _ = new UltimosMovimientosWindow { DataContext = new UltimosMovimientosViewModel(Context.Instance) }.ShowDialog(Owner);

    private partial class SellViewBuilders
    {
        // Row of the active charges list: method and surcharge note,
        // amount, and a button that removes the charge.
        public static object BuildChargeRow(IServiceProvider c)
        {
            // Null when the provider holds no SellView. The row is still built, but its remove
            // button is not wired.
            var root = GetRootView(c);

            var grid = new Grid
            {
                ColumnDefinitions = new ColumnDefinitions("*,Auto,Auto"),
                Margin = new Thickness(0, 2, 0, 2)
            };

            var infoPanel = new StackPanel
            {
                VerticalAlignment = VerticalAlignment.Center
            };
            Grid.SetColumn(infoPanel, 0);
            grid.Children.Add(infoPanel);

            var methodText = new TextBlock
            {
                TextTrimming = TextTrimming.CharacterEllipsis
            };
            infoPanel.Children.Add(methodText);
            // Bindings resolve against the row's DataContext, which is the payment item. A
            // resource observable follows the resource when the theme changes it.
            methodText.Bind(TextBlock.TextProperty, new Binding("FORMA_DE_PAGO2"));
            methodText.Bind(TextBlock.ForegroundProperty, methodText.GetResourceObservable("CalmefenTextBrush"));

            var noteText = new TextBlock();
            infoPanel.Children.Add(noteText);
            noteText.Bind(TextBlock.TextProperty, new Binding("RECARGO_DESCUENTO"));
            noteText.Classes.Add("muted");
            noteText.Bind(TextBlock.FontSizeProperty, noteText.GetResourceObservable("CalmefenFontSizeCaption"));
            // The surcharge or discount note is hidden when the text is null or empty, so a plain
            // payment shows just its method.
            noteText.Bind(Visual.IsVisibleProperty, new Binding("RECARGO_DESCUENTO")
            {
                Converter = StringConverters.IsNotNullOrEmpty
            });

            var amountText = new TextBlock
            {
                Margin = new Thickness(0, 0, 8, 0),
                VerticalAlignment = VerticalAlignment.Center
            };
            grid.Children.Add(amountText);
            Grid.SetColumn(amountText, 1);
            amountText.Classes.Add("mono");
            // N2 formats with the current culture, so 1234.5 shows as "1,234.50" under an English
            // culture.
            amountText.Bind(TextBlock.TextProperty, new Binding("Subtotal") { StringFormat = "N2" });

            var removeButton = new Button
            {
                Content = "✕",
                Padding = new Thickness(8, 2, 8, 2)
            };
            grid.Children.Add(removeButton);
            Grid.SetColumn(removeButton, 2);
            removeButton.Classes.Add("secondary");
            // A binding with no path binds the whole row item, which RemoveCobro_Click reads back
            // from the Tag.
            removeButton.Bind(Control.TagProperty, new Binding());
            if (root != null)
                removeButton.Click += root.RemoveCobro_Click;
            ToolTip.SetTip(removeButton, "Quitar este cobro");

            return grid;
        }

        /// <summary>
        /// Items panel for the catalog. The provider argument is unused.
        /// </summary>
        public static object BuildEmptyWrapPanel(IServiceProvider c)
        {
            return new WrapPanel();
        }

        // Category filter pill; shows and carries the bound item.
        public static object BuildRubroFilterButton(IServiceProvider c)
        {
            // Looks up this view as BuildChargeRow does. Without it the pill still shows its text,
            // but clicking it does nothing.
            var root = GetRootView(c);

            var button = new Button();
            // Content and Tag both take the whole item, so the text shown is also the value sent
            // to SelectedRubro.
            button.Bind(ContentControl.ContentProperty, new Binding());
            button.Classes.Add("secondary");
            button.Margin = new Thickness(0, 0, 8, 8);
            if (root != null)
                button.Click += root.RubroFilter_Click;
            button.Bind(Control.TagProperty, new Binding());

            return button;
        }

        public static object BuildPlainWrapPanel(IServiceProvider c)
        {
            return new WrapPanel();
        }

        /// <summary>
        /// Reads RootObject from the provider passed in. Any provider without an
        /// IRootObjectProvider, or whose root is not a SellView, yields null.
        /// </summary>
        private static SellView? GetRootView(IServiceProvider c) =>
            (c.GetService(typeof(IRootObjectProvider)) as IRootObjectProvider)?.RootObject as SellView;
    }

    /// <summary>
    /// Builds one catalog card: an image area with stock badges over it, then name, price and
    /// category. Clicking the card selects its item.
    /// </summary>
    private Control BuildCatalogItem()
    {
        var card = new Button
        {
            Width = 200.0,
            Margin = new Thickness(6.0, 6.0, 6.0, 6.0)
        };
        card.Classes.Add("prod-card");
        // The handler is added for the Direct and Bubble strategies and skips events already
        // marked handled.
        card.AddHandler(Button.ClickEvent, CatalogItem_Click, RoutingStrategies.Direct | RoutingStrategies.Bubble, false);
        // A ReflectionBinding with no path binds the whole search result, which CatalogItem_Click
        // reads from the Tag.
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
        // The soft background shows behind the placeholder and around images that do not fill the
        // area.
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
        // The placeholder and the picture bind to the same Image value with opposite null tests,
        // so exactly one of them is visible.
        placeholder.Bind(Visual.IsVisibleProperty, new ReflectionBinding("Image") { Converter = ObjectConverters.IsNull });
        imagePanel.Children.Add(placeholder);

        var picture = new Image { Stretch = Stretch.UniformToFill };
        picture.Bind(Image.SourceProperty, new ReflectionBinding("Image"));
        picture.Bind(Visual.IsVisibleProperty, new ReflectionBinding("Image") { Converter = ObjectConverters.IsNotNull });
        imagePanel.Children.Add(picture);

        // Both badges sit at the same top-left spot. Whether each is shown depends only on its
        // bound flag, SinStock or StockBajo.
        var outOfStockBadge = new Border
        {
            HorizontalAlignment = HorizontalAlignment.Left,
            VerticalAlignment = VerticalAlignment.Top,
            Margin = new Thickness(8.0, 8.0, 8.0, 8.0)
        };
        outOfStockBadge.Classes.Add("badge");
        outOfStockBadge.Classes.Add("badge-red");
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
        // Shows the stock through the format, so a stock of 3 reads "Quedan 3".
        lowStockText.Bind(TextBlock.TextProperty, new ReflectionBinding("Material.Stock") { StringFormat = "Quedan {0}" });
        lowStockBadge.Child = lowStockText;
        imagePanel.Children.Add(lowStockBadge);

        var details = new StackPanel
        {
            Margin = new Thickness(12.0, 10.0, 12.0, 12.0),
            Spacing = 4.0
        };
        content.Children.Add(details);

        // The fixed height with at most two lines keeps the name block the same height whether the
        // name takes one line or two.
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
        // Formats the final price with a currency sign, so 1500 shows as "$ 1,500.00" under an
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

    /// <summary>
    /// Builds one search-result row in three columns: thumbnail, name with provider code and
    /// grouping, then price and stock. It has no click wiring; adding goes through the list's
    /// selection.
    /// </summary>
    private static Control BuildMaterialItem()
    {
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
        placeholder.Bind(Visual.IsVisibleProperty, new ReflectionBinding("Image") { Converter = ObjectConverters.IsNull });

        var image = new Image();
        thumbnailPanel.Children.Add(image);
        image.Bind(Image.SourceProperty, new ReflectionBinding("Image"));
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
        // The price here is a plain N2 number without a currency sign, unlike the catalog card.
        price.Bind(TextBlock.TextProperty, new ReflectionBinding("Material.PAPL_PRECIO_FINAL") { StringFormat = "N2" });

        var stock = new TextBlock();
        pricePanel.Children.Add(stock);
        stock.Classes.Add("muted");
        stock.HorizontalAlignment = HorizontalAlignment.Right;
        stock.Bind(TextBlock.FontSizeProperty, stock.GetResourceObservable("CalmefenFontSizeCaption"));
        // Reads "Stock: 12" for a stock of 12.
        stock.Bind(TextBlock.TextProperty, new ReflectionBinding("Material.Stock") { StringFormat = "Stock: {0}" });

        return grid;
    }

    // Estilo compartido de cada fila del panel de cola.
    private static readonly GridLength ColCliente = new(1, GridUnitType.Star);

    // Fila de ubicación con su cantidad.
    private Control BuildUbicacionRow()
    {
        // The star column takes the location name and trims it, while the Auto column keeps the
        // quantity whole.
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
        // N0 shows no decimals, so 1234 shows as "1,234" under an English culture.
        cantidad.Bind(TextBlock.TextProperty, new ReflectionBinding("Cantidad") { StringFormat = "N0" });
        grid.Children.Add(cantidad);

        return grid;
    }

    /// <summary>
    /// Builds one open-order row with four columns: order number with date, customer, status
    /// summary and total.
    /// </summary>
    private Control BuildCommandQueueRow()
    {
        // Only the customer column stretches. The other three have fixed widths, so columns line
        // up from row to row.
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
        // The date shows as day/month with hours and minutes, with no year.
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
        // Bound to a property named "estadoResumen" on the order item, resolved by reflection at
        // runtime.
        estado.Bind(TextBlock.TextProperty, new ReflectionBinding("estadoResumen"));
        grid.Children.Add(estado);

        // Columna 3: Total
        var total = new TextBlock { Classes = {"mono"}, HorizontalAlignment = global::Avalonia.Layout.HorizontalAlignment.Right, VerticalAlignment = global::Avalonia.Layout.VerticalAlignment.Center };
        Grid.SetColumn(total, 3);
        BindResource(total, TextBlock.ForegroundProperty, "CalmefenTextBrush");
        total.Bind(TextBlock.TextProperty, new ReflectionBinding("Total") { StringFormat = "N2" });
        grid.Children.Add(total);

        return grid;
    }

    /// <summary>
    /// Binds a control property to a theme resource by key, so the value follows resource changes
    /// like the inline GetResourceObservable bindings above.
    /// </summary>
    private static void BindResource(Control target, AvaloniaProperty property, string key)
        => target.Bind(property, target.GetResourceObservable(key));
}

using System;
using Avalonia;
using Avalonia.Controls;
using Avalonia.Data;
using Avalonia.Data.Converters;
using Avalonia.Layout;
using Avalonia.Markup.Xaml;
using Avalonia.Media;

namespace CalmeFen.POS.Avalonia.Views;

public partial class SellView : UserControl
{
    private partial class SellViewBuilders
    {
        // Row of the active charges list: method and surcharge note,
        // amount, and a button that removes the charge.
        public static object BuildChargeRow(IServiceProvider c)
        {
            var root = GetRootView(c);

            // The info column takes the leftover width, while the amount and the button keep their
            // own size.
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

            // With the star column, a long method name is trimmed instead of pushing the amount
            // aside.
            var methodText = new TextBlock
            {
                TextTrimming = TextTrimming.CharacterEllipsis
            };
            infoPanel.Children.Add(methodText);
            methodText.Bind(TextBlock.TextProperty, new Binding("FORMA_DE_PAGO2"));
            methodText.Bind(TextBlock.ForegroundProperty, methodText.GetResourceObservable("CalmefenTextBrush"));

            var noteText = new TextBlock();
            infoPanel.Children.Add(noteText);
            noteText.Bind(TextBlock.TextProperty, new Binding("RECARGO_DESCUENTO"));
            noteText.Classes.Add("muted");
            noteText.Bind(TextBlock.FontSizeProperty, noteText.GetResourceObservable("CalmefenFontSizeCaption"));
            // The note line is hidden when the text is null or empty, so it leaves no blank gap
            // under the method.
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
            // N2 uses the current culture with two decimals, e.g. 1234.5 shows as "1,234.50" under
            // en-US.
            amountText.Bind(TextBlock.TextProperty, new Binding("Subtotal") { StringFormat = "N2" });

            var removeButton = new Button
            {
                Content = "✕",
                Padding = new Thickness(8, 2, 8, 2)
            };
            grid.Children.Add(removeButton);
            Grid.SetColumn(removeButton, 2);
            removeButton.Classes.Add("secondary");
            // Tag carries the whole bound charge, so the shared click handler can tell which
            // charge this button removes.
            removeButton.Bind(Control.TagProperty, new Binding());
            if (root != null)
                removeButton.Click += root.RemoveCobro_Click;
            ToolTip.SetTip(removeButton, "Quitar este cobro");

            return grid;
        }

        public static object BuildEmptyWrapPanel(IServiceProvider c)
        {
            return new WrapPanel();
        }

        // Category filter pill; shows and carries the bound item.
        public static object BuildRubroFilterButton(IServiceProvider c)
        {
            var root = GetRootView(c);

            var button = new Button();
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
        /// Null when the provider has no IRootObjectProvider or its root is not a SellView. Callers
        /// then skip wiring Click, and the button does nothing.
        /// </summary>
        private static SellView? GetRootView(IServiceProvider c) =>
            (c.GetService(typeof(IRootObjectProvider)) as IRootObjectProvider)?.RootObject as SellView;
    }
}

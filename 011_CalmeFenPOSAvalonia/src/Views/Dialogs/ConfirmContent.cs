using System;
using Avalonia;
using Avalonia.Controls;
using Avalonia.Layout;
using Avalonia.Media;

namespace CalmeFen.POS.Avalonia.Views.Dialogs;

/// <summary>
/// A title, a message and a row of buttons; closes with the index (int) of the button pressed.
/// </summary>
public class ConfirmContent : UserControl, IDialogContent
{
    public event Action<object> RequestClose;

    public ConfirmContent(string title, string message, params string[] buttons)
    {
        var row = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8, HorizontalAlignment = HorizontalAlignment.Right };
        for (int i = 0; i < buttons.Length; i++)
        {
            int index = i;
            var button = new Button { Content = buttons[i] };
            // The first button is the main choice.
            button.Classes.Add(i == 0 ? "primary" : "secondary");
            button.Click += (_, _) => RequestClose?.Invoke(index);
            row.Children.Add(button);
        }

        Content = new StackPanel
        {
            Spacing = 12,
            Margin = new Thickness(24),
            MinWidth = 360,
            MaxWidth = 520,
            Children =
            {
                new TextBlock { Text = title, FontWeight = FontWeight.SemiBold },
                new TextBlock { Text = message, TextWrapping = TextWrapping.Wrap },
                row,
            }
        };
    }
}

using System;
using System.Threading.Tasks;
using Avalonia;
using Avalonia.Controls;
using Avalonia.Layout;
using Avalonia.Media;

namespace CalmeFen.POS.Avalonia.Views.Dialogs;

/// <summary>
/// Overlay placed over a view: shows one dialog content on a card over a dimmed background until
/// the content asks to close.
/// </summary>
public class DialogHost : ContentControl
{
    public DialogHost()
    {
        IsVisible = false;
        Background = new SolidColorBrush(Color.FromArgb(0x99, 0, 0, 0));
        HorizontalContentAlignment = HorizontalAlignment.Center;
        VerticalContentAlignment = VerticalAlignment.Center;
    }

    /// <summary>
    /// Shows the content and ends with the result it closes with; a result that is not a T (null
    /// included) gives default(T).
    /// </summary>
    public Task<T> ShowAsync<T>(IDialogContent content)
    {
        var closed = new TaskCompletionSource<T>();
        Action<object> onClose = null;
        onClose = result =>
        {
            content.RequestClose -= onClose;
            Content = null;
            IsVisible = false;
            closed.TrySetResult(result is T value ? value : default);
        };
        content.RequestClose += onClose;

        // Shown before the content is attached, so the content can take the focus.
        IsVisible = true;
        var card = new Border { Child = (Control)content, Padding = new Thickness(0) };
        card.Classes.Add("card");
        Content = card;
        return closed.Task;
    }
}

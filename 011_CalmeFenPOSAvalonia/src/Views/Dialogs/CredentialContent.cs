/*
 * Builds a login prompt in code, with two text boxes and Cancel and Accept buttons whose clicks
 * raise RequestClose for the hosting dialog. Accept reads both boxes at the moment of the click,
 * so the result holds whatever they contain then, which may be empty.
 */
using System;
using Avalonia;
using Avalonia.Controls;
using Avalonia.Layout;
using Avalonia.Media;

namespace CalmeFen.POS.Avalonia.Views.Dialogs;

/// <summary>
/// Asks for a user and password; closes with a CredentialResult, or null when cancelled.
/// </summary>
public class CredentialContent : UserControl, IDialogContent
{
    public event Action<object> RequestClose;

    public CredentialContent(string message)
    {
        var user = new TextBox { PlaceholderText = "Usuario" };
        var password = new TextBox { PlaceholderText = "Contraseña", PasswordChar = '•' };
        // IsDefault lets Enter press Accept, and IsCancel on Cancel lets Escape close with null.
        var accept = new Button { Content = "Aceptar", IsDefault = true };
        accept.Classes.Add("primary");
        accept.Click += (_, _) => RequestClose?.Invoke(new CredentialResult { User = user.Text, Password = password.Text });
        var cancel = new Button { Content = "Cancelar", IsCancel = true };
        cancel.Classes.Add("secondary");
        cancel.Click += (_, _) => RequestClose?.Invoke(null);

        Content = new StackPanel
        {
            Spacing = 12,
            Margin = new Thickness(24),
            MinWidth = 360,
            Children =
            {
                new TextBlock { Text = message, TextWrapping = TextWrapping.Wrap, FontWeight = FontWeight.SemiBold },
                user,
                password,
                new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8, HorizontalAlignment = HorizontalAlignment.Right, Children = { cancel, accept } },
            }
        };
        // Focus waits for Loaded, when the box is attached and able to take it.
        Loaded += (_, _) => user.Focus();
    }
}

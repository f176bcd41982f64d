using System;

namespace CalmeFen.POS.Avalonia.Views.Dialogs;

/// <summary>
/// Content shown by a DialogHost; raising RequestClose closes the dialog with that result.
/// </summary>
public interface IDialogContent
{
    event Action<object> RequestClose;
}

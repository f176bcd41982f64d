/*
 * Common base that gives every view model ObservableObject's property-change notification.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace CalmeFen.POS.Avalonia.ViewModels
{
    public abstract class ViewModelBase : ObservableObject
    {
    }
}

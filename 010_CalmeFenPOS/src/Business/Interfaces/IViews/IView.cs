/*
 * Base contract shared by the presenter views: an IContext, confirm dialogs that answer through a
 * bool callback, info, alert and error messages, and two ways to close the window.
 */
using System;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface IView
    {
        IContext Context { get; }

        void ShowConfirm(string mensaje, Action<bool> callback, string title);
        void ShowConfirm(string mensaje, Action<bool> callback);
        void ShowInfo(string mensaje);
        void ShowAlert(string mensaje);
        void ShowError(Exception exception);
        void ShowError(string mensaje);
        void CloseAndAccept();
        void Close();
    }
}

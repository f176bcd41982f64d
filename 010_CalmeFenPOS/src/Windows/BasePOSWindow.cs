/*
 * Base window for the POS views. It centres itself, takes the shared context and the default font
 * size, and gives presenters a common way to show alerts, notices, errors and confirmations as
 * Telerik RadWindow dialogs. Derived windows assign Presenter, and the presenter drives them
 * through the IView members.
 */
using System;

//Librerias añadidas
using Telerik.Windows;
using Telerik.Windows.Controls;
using CalmeFen.POS;
using CalmeFen.POS.Business.Interfaces;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Business.Presenters;
using System.Windows;

namespace CalmeFen.POS.Windows
{
    public class BasePOSWindow : Window, IView
    {
        public BasePOSWindow()
        {
            this.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen;
            this.Context = CalmeFen.POS.General.GetContext();
            this.FontSize = CalmeFen.POS.General.K_DEFAULT_FONT_SIZE;
        }
        /// <summary>
        /// The setter is protected so derived windows can assign their presenter, as
        /// RetirosWindow's constructor does.
        /// </summary>
        public Presenter Presenter { get; protected set; }
        public CalmeFen.Interfaces.IContext Context { get; protected set; }
        
        public void ShowConfirm(string msg, System.Action<bool> callback)
        {
            this.ShowConfirm(msg, callback, "Confirmar");
        }
        public void ShowAlert(string message)
        {
            this.ShowMessage(message, "Alerta");
        }
        public void ShowInfo(string message)
        {
            this.ShowMessage(message, "Aviso");
        }
        public void ShowError(Exception exception)
        {
            this.ShowMessage(exception.Message, "Error");
            // The error is shown to the user first and then passed to the tracker.
            CalmeFen.POS.Business.Tracker.Instance.TrackError(exception);
        }
        public void ShowError(string mensaje)
        {
            this.ShowMessage(mensaje, "Error");
            CalmeFen.POS.Business.Tracker.Instance.TrackError(mensaje);
        }
        private void ShowMessage(string message, string title)
        {
            // Dispatcher.Invoke runs the dialog on the UI thread, so these helpers can be called
            // from other threads; the calling thread waits until the delegate has run.
            System.Windows.Application.Current.Dispatcher.Invoke(() =>
           {
               Telerik.Windows.Controls.RadWindow.Alert(new DialogParameters()
               {
                   Header = new System.Windows.Controls.ContentPresenter() { Content = title },
                   Content = new System.Windows.Controls.TextBlock() { Text = message, TextWrapping = System.Windows.TextWrapping.Wrap, Width = 250 },
                   Owner = this,
               });
           });
        }
        public void ShowConfirm(string msg, System.Action<bool> callback, string title)
        {
            System.Windows.Application.Current.Dispatcher.Invoke(() =>
            {
                Telerik.Windows.Controls.RadWindow.Confirm(new DialogParameters()
                {
                    Header = new System.Windows.Controls.ContentPresenter() { Content = title },
                    Content = new System.Windows.Controls.TextBlock() { Text = msg, TextWrapping = System.Windows.TextWrapping.Wrap, Width = 250 },
                    Closed = (sender, e) => { callback(e.DialogResult.HasValue ? e.DialogResult.Value : false); },
                    Owner = this,
                });
            });
        }

        public void CloseAndAccept()
        {
            // WPF allows setting DialogResult only on a window opened with ShowDialog and throws
            // InvalidOperationException otherwise; setting it also closes that window.
            this.DialogResult = true;
            this.Close();
        }

        void IView.Close()
        {
            this.Close();
        }
    }
}

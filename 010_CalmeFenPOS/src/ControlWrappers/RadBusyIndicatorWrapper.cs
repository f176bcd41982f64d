/*
 * Adapts a Telerik RadBusyIndicator to IBusyIndicator and IProgress. Each method sends its change
 * to the WPF application dispatcher, which lets background tasks such as the customer save drive
 * the indicator. The IsBusy property accesses the control directly and so belongs on the UI
 * thread.
 */
using DriversPOSCommon;
using System;
using System.Windows;
using CalmeFen.POS.Business.Interfaces.IViews;
using Telerik.Windows.Controls;
using static CalmeFen.POS.Business.Interfaces.IViews.IBusyIndicator;

namespace CalmeFen.POS.ControlWrappers
{
    public class RadBusyIndicatorWrapper : IBusyIndicator, IProgress
    {
        private RadBusyIndicator control;

        public RadBusyIndicatorWrapper(RadBusyIndicator control)
        {
            this.control = control;
        }

        public bool IsBusy 
        { 
            get
            {
                return control.IsBusy;
            }
            set
            {
                control.IsBusy = value;
            }
        }

        /// <summary>
        /// Invoke blocks the caller until the UI thread applies the change; percent becomes
        /// ProgressValue directly, for example 90 while the local customer is saved.
        /// </summary>
        public void InformProgress(string text, int percent)
        {
            Application.Current.Dispatcher.Invoke(() => {
                control.BusyContent = text;
                control.ProgressValue = percent;
            });
        }

        public void EndBusy()
        {
            Application.Current.Dispatcher.Invoke(() => {
                control.IsBusy = false;
            });
        }

        public void BeginBusy(string legend)
        {
            Application.Current.Dispatcher.Invoke(() => {
                control.IsBusy = true;
                control.BusyContent = legend;
            });
        }
    }
}

/*
 * Drives a WPF DispatcherTimer through ITimer, so ticks run on the dispatcher thread. Start
 * subscribes one action and sets the interval, and Stop halts the timer.
 */
using System;
using System.Windows.Threading;
using CalmeFen.POS.Business.Interfaces.IViews;

namespace CalmeFen.POS.ControlWrappers
{
    public class TimerWrapper : ITimer
    {
        private DispatcherTimer control;
        private EventHandler handler;

	    public TimerWrapper(DispatcherTimer control)
	    {
            this.control = control;    
	    }

        /// <summary>
        /// Subscription happens before the interval is set and the timer is started.
        /// </summary>
        public void Start(int segundos, Action<object,EventArgs> accion)
        {
            // Each Start replaces the previous handler, so the action fires once per tick.
            if (handler != null)
                control.Tick -= handler;
            handler = new EventHandler(accion);
            control.Tick += handler;
            // The interval is in whole seconds; for example, 90 gives a tick every minute and a
            // half.
            control.Interval = new TimeSpan(0, 0, segundos);
            control.Start();
        }

        /// <summary>
        /// Stop leaves the handler subscribed; the next Start removes it before adding the new one.
        /// </summary>
        public void Stop()
        {
            control.Stop();
        }
    }
}

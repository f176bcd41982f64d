/*
 * Abstracts a timer started with an interval in seconds and a handler.
 */
using System;

namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface ITimer : IControl
    {
        void Start(int segundos, Action<object, EventArgs> accion);
        void Stop();
    }
}

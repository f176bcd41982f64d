/*
 * Electronic-payment row for a cash close. It carries an entered amount, a system amount and a
 * difference, and can raise PropertyChanged through NotifyPropertyChanged. The difference is a
 * stored field, not one computed from the other two amounts.
 */
using CalmeFen.Interfaces;
using Newtonsoft.Json;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace CalmeFen.POS.Model
{
    public class CobElectrCierreDeCaja : INotifyPropertyChanged
    {
        public long ELEC_ID { get; set; }
        public string ELEC_NOMBRE { get; set; }
        public decimal? ELEC_IMPORTE { get; set; }
        public decimal? ELEC_IMPORTE_SISTEMA { get; set; }
        public decimal? ELEC_IMPORTE_DIFERENCIA { get; set; }
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// CallerMemberName fills propertyName with the calling member's name, and the
        /// null-conditional invoke skips raising the event when no handler is attached. None of the
        /// auto-properties call this method, so setting them raises nothing.
        /// </summary>
        private void NotifyPropertyChanged([CallerMemberName] String propertyName = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        public bool Equals(IInstance o, bool recursive)
        {
            throw new NotImplementedException();
        }

        public void FillFromDynamics(IContext context, dynamic data, RepoInstanceBag repoInstances)
        {
            throw new NotImplementedException();
        }
    }

}

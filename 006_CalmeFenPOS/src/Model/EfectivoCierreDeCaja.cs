/*
 * Models one row of a cash count at register close: how many notes or coins of one denomination
 * are present, their face value, and the line amount as the product of the two. It implements
 * INotifyPropertyChanged so a bound view refreshes the amount when the count changes.
 */
namespace CalmeFen.POS.Model 
{
    using System;
    using System.ComponentModel;
    using System.Runtime.CompilerServices;

    using CalmeFen.Interfaces;
    using Newtonsoft.Json;

    public class EfectivoCierreDeCaja : INotifyPropertyChanged
    {
        private decimal _cantidad;

        public decimal EFEC_CANTIDAD
        {
            get { return _cantidad; }
            set
            {
                _cantidad = value;
                NotifyPropertyChanged();
                // EFEC_IMPORTE has no setter of its own, so this notice is what tells bindings the
                // product changed. For example, a count of 3 at a face value of 100 shows 300.
                NotifyPropertyChanged("EFEC_IMPORTE");
            }
        }
        public decimal EFEC_IMPORTE_BILLETE { get; set; }
        public string EFEC_IMPORTE_DENOMINACION { get; set; }
        public decimal EFEC_IMPORTE { get { 
                
                return this.EFEC_CANTIDAD * this.EFEC_IMPORTE_BILLETE; 
            } }

        public event PropertyChangedEventHandler PropertyChanged;


        private void NotifyPropertyChanged([CallerMemberName] String propertyName = "")
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}

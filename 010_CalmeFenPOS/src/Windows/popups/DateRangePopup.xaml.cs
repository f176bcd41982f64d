/*
 * Shows two date pickers that both start at today; the getters return the picked dates only after
 * the accept button has closed the window, and null otherwise.
 */
using System;
using System.Windows;

namespace CalmeFen.POS.Windows.popups
{
    /// <summary>
    /// Asks for a date range. Both dates are null unless the user accepts.
    /// </summary>
    public partial class DateRangePopup : Window
    {
        /// <summary>
        /// Only the accept button sets this, so the getters should be read once the window has
        /// closed.
        /// </summary>
        private bool aceptado;

        public DateRangePopup()
        {
            InitializeComponent();
            txtDesde.SelectedDate = DateTime.Today;
            txtHasta.SelectedDate = DateTime.Today;
        }

        public DateTime? GetFechaDesde()
        {
            return aceptado ? txtDesde.SelectedDate : null;
        }

        public DateTime? GetFechaHasta()
        {
            return aceptado ? txtHasta.SelectedDate : null;
        }

        private void butAceptar_Click(object sender, RoutedEventArgs e)
        {
            aceptado = true;
            Close();
        }
    }
}

/*
 * Confirmation dialog for a cancellation: the caller shows it and then reads anular, which is set
 * to true only by the confirm button; Cancelar sets it to false, and closing the window any other
 * way leaves its previous value.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace CalmeFen.POS.Windows
{
    /// <summary>
    /// Interaction logic for ConfirmarAnular.xaml
    /// </summary>
    public partial class ConfirmarAnular : Window
    {
        public String userName;
        public String password;
        public decimal? porcentaje;
        public bool anular;
        public ConfirmarAnular()
        {
            InitializeComponent();
        }

        private void butCancelar_Click(object sender, RoutedEventArgs e)
        {
            anular = false;
            Close();
        }

        private void butAnular_Click(object sender, RoutedEventArgs e)
        {
            anular = true;
            Close();
        }
    }
}

/*
 * Credential dialog. It takes a title and subtitle, returns the entered user name and password in
 * public fields with single quotes removed, and sets cancelar only from its cancel button.
 */
using System.Windows;
using System;



namespace CalmeFen.POS.Windows
{
    /// <summary>
    /// Lógica de interacción para PasswordPopup.xaml
    /// </summary>
    public partial class PasswordPopup : Window
    {
        public string userName;
        public string password;
        public bool cancelar = false;
        string mTitulo;
        string mSubtitulo;
        /// <summary>
        /// The texts are kept in fields and applied on activation, after InitializeComponent has
        /// created the text blocks.
        /// </summary>
        public PasswordPopup(string titulo, string subtitulo)
        {
            mTitulo = titulo;
            mSubtitulo = subtitulo;
            InitializeComponent();
        }

        private void Button_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            DoLogin();
        }

        private void DoLogin()
        {
            // Closing the window any other way than these buttons leaves userName and password
            // null and cancelar false.
            userName = txtUser.Text.Replace("'", "");
            password = txtPassword.Password.Replace("'", "");
            this.Close();
        }
        
        private void Button_Click_Cancelar(object sender, System.Windows.RoutedEventArgs e)
        {
            cancelar = true;
            this.Close();
        }


        /// <summary>
        /// Activated fires each time the window gains focus, so the same texts are reassigned on
        /// every activation.
        /// </summary>
        private void Window_Activated(object sender, EventArgs e)
        {
              this.txtTitulo.Text = mTitulo;
              this.txtSubtitulo.Text = mSubtitulo;  
        }
    }
}

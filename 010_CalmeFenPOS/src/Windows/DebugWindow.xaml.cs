using System.Windows;
using System.Windows.Controls;

namespace CalmeFen.POS.Windows
{
    /// <summary>
    /// Interaction logic for DebugWindow.xaml
    /// </summary>
    public partial class DebugWindow : System.Windows.Window
    {
        /// <summary>
        /// Window with no content or behaviour of its own.
        /// </summary>
        public DebugWindow()
        {
            InitializeComponent();
        }
    }
}

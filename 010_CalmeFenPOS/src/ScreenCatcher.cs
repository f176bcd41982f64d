using System.Drawing;
using CalmeFen.POS.Business.Interfaces;

namespace CalmeFen.POS
{
    /// <summary>
    /// Takes a picture of the primary screen, attached by the Tracker to the errors it reports.
    /// </summary>
    public class ScreenCatcher : IScreenCatcher
    {
        public Image Capture()
        {
            Rectangle bounds = System.Windows.Forms.Screen.PrimaryScreen.Bounds;
            Bitmap captura = new Bitmap(bounds.Width, bounds.Height);
            using (Graphics g = Graphics.FromImage(captura))
            {
                g.CopyFromScreen(bounds.Location, Point.Empty, bounds.Size);
            }
            return captura;
        }
    }
}

/*
 * Contract for capturing the screen and returning it as an image.
 */
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Business.Interfaces
{
    public interface IScreenCatcher
    {
        System.Drawing.Image Capture();
    }
}

using DriversPOSCommon;

namespace CalmeFen.POS.Windows
{
    // Receptor de progreso que ignora todos los avisos.
    internal class NoProgress : IProgress
    {
        public void InformProgress(string text, int percent) { }
    }
}

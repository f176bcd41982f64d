using DriversPOSCommon;
using System.Collections.Generic;

namespace CalmeFen.POS.Core.Model
{
    public class SynchParams
    {
        public IProgress progress = null;
        public bool showErrors = true;
        public IList<string> forceSyncronize = null; // si viene seteado, se van a sincronizar si o si los entityNames almacenados en la lista.
    }
}

/*
 * Holds one shared, replaceable RepDescuentisYRecargoTarjeta instance for all callers.
 */
using CalmeFen.POS.Model;
using CalmeFen.Libs;
using System.Data.Common;
using CalmeFen.Interfaces;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Model;

namespace CalmeFen.POS.Repository
{    
    public class HelperAbstract
    {
        static IRepDescuentisYRecargoTarjeta _repDescuentisYRecargoTarjeta;
        public static IRepDescuentisYRecargoTarjeta RepDescuentisYRecargoTarjeta
        {
            get
            {
                // Created on the first read when none was set, so assigning null through the
                // setter makes the next read build a fresh RepDescuentosYRecargosTarjeta.
                if (_repDescuentisYRecargoTarjeta == null)
                {
                    _repDescuentisYRecargoTarjeta = new RepDescuentosYRecargosTarjeta();
                }
                return _repDescuentisYRecargoTarjeta;
            }
            set
            {
                _repDescuentisYRecargoTarjeta = value;
            }
        }
    }
}

/*
 * Caches the branch id of the configured point of sale in a static field, loading it from the
 * local PuntoVenta record on first use. GetSucursalId throws when the record is missing, while
 * GetNullableSucursalId returns null instead. Both fill the same cache, which stays until Reset
 * clears it.
 */
using Newtonsoft.Json.Linq;
using CalmeFen.Interfaces;
using CalmeFen.POS.Core.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Core.Services
{
    public static class SucursalService
    {
        /// <summary>
        /// Shared by both getters and by every caller. Once set, later calls return it whatever
        /// context or configuration they pass.
        /// </summary>
        private static long? sucursalId = null;

        public static long GetSucursalId(IContext context, ClientConfiguration clientConfiguration)
        {
            if (sucursalId == null)
            {
                RepPuntoVenta repPV = new RepPuntoVenta();
                PuntoVenta pv = (PuntoVenta)repPV.GetInstance(context, clientConfiguration.PuntoDeVentaId, false);

                if (pv == null)
                {
                    throw new System.Exception($"No se encontró el PV {clientConfiguration.PuntoDeVentaId} en la base local");
                }
                else
                {
                    sucursalId = pv.SUCU_ID_SUCU;
                }
            }
            return sucursalId.Value;
        }

        public static long? GetNullableSucursalId(IContext context, ClientConfiguration clientConfiguration)
        {
            if (sucursalId == null)
            {
                RepPuntoVenta repPV = new RepPuntoVenta();
                PuntoVenta pv = (PuntoVenta)repPV.GetInstance(context, clientConfiguration.PuntoDeVentaId, false);

                if (pv == null)
                {
                    // A missing record is not cached, so the next call queries again.
                    return null;
                }
                else
                {
                    sucursalId = pv.SUCU_ID_SUCU;
                }
            }
            return sucursalId.Value;
        }

        /// <summary>
        /// Forces the next getter call to read the point of sale again.
        /// </summary>
        public static void Reset()
        {
            sucursalId = null;
        }
    }
}

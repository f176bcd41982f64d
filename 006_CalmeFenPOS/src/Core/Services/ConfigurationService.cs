/*
 * Loads, validates and saves the POS client configuration, which lives in the local file cache
 * under the key "client_configuration". ValidateConfiguration checks only the values themselves,
 * while ValidateConfigurationWithDB adds lookups against the database for the point of sale, stock
 * locations, cash registers and invoice types. Save writes the configuration only when the value
 * checks pass, then resets what was built from the old configuration: the branch service, the
 * shared ClientConfiguration instance and the database manager.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Core.Services
{
    public static class ConfigurationService
    {
        public const string CacheKey = "client_configuration";

        public static bool TryLoad(IContext context, out ClientConfiguration configuration)
        {
            return FileSystemManager.TryGetFileCache(CacheKey, out configuration, context, false);
        }

        public static List<string> Save(ClientConfiguration conf, IContext context, string rootPath)
        {
            // Only the value checks run before saving; the database lookups in
            // ValidateConfigurationWithDB do not.
            List<string> errors = ValidateConfiguration(conf);
            if (errors.Count == 0)
            {
                FileSystemManager.SaveLocalFileCache(CacheKey, conf, context);
                // The cached branch is reset and the new configuration is published before a new
                // DatabaseManager is constructed, so that construction sees the new settings.
                SucursalService.Reset();
                SingletonPOS<ClientConfiguration>.SetInstance(conf);
                DatabaseManager.ResetInstance();
                DatabaseManager dbManager = new DatabaseManager(rootPath, conf, context);
            }
            return errors;
        }

        public static List<string> ValidateConfiguration(ClientConfiguration conf)
        {
            List<string> errors = new List<string>();

            // TipoDeVista must be one of caja, vendedor or comandera, in any case, and must be
            // non-null, since it is lower-cased here.
            if (!new string[] { "caja", "vendedor", "comandera" }.Contains(conf.TipoDeVista.ToLower()))
                errors.Add("La configuración no tiene un tipo de Vista válido");

            // Zero counts as unset for both SchemaId and PuntoDeVentaId.
            if (conf.SchemaId == 0)
                errors.Add("SchemaId inválido");

            if (conf.PuntoDeVentaId == 0)
                errors.Add("PuntoDeVentaId inválido");

            if (string.IsNullOrEmpty(conf.Driver1))
                errors.Add("Driver1 no definido");

            if (conf.TipoDeVista.ToLower() == "comandera")
            {
                //si es comandera tenemos que definir el driver y los tipo de facturas que corresponden a esa sola impresora (no la fiscal)
                if (!conf.TipoDeFacturaId2.HasValue)
                    errors.Add("Si es Comandera debe especificarse el TipoDeFacturaId2");

                if (string.IsNullOrEmpty(conf.Driver2))
                    errors.Add("Si es Comandera debe especificarse el Driver2");
            }

            // Cajas and CajaId are alternatives. A non-empty Cajas together with a non-zero CajaId
            // is rejected, and a non-empty Cajas needs an entry keyed by
            // HelperCobro.K_MONEDA_DEFAULT. For example, an empty Cajas with CajaId 3 passes, but
            // Cajas holding only the default currency with CajaId 3 fails.
            if ((conf.Cajas != null) && (conf.Cajas.Keys.Count() > 0) && (conf.CajaId != 0))
            {
                errors.Add("No se puede definir la opción \"CajaId\" junto con la opción \"Cajas\".");
            }

            if ((conf.Cajas != null) && (conf.Cajas.Keys.Count() > 0) && (!conf.Cajas.Keys.Contains(HelperCobro.K_MONEDA_DEFAULT)))
            {
                errors.Add("No se configuró ninguna caja en Pesos (" + HelperCobro.K_MONEDA_DEFAULT + ").");
            }

            if ((conf.Cajas == null) || (conf.Cajas.Keys.Count() == 0))
            {
                if (conf.CajaId == 0)   //recordar que el único mandatayorio es el de "CajaId > POS.config" o el de "Cajas > POS.config"
                    errors.Add("No hay cajas especificadas.");
            }

            // DbServer is required only for the SQL Server engine.
            if (conf.DbEngine == DbEngine.SQLSERVER && string.IsNullOrEmpty(conf.DbServer))
                errors.Add("Si es SQL Server tiene que especificarse el DbServer");

            return errors;
        }

        public static List<string> ValidateConfigurationWithDB(ClientConfiguration conf, IContext context)
        {
            // Builds on the value checks and keeps adding to the same list, so the caller receives
            // every problem at once rather than only the first.
            List<string> errors = ValidateConfiguration(conf);

            // An empty DatabasePath passes CheckDbPath; only a non-empty path to a missing
            // directory fails.
            if (CheckDbPath(conf) == false)
                errors.Add("No existe la ruta a la base de datos (" + conf.DatabasePath + " ).");

            RepPuntoVenta repositoryPtoVenta = new RepPuntoVenta();
            PuntoVenta pto = (PuntoVenta)repositoryPtoVenta.GetInstance(context, conf.PuntoDeVentaId);
            // The stock-location and electronic-point checks run only when the point of sale
            // exists and has a branch. The branch id used for stock comes from SucursalService
            // rather than directly from pto.
            if (pto == null)
                errors.Add("El Punto de venta definido en el config (" + conf.PuntoDeVentaId + " ) no existe");
            else if (!pto.SUCU_ID_SUCU.HasValue)
                errors.Add("El Punto de venta definido en el config (" + conf.PuntoDeVentaId + " ) no tiene sucursal");
            else
            {
                /*
                EL STOCK COMO ESTA AHORA NO FUNCIONA PORQUE AUNQUE EL STOCK SE RELACIONA CON LA SUCURSAL!!!
                PERO DEBEMOS CONSIDERAR QUE LA LA UBICACION ACTUAL SE RELACIONA DIRECTAMNENTE CON EL PUNTO DE VENTA
                POR ESO ES QUE REVISAMOS QUE LA UBICACION SEA DE LA SUCURSAL...
                */
                IEnumerable<UbicacionStock> locations = RepUbicacionPorSucursal.GetAllUbicacionStockInSucursal(SucursalService.GetSucursalId(context, conf), context);
                // Having no stock location is an error unless NoValidaStock is set. An electronic
                // point of sale accepts only the "FAKE" driver as Driver1.
                if (locations == null || !locations.Any())
                {
                    if (!conf.NoValidaStock)
                        errors.Add("no hay ninguna ubicación de stock para esta sucursal");
                }

                if (pto.PUVE_ELECTRONICO && conf.Driver1 != "FAKE")
                    errors.Add("No se puede configurar una impresora fiscal en un punto de venta electrónico.");
            }

            RepCaja repoCaja = new RepCaja();
            // Each cash register id listed in Cajas must exist; without Cajas, CajaId is checked
            // instead.
            if (conf.Cajas != null && conf.Cajas.Keys.Count > 0)
            {
                foreach (int id in conf.Cajas.Values)
                {
                    if (repoCaja.GetInstance(context, id) == null)
                        errors.Add("La caja definida en el config (" + id + " ) no existe");
                }
            }
            else
            {
                if (repoCaja.GetInstance(context, conf.CajaId) == null)
                    errors.Add("La caja definida en el config (" + conf.CajaId + " ) no existe");
            }

            if (!conf.TipoDeFacturaId.HasValue)
                errors.Add("No está definido un tipo de factura default (TipoDeFacturaId)");
            else
            {
                RepTipoDeFactura repoTipoDeFactura = new RepTipoDeFactura();
                TipoDeFactura tipF = (TipoDeFactura)repoTipoDeFactura.GetInstance(context, conf.TipoDeFacturaId.Value);
                // TiposDeFacturasPermitidos is a comma-separated list of invoice type names,
                // trimmed before each is compared with the default type's TIFA_NOMBRE. For
                // example, "A, B" allows "A" and "B".
                if (!conf.TiposDeFacturasPermitidos.Split(',')
                    .Any(s => tipF.TIFA_NOMBRE == s.Trim()))
                {
                    errors.Add("El tipo de Factura Default no está entre los tipo de facturas permitidos");
                }
            }

            // The manual point of sale is optional and is checked only when it is set.
            if (conf.PuntoDeVentaManualId != null)
            {
                RepPuntoVenta repoPuntoVenta = new RepPuntoVenta();
                PuntoVenta pv = (PuntoVenta)repoPuntoVenta.GetInstance(context, conf.PuntoDeVentaManualId.Value);
                if (pv == null)
                    errors.Add("No se encontró el punto de venta manual");
            }
            return errors;
        }

        public static bool CheckDbPath(ClientConfiguration conf)
        {
            if (!string.IsNullOrEmpty(conf.DatabasePath) && !Directory.Exists(conf.DatabasePath))
                return false;

            return true;
        }
    }
}

/*
 * Handles prepaid discount cards looked up by code. The discount is TACC_DESCUENTO percent of the
 * sale amount and is paid from the card's TACC_MONTO balance. Each public method loads the card
 * afresh through GetByCodigo, which throws if no card has that code.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using CalmeFen.Libs;
using CalmeFen.POS.App_GlobalResources;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Helpers
{
    public class HelperTarjetaConCarga
    {
        public bool ValidarSaldo(IContext context, string codigoTarjeta, decimal monto)
        {
            var tarjeta = GetByCodigo(codigoTarjeta, context);
            // With a sale of 200 and a 10 percent discount, the card must hold at least 20.
            return tarjeta.TACC_MONTO >= (monto * tarjeta.TACC_DESCUENTO / 100);
        }
        public void DescontarSaldo(IContext context, string codigoTarjeta, decimal monto)
        {
            var tarjeta = GetByCodigo(codigoTarjeta, context);
            tarjeta.TACC_MONTO = (tarjeta.TACC_MONTO - (monto * tarjeta.TACC_DESCUENTO / 100));
            // Persists the new balance at once. No balance check happens here, so ValidarSaldo
            // belongs before this call.
            RepTarjetaConCarga.SaveInstance(tarjeta, context, false);
        }
        public decimal CalcularTotalConDescuento(IContext context, string codigoTarjeta, decimal monto)
        {
            var tarjeta = GetByCodigo(codigoTarjeta, context);
            decimal triggerDeTarjetaMont = monto * tarjeta.TACC_DESCUENTO / 100;
            // devuelve el total con descuento si el saldo de la tarjeta alcanza para cubrirlo
            if (triggerDeTarjetaMont <= tarjeta.TACC_MONTO)
            {
                return monto - triggerDeTarjetaMont;
            }
            else
            {
                // When the balance falls short, the whole balance is taken off: a sale of 200 at
                // 10 percent with a balance of 15 gives 185.
                return monto - tarjeta.TACC_MONTO;
            }
        }

        public decimal GetPorcientoDescuento(IContext context, string codigoTarjeta)
        {
            var tarjeta = GetByCodigo(codigoTarjeta, context);

            // Returns a fraction, not a percent: 10 becomes 0.1.
            return tarjeta.TACC_DESCUENTO / 100;
        }

        private TarjetaConCarga GetByCodigo(string codigo, IContext context)
        {
            List<DbParameter> parameters = new List<DbParameter>();
            parameters.Add(DatabaseAccess.CreateParameterString("CODIGO", codigo));
            var instances = RepTarjetaConCarga.GetInstances(context, "TACC_CODIGO = @CODIGO", parameters);
            if (instances.Count() == 0)
            {
                throw new Exception("No existe tarjeta con el numero ingresado.");
            }
            // If several cards share the code, the first one returned is used.
            return instances.FirstOrDefault();
        }
    }
}

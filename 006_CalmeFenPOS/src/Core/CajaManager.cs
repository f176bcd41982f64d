/*
 * Records a cash withdrawal from the register. RealizarRetiro reads the current totals per payment
 * method and hands them to RealizarRetiroContextLess. That method saves a DepositoORetiro row and
 * then one negative cash movement for the amount. When tickets are withdrawn as well,
 * RetirarTickets saves one negative movement for each non-cash total. The caller gets back every
 * movement saved, cash movement first.
 */
using System;
using System.Collections.Generic;
using CalmeFen.Libs;
using CalmeFen.Interfaces;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Core
{
    public class CajaManager
    {
        //---------------------------------------------------------------------------------------------------
        public static IEnumerable<RegistroMovimientoCaja> RealizarRetiro(long idCajaDestino, decimal monto, string observaciones, bool retiroDeTickets, IContext context)
        {
            RepRegistroMovimientoCaja repRMC = new RepRegistroMovimientoCaja(context);
            // The totals are read before anything is saved, so the movements this withdrawal
            // writes are not counted in them.
            IEnumerable<RegistroMovimientoCaja> resumenRegistroMovimientoCaja = repRMC.GetTotalByPaymentMethod();
            return RealizarRetiroContextLess(idCajaDestino, monto, observaciones, retiroDeTickets, context, resumenRegistroMovimientoCaja);
        }
        //---------------------------------------------------------------------------------------------------
        public static IEnumerable<RegistroMovimientoCaja> RealizarRetiroContextLess(long idCajaDestino, decimal monto, string observaciones, bool retiroDeTickets, IContext context, IEnumerable<RegistroMovimientoCaja> resumenRegistroMovimientoCaja)
        {
            // Multiplier that turns amounts into outflows; a monto of 500 is stored as
            // COBR_TOTAL_A_PAGAR -500.
            int direccion = -1;
            RepRegistroMovimientoCaja repRMC = new RepRegistroMovimientoCaja(context);
            List<RegistroMovimientoCaja> resul = new List<RegistroMovimientoCaja>();

            // The source register is the configured default register, and the destination is the
            // caller's idCajaDestino.
            DepositoORetiro retiro = new DepositoORetiro()
            {
                CAJA_ID_CAJA = (long)HelperCobro.GetCajaIdDefault(SingletonPOS<ClientConfiguration>.Instance),
                CAJA_ID_CADE = idCajaDestino,
                DEOR_FECHA = DateTime.Now,
                DEOR_MONTO = monto,
                DEOR_OBSERVACIONES = observaciones,
                DEOR_TIPO = "Retiro",
                DEOR_RETIRO_DE_TICKETS = retiroDeTickets
            };
            RepDepositoORetiro repDepORRet = new RepDepositoORetiro(context);
            // The withdrawal document is saved before its cash movement is written.
            repDepORRet.SaveInstance(retiro);

            RegistroMovimientoCaja rmc = new RegistroMovimientoCaja()
            {
                COBR_TOTAL_A_PAGAR = direccion * retiro.DEOR_MONTO,
                COBR_FECHA = DateTime.Now,
                COBR_FORMA_DE_PAGO = HelperCobro.K_PAGO_EFECTIVO,
                COBR_LOGIN = context.login,
                COBR_ARTICULOS = "Retiro"
            };
            repRMC.SaveInstance(rmc);
            resul.Add(rmc);

            // A null flag counts as false, so no ticket movements are written.
            if (retiro.DEOR_RETIRO_DE_TICKETS.GetValueOrDefault())
            {
                // Ticket movements are appended after the cash movement, so the returned list
                // keeps that order.
                resul.AddRange(RetirarTickets(resumenRegistroMovimientoCaja, context)) ;
            }
            return resul;
        }
        //---------------------------------------------------------------------------------------------------
        public static List<RegistroMovimientoCaja> RetirarTickets(IEnumerable<RegistroMovimientoCaja> resumenRegistroMovimientoCaja, IContext context)
        {
            int direccion = -1;
            List<RegistroMovimientoCaja> res = new List<RegistroMovimientoCaja>(); //Resultado
            foreach (RegistroMovimientoCaja r in resumenRegistroMovimientoCaja)
            {   
                // Cash and return (K_DEVOLUCION) totals are skipped; cash leaves through the monto
                // movement written by the caller.
                if (r.COBR_FORMA_DE_PAGO != HelperCobro.K_PAGO_EFECTIVO && r.COBR_FORMA_DE_PAGO != CobroManager.K_DEVOLUCION)
                {
                    RegistroMovimientoCaja rmc = new RegistroMovimientoCaja()
                    {
                        COBR_TOTAL_A_PAGAR = direccion * r.COBR_TOTAL_A_PAGAR,
                        COBR_FECHA = DateTime.Now,
                        COBR_FORMA_DE_PAGO = r.COBR_FORMA_DE_PAGO,
                        COBR_LOGIN = context.login,
                        COBR_ARTICULOS = "Retiro"
                    };
                    // This repository is built without a context, so the context is passed to
                    // SaveInstance instead.
                    RepRegistroMovimientoCaja repRegMovCaja = new RepRegistroMovimientoCaja();
                    repRegMovCaja.SaveInstance(rmc, context);
                    res.Add(rmc);
                }
            }
            return res;
        }
    }
}

using System;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Core.Services
{
    /// <summary>
    /// Lógica de negocio del cierre de caja: validaciones, totales y persistencia.
    /// </summary>
    public static class CierreDeCajaService
    {
        /// <summary>
        /// Denominaciones de efectivo estándar, con su leyenda visible en pantalla.
        /// </summary>
        public static List<EfectivoCierreDeCaja> DenominacionesDefault()
        {
            return new List<EfectivoCierreDeCaja>
            {
                new EfectivoCierreDeCaja() { EFEC_IMPORTE_BILLETE = 5, EFEC_IMPORTE_DENOMINACION = "$5,-" },
                new EfectivoCierreDeCaja() { EFEC_IMPORTE_BILLETE = 10, EFEC_IMPORTE_DENOMINACION = "$10,-" },
                new EfectivoCierreDeCaja() { EFEC_IMPORTE_BILLETE = 20, EFEC_IMPORTE_DENOMINACION = "$20,-" },
                new EfectivoCierreDeCaja() { EFEC_IMPORTE_BILLETE = 50, EFEC_IMPORTE_DENOMINACION = "$50,-" },
                new EfectivoCierreDeCaja() { EFEC_IMPORTE_BILLETE = 100, EFEC_IMPORTE_DENOMINACION = "$100,-" },
                new EfectivoCierreDeCaja() { EFEC_IMPORTE_BILLETE = 200, EFEC_IMPORTE_DENOMINACION = "$200,-" },
                new EfectivoCierreDeCaja() { EFEC_IMPORTE_BILLETE = 500, EFEC_IMPORTE_DENOMINACION = "$500,-" },
                new EfectivoCierreDeCaja() { EFEC_IMPORTE_BILLETE = 1000, EFEC_IMPORTE_DENOMINACION = "$1000,-" },
                new EfectivoCierreDeCaja() { EFEC_IMPORTE_BILLETE = 2000, EFEC_IMPORTE_DENOMINACION = "$2000,-" },
                new EfectivoCierreDeCaja() { EFEC_IMPORTE_BILLETE = 10000, EFEC_IMPORTE_DENOMINACION = "$10000,-" },
                new EfectivoCierreDeCaja() { EFEC_IMPORTE_BILLETE = 20000, EFEC_IMPORTE_DENOMINACION = "$20000,-" },
                new EfectivoCierreDeCaja() { EFEC_IMPORTE_BILLETE = 1, EFEC_IMPORTE_DENOMINACION = "Monedas (total en $)" },
            };
        }

        public static CierreDeCaja CrearNuevo(IContext context,
                                              ClientConfiguration clientConfiguration,
                                              DateTime fecha)
        {
            return new CierreDeCaja()
            {
                CAJA_ID_CAJA = HelperCobro.GetCajaIdDefault(clientConfiguration),
                CIDC_LOGIN = context.login,
                CIDC_FECHA_HORA = fecha
            };
        }

        public static decimal TotalEfectivo(IEnumerable<EfectivoCierreDeCaja> billetes)
        {
            return billetes?.Sum(b => b.EFEC_IMPORTE) ?? 0m;
        }

        public static decimal TotalCobrosElectronicos(IEnumerable<CobElectrCierreDeCaja> cobros)
        {
            return cobros?.Sum(c => c.ELEC_IMPORTE ?? 0m) ?? 0m;
        }

        /// <summary>
        /// Vuelca el conteo de efectivo y de cobros electrónicos en la listas que
        /// el cierre usa para persistir el detalle por denominación.
        /// </summary>
        public static void ActualizarConteo(
            CierreDeCaja cdc,
            IEnumerable<EfectivoCierreDeCaja> billetes,
            IEnumerable<CobElectrCierreDeCaja> cobros,
            long? monedaId = null)
        {
            cdc.Billetes = billetes.Select(b => new BilletesDeCierre()
            {
                BIDC_DENOMINACION = b.EFEC_IMPORTE_BILLETE,
                BIDC_CANTIDAD = b.EFEC_CANTIDAD,
                MONE_ID_MONE = monedaId
            }).ToList();

            cdc.Tarjetas = cobros.Select(c => new ComprobTarjeta()
            {
                CDCE_ID_CDCE = c.ELEC_ID,
                COTA_IMPORTE = c.ELEC_IMPORTE
            }).ToList();

            cdc.TOTAL_EFECTIVO = TotalEfectivo(billetes);
            cdc.TOTAL_COB_ELEC = TotalCobrosElectronicos(cobros);
        }

        /// <summary>
        /// Guarda un conteo de efectivo intermedio (sin cerrar la caja).
        /// </summary>
        public static void GuardarArqueo(CierreDeCaja cdc, IContext context)
        {
            cdc.CIDC_CERRADA = false;
            cdc.CIDC_TIPO_DE_ACCION = "Arqueo";

            RepCierreDeCaja repository = new RepCierreDeCaja();
            repository.SaveInstance(cdc, context, false);
        }

        /// <summary>
        /// Resumen por medio de pago con el importe registrado por el sistema y,
        /// si se lo informó, el importe contado en el arqueo.
        /// </summary>
        public static List<ResumenMetodoPago> ObtenerComparacion(IContext context,
                                                                  IDictionary<string, decimal> contadoPorMedioDePago)
        {
            RepRegistroMovimientoCaja repository = new RepRegistroMovimientoCaja(context);
            List<ResumenMetodoPago> resumen = repository.GetResumenPorMediosDePago().ToList();

            foreach (ResumenMetodoPago medioDePago in resumen)
            {
                if (!contadoPorMedioDePago.TryGetValue(medioDePago.MetodoDePago, out decimal contado))
                    contado = 0m;
                medioDePago.ImporteArqueo = contado;
            }

            return resumen;
        }

        /// <summary>
        /// Deja asentado el ajuste entre el efectivo contado y el que registró el
        /// sistema, para que el total del turno cierre contra el conteo real.
        /// </summary>
        public static void RegistrarDiferenciaEfectivo(decimal contado,
                                                       decimal sistema,
                                                       IContext context)
        {
            decimal diferencia = contado - sistema;
            if (diferencia == 0)
                return;

            RegistroMovimientoCaja ajuste = new RegistroMovimientoCaja()
            {
                COBR_TOTAL_A_PAGAR = diferencia,
                COBR_FECHA = DateTime.Now,
                COBR_FORMA_DE_PAGO = HelperCobro.K_PAGO_EFECTIVO,
                COBR_LOGIN = context.login,
                COBR_ARTICULOS = diferencia < 0 ? "Retiro" : "Depósito",
            };

            RepRegistroMovimientoCaja repository = new RepRegistroMovimientoCaja(context);
            repository.SaveInstance(ajuste);
        }

        /// <summary>
        /// Cierra la caja: registra el cierre y, de corresponder, retira los
        /// tickets emitidos. Devuelve false si el cierre falla.
        /// </summary>
        /// <param name="cdc">Conteo y medios de pago del turno.</param>
        /// <param name="totalEfectivoSistema">Efectivo que registró el sistema.</param>
        /// <param name="totalTarjetasSistema">Cobros electrónicos del sistema.</param>
        /// <param name="retirarTickets">Si corresponde retirar los tickets emitidos.</param>
        public static bool CerrarCaja(CierreDeCaja cdc,
                                      IContext context,
                                      ClientConfiguration clientConfiguration,
                                      decimal totalEfectivoSistema,
                                      decimal totalTarjetasSistema,
                                      bool retirarTickets)
        {
            if (!CajaOperationsService.CerrarCaja(context, clientConfiguration))
                return false;

            cdc.CIDC_CERRADA = true;
            cdc.CIDC_TIPO_DE_ACCION = "Cerrar Caja";
            cdc.CIDC_IMPORTE_EFECTIVO_SIS = totalEfectivoSistema;
            cdc.CIDC_IMPORTE_TARJETAS_SIS = totalTarjetasSistema;

            if (retirarTickets)
            {
                RepRegistroMovimientoCaja repository = new RepRegistroMovimientoCaja();
                CajaManager.RetirarTickets(repository.GetTotalByPaymentMethod(context), context);
            }

            RepCierreDeCaja repCierre = new RepCierreDeCaja();
            repCierre.SaveInstance(cdc, context, false);

            return true;
        }
    }
}

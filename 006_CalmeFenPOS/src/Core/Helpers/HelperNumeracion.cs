/*
 * Gives a sale order its invoice or credit note number and records that number as the last one
 * used for the invoice type and point of sale. The counter row is looked up by those two ids and
 * created in memory when absent. It is then updated and saved, and a log line is written after
 * that.
 */
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Core.Helpers
{
    public class HelperNumeracion
    {

        /// <summary>
        /// Pass number to force a value, or leave it null to take the next one. anulacion selects
        /// the order's annulment field instead of the normal one; the counter is updated either
        /// way.
        /// </summary>
        public static void SaveInvoiceNumber(OrdenVenta ov, int? number, long tipoFacturaId, string tipoDocumento, bool anulacion, ClientConfiguration clientConfiguration, IContext context, int? IdPuntoDeVenta = null)
        {
            // An explicit point of sale takes precedence over the one in the client configuration.
            IdPuntoDeVenta = IdPuntoDeVenta ?? clientConfiguration.PuntoDeVentaId;
            var repNroPorPtoDeVenta = new RepNroPorPtoDeVenta();
            NroPorPtoDeVenta nroPorPtoDeVenta = (NroPorPtoDeVenta)repNroPorPtoDeVenta.GetInstances(context, "TIFA_ID_TIFA =" + tipoFacturaId.ToString() + " AND PUVE_ID_PUVE =" + IdPuntoDeVenta.ToString(), false).FirstOrDefault();
            if (nroPorPtoDeVenta == null)
            {
                nroPorPtoDeVenta = new NroPorPtoDeVenta();
                nroPorPtoDeVenta.PUVE_ID_PUVE = (long)IdPuntoDeVenta.Value;
                nroPorPtoDeVenta.TIFA_ID_TIFA = tipoFacturaId;
            }
            if (tipoDocumento == "FV")
            {
                // The next number is the last one plus one, or 1 when nothing is stored yet. For
                // example, a last FV of 41 gives 42, and 42 is written back as the new last FV.
                if (!number.HasValue)
                    if (!nroPorPtoDeVenta.NPPD_ULTIMO_NUMERO_FV.HasValue)
                        number = 1;
                    else
                        number = (int)((nroPorPtoDeVenta.NPPD_ULTIMO_NUMERO_FV ?? 0) + 1);
                if (!anulacion)
                    ov.ORDV_NRO_FACTURA = number;
                else
                    ov.ORDV_NRO_FACTURA_ANUL = number;
                // A number passed in also becomes the new last value, even when it is lower than
                // the stored one.
                nroPorPtoDeVenta.NPPD_ULTIMO_NUMERO_FV = number;
            }
            else if (tipoDocumento == "NC")
            {
                if (!number.HasValue)
                    if (!nroPorPtoDeVenta.NPPD_ULTIMO_NUMERO_NC.HasValue)
                        number = 1;
                    else
                        number = (int)((nroPorPtoDeVenta.NPPD_ULTIMO_NUMERO_NC ?? 0) + 1);
                if (!anulacion)
                    ov.ORDV_NRO_NC = number;
                else
                    ov.ORDV_NRO_NC_ANUL = number;
                nroPorPtoDeVenta.NPPD_ULTIMO_NUMERO_NC = number;
            }

            // Runs for any tipoDocumento. A value other than FV or NC changes no number but still
            // saves the row, including a row that was just created.
            repNroPorPtoDeVenta.SaveInstance(nroPorPtoDeVenta, context);
            Libs.Log.wl($"[SaveInvoiceNumber] orderGuid={ov.ORDV_GUID}, tipoDoc={tipoDocumento}, number={number}, anulacion={anulacion}", 0, context);
        }




    }
}

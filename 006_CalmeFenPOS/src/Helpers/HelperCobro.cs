/*
 * Builds payment records (Cobro) for a point-of-sale order and picks the cash register and
 * currency for each payment concept. Cash concepts are built from the configured registers map,
 * which is keyed by currency code. A non-default currency becomes a name like "(USD)", and
 * GetCajaId and GetMoneda later take the code back out of the parentheses. CrearCobro builds cash
 * payments and applies the branch's cash percentage. CalculoCuotasYRecargosDescuentos builds card
 * payments, reading a per-installment percentage by reflection. With no registers map, everything
 * falls back to the single CajaId and no currency.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text.RegularExpressions;
using CalmeFen.Interfaces;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Helpers
{
    public class HelperCobro : HelperAbstract
    {
        /// <summary>
        /// Default currency code: it keys the default register in the Cajas map and is the
        /// MONE_CODIGO queried for the default Moneda. Unlike K_PAGO_EFECTIVO it is not readonly.
        /// </summary>
        public static string K_MONEDA_DEFAULT = "ARS";
        /// <summary>
        /// Name of the default-currency cash concept; GetCajaId and GetMoneda compare against it to
        /// send a payment to the default register and currency.
        /// </summary>
        public static readonly string K_PAGO_EFECTIVO = "Efectivo";

        /// <summary>
        /// Returns the branch's active electronic concepts followed by one built cash concept per
        /// register key. For example, Cajas {ARS:1, USD:2} adds "Efectivo" and "(USD)", both with
        /// id 0, which CrearCobro uses to spot foreign-currency cash.
        /// </summary>
        public static IEnumerable<ConceptoCobroElectronico> GetTiposDeCobro(long sucursalId, IContext context, ClientConfiguration clientConfiguration)
        {
            ObservableCollection<ConceptoCobroElectronico> cce = new ObservableCollection<ConceptoCobroElectronico>(RepConceptoCobroElectronico.GetActivesForSucursal(sucursalId, context).Cast<ConceptoCobroElectronico>());

            foreach (string nombre in GetCajas(clientConfiguration).Keys)
            {
                var cc = new ConceptoCobroElectronico();
                cc.CDCE_NOMBRE = K_PAGO_EFECTIVO;
                // The comparison is case-sensitive, so only the exact default code becomes
                // "Efectivo".
                if (!nombre.Equals(K_MONEDA_DEFAULT))
                    cc.CDCE_NOMBRE = $"({nombre})";
                cc.id = 0;
                cce.Add(cc);
            }
            return cce;
        }

        /// <summary>
        /// Relabels foreign-currency payments so FORMA_DE_PAGO and FORMA_DE_PAGO2 read "(code)",
        /// matching the names GetTiposDeCobro builds. Payments with no currency or with the default
        /// one keep their label.
        /// </summary>
        public static void SetDescripcionMoneda(OrdenVenta ov, IContext context)
        {
            // The default currency id is looked up once by code, before the loop, and compared
            // against each payment.
            long idMonedaDefault = RepMoneda.GetInstances(context, $"MONE_CODIGO = '{K_MONEDA_DEFAULT}'").FirstOrDefault().id.Value;
            foreach (var cobro in ov.Cobros)
            {
                if (cobro.MONE_ID_MONE.HasValue)
                {
                    if (cobro.MONE_ID_MONE.Value != idMonedaDefault)
                    {
                        var moneda = new RepMoneda().GetInstance(context, cobro.MONE_ID_MONE.Value, false) as Moneda;
                        cobro.FORMA_DE_PAGO = cobro.FORMA_DE_PAGO2 = $"({moneda.MONE_CODIGO})";
                    }
                }
            }
        }

        /// <summary>
        /// When Cajas is null or empty, returns a one-entry map from the default code to CajaId, so
        /// GetTiposDeCobro still offers a single "Efectivo". Otherwise it returns the configured
        /// map itself.
        /// </summary>
        public static Dictionary<string, int> GetCajas(ClientConfiguration clientConfiguration)
        {
            if (clientConfiguration.Cajas == null || clientConfiguration.Cajas.Count() == 0)
            {
                return new Dictionary<string, int>() { { K_MONEDA_DEFAULT, clientConfiguration.CajaId } };
            }
            else
            {
                return clientConfiguration.Cajas;
            }
        }

        /// <summary>
        /// With a registers map, "Efectivo" uses the default key and any other name uses its
        /// parenthesised code. Without a map, the single CajaId is used for every concept. A code
        /// that is not a key makes the dictionary indexer throw KeyNotFoundException.
        /// </summary>
        public static int GetCajaId(ConceptoCobroElectronico cce, ClientConfiguration clientConfiguration)
        {
            if (clientConfiguration.Cajas != null && clientConfiguration.Cajas.Keys.Count() > 0)
            {
                //Si el concepto de pago es efectivo, busco la caja ID de ARS
                if (cce.CDCE_NOMBRE == K_PAGO_EFECTIVO)
                {
                    return clientConfiguration.Cajas[K_MONEDA_DEFAULT];
                }
                else
                {
                    // The lookbehind/lookahead pattern takes the shortest text between the first
                    // "(" and the next ")": "Efectivo (USD)" gives "USD", and "(A)(B)" gives "A".
                    return clientConfiguration.Cajas[Regex.Match(cce.CDCE_NOMBRE, @"(?<=\().+?(?=\))").Value];
                }
            }
            else
            {
                return clientConfiguration.CajaId;
            }
        }

        /// <summary>
        /// Narrows the Moneda's id to int; with no map or no matching currency the result is null.
        /// </summary>
        public static int? GetMonedaId(ConceptoCobroElectronico cce, IContext context, ClientConfiguration clientConfiguration)
        {
            Moneda m = GetMoneda(cce, context, clientConfiguration);

            return m == null ? (int?)null : (int)m.id;
        }

        /// <summary>
        /// Resolves a concept's currency in the same way GetCajaId resolves its register. Without a
        /// registers map it returns null, so the Cobro gets no currency.
        /// </summary>
        public static Moneda GetMoneda(ConceptoCobroElectronico cce, IContext context, ClientConfiguration clientConfiguration)
        {
            if (clientConfiguration.Cajas != null && clientConfiguration.Cajas.Keys.Count() > 0)
            {
                // Si el concepto de cobro es EFECTIVO, la moneda es ARS
                if (cce.CDCE_NOMBRE == K_PAGO_EFECTIVO)
                {
                    return RepMoneda.GetInstances(context, $"MONE_CODIGO = '{K_MONEDA_DEFAULT}'").FirstOrDefault();
                }
                else
                {
                    // El concepto de cobro String[Nombre] debe tener el formato (Nombre_Moneda_Codigo) por ejemplo: Efectivo (USD)
                    // Se traduce a caja USD
                    return RepMoneda.GetInstances(context, $"MONE_CODIGO = '{Regex.Match(cce.CDCE_NOMBRE, @"(?<=\().+?(?=\))").Value.Replace("'", "''")}'").FirstOrDefault();
                };
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Register used for the default currency, ignoring any concept.
        /// </summary>
        public static int GetCajaIdDefault(ClientConfiguration clientConfiguration)
        {
            if (clientConfiguration.Cajas != null && clientConfiguration.Cajas.Keys.Count() > 0)
            {
                return clientConfiguration.Cajas[K_MONEDA_DEFAULT];
            }
            else
            {
                return clientConfiguration.CajaId;
            }
        }

        /// <summary>
        /// Builds a cash Cobro. A concept not named "Efectivo" whose id is 0, meaning a built
        /// foreign-currency cash entry, takes its currency's quote (1 if unset) and a text giving
        /// the amount times GetCotizacion(). Register and currency then come from GetCajaId and
        /// GetMonedaId.
        /// </summary>
        public static Cobro CrearCobro(decimal monto, ConceptoCobroElectronico cdce, long sucursalId, IContext context, ClientConfiguration clientConfiguration)
        {
            // CIEN is an int, but dividing a decimal percentage by it stays in decimal, so 5 gives
            // 0.05 rather than an integer result.
            int CIEN = 100;
            Cobro cob = new Cobro();

            if (cdce.CDCE_NOMBRE != HelperCobro.K_PAGO_EFECTIVO)
            {
                if (cdce.id == 0)
                {
                    Moneda moneda = GetMoneda(cdce, context, clientConfiguration);
                    cob.COBR_COTIZACION = moneda.MONE_COTIZACION ?? 1;
                    cob.RECARGO_DESCUENTO = $"Pesos: ${monto * cob.GetCotizacion()}";
                }
            }

            cob.COBR_FECHA = DateTime.Now;
            cob.SUCU_ID_SUCU = sucursalId;
            cob.Saved = false;
            cob.COBR_EFECTIVO = monto;
            cob.FORMA_DE_PAGO = cdce.CDCE_NOMBRE;
            cob.FORMA_DE_PAGO2 = cdce.CDCE_NOMBRE;
            cob.CAJA_ID_CAJA = GetCajaId(cdce, clientConfiguration);
            cob.MONE_ID_MONE = GetMonedaId(cdce, context, clientConfiguration);
            // Si existe un registro de descuento y/o recargo para el efectivo, aplicar
            DescuentosYRecargosEfectivo dyre = new DescuentosYRecargosEfectivo();
            // If the branch has a cash percentage record, COBR_R_D_EFECTIVO becomes amount ×
            // percentage / 100. For example, 1000 at -10 gives -100 with "Descuento de 10%". This
            // text replaces any "Pesos:" text set above.
            dyre = RepDescuentosYRecargosEfectivo.GetInstances(context, "SUCU_ID_SUCU =" + sucursalId.ToString()).FirstOrDefault();
            if (dyre != null)
            {
                cob.COBR_R_D_EFECTIVO = cob.COBR_EFECTIVO * (dyre.DYRE_PORCENTAJE / CIEN);
                cob.RECARGO_DESCUENTO = TextoDescuentoRecargo(dyre.DYRE_PORCENTAJE);
            }
            else
            {
                cob.COBR_R_D_EFECTIVO = 0;
            }
            return cob;
        }

        /// <summary>
        /// Null and zero give an empty string. Positive values become "Recargo de" and negative
        /// ones "Descuento de" with the absolute value, so -7.5 gives "Descuento de 7.50%".
        /// </summary>
        public static string TextoDescuentoRecargo(decimal? por)
        {
            if (!por.HasValue)
                return "";

            if (por > 0)
            {
                return "Recargo de " + FormatearPorcentaje(por.Value) + "%";
            }
            if (por < 0)
            {
                return "Descuento de " + FormatearPorcentaje(Math.Abs(por.Value)) + "%";
            }
            return "";
        }

        /// <summary>
        /// Whole numbers print without decimals and others print with two: 15 gives "15", 12.5
        /// gives "12.50".
        /// </summary>
        public static string FormatearPorcentaje(decimal por)
        {
            if (por % 1 == 0)
                return por.ToString("#");
            else
                return por.ToString("#.00");
        }

        /// <summary>
        /// Returns null for a missing bank or concept id, an installment count outside 1..50, no
        /// record for bank, branch and concept, or a class without a matching property. Otherwise
        /// it returns the record's DETA_{cuotas} value, so 3 installments reads DETA_3.
        /// </summary>
        public static decimal? GetPorcentajeRecargoDescuentoTarjeta(Banco banco, int cuotas, ConceptoCobroElectronico conceptoCobrElec, long sucursalId, IContext context)
        {
            if (banco == null || !banco.id.HasValue || conceptoCobrElec == null || !conceptoCobrElec.id.HasValue || cuotas <= 0 || cuotas > 50)
                return null;

            DescuentosYRecargosTarjeta drt = RepDescuentisYRecargoTarjeta.GetInstances(context, "BANC_ID_BANC =" + banco.id.ToString() + " AND SUCU_ID_SUCU =" + sucursalId.ToString() + " AND CDCE_ID_CDCE =" + conceptoCobrElec.id.ToString()).FirstOrDefault();

            if (drt == null)
                return null;

            return (decimal?)typeof(DescuentosYRecargosTarjeta).GetProperty("DETA_" + cuotas.ToString())?.GetValue(drt, null);
        }

        /// <summary>
        /// Null when the branch has no cash percentage record.
        /// </summary>
        public static decimal? GetPorcentajeRecargoDescuentoEfectivo(long sucursalId, IContext context)
        {
            DescuentosYRecargosEfectivo dyre = RepDescuentosYRecargosEfectivo.GetInstances(context, "SUCU_ID_SUCU =" + sucursalId.ToString()).FirstOrDefault();
            return dyre?.DYRE_PORCENTAJE;
        }

        /// <summary>
        /// Builds a card Cobro for the amount, copying bank and concept ids, the concept's short
        /// code and its name. Installment and percentage fields are filled only when a record
        /// exists for bank, branch and concept and the count is 1..50.
        /// </summary>
        public static Cobro CalculoCuotasYRecargosDescuentos(int control, decimal importe, int cuotas, Banco banco, ConceptoCobroElectronico conceptoCobrElec, long sucursalId, IContext context)
        {
            int cien = 100;

            DescuentosYRecargosTarjeta drt = new DescuentosYRecargosTarjeta();
            drt = RepDescuentisYRecargoTarjeta.GetInstances(context, "BANC_ID_BANC =" + banco.id.ToString() + " AND SUCU_ID_SUCU =" + sucursalId.ToString() + " AND CDCE_ID_CDCE =" + conceptoCobrElec.id.ToString()).FirstOrDefault();

            Cobro cob = new Cobro();
            cob.SUCU_ID_SUCU = sucursalId;
            cob.COBR_FECHA = DateTime.Now;
            cob.Saved = false;
            cob.COBR_TARJETA = importe;
            cob.BANC_ID_BANC = banco.id;
            cob.CDCE_ID_CDCE = conceptoCobrElec.id;
            cob.CDCE_CODIGO = conceptoCobrElec.CDCE_DIMINUTIVO;
            cob.FORMA_DE_PAGO = conceptoCobrElec.CDCE_NOMBRE;

            if (drt != null)
            {
                if (cuotas > 0 && cuotas <= 50)
                {
                    // A count with no DETA_n property gives no percentage, as in
                    // GetPorcentajeRecargoDescuentoTarjeta.
                    decimal? porcentaje = (decimal?)typeof(DescuentosYRecargosTarjeta).GetProperty("DETA_" + cuotas.ToString())?.GetValue(drt, null);

                    if (porcentaje != null)
                    {
                        cob.COBR_R_D_TARJETA = importe * (porcentaje / cien);

                        cob.FORMA_DE_PAGO2 = $"{banco.BANC_NOMBRE} {conceptoCobrElec.CDCE_NOMBRE}"; ;
                        // The surcharge is then taken as COBR_SUBTOTAL_TARJETA minus COBR_TARJETA,
                        // replacing the value computed just above.
                        cob.COBR_R_D_TARJETA = cob.COBR_SUBTOTAL_TARJETA - cob.COBR_TARJETA;

                        if (cuotas > 0)
                        {
                            // The installment amount is rounded to two places through double. For
                            // example, a subtotal of 1000 over 3 installments gives "3 cuotas de
                            // $333.33".
                            cob.CUOTAS = cuotas.ToString() + " cuotas de $" + ((decimal)Math.Round((double)cob.COBR_SUBTOTAL_TARJETA.Value / cuotas, 2)).ToString();
                            cob.COBR_CUOTAS = cuotas;
                        }

                        cob.RECARGO_DESCUENTO = TextoDescuentoRecargo(porcentaje);
                    }
                }
                else
                {
                    // A count outside 1..50 leaves no surcharge and no installment text.
                    cob.COBR_R_D_TARJETA = 0;
                }
            }
            else
            {
                if (cuotas > 0 && cuotas <= 50)
                {
                    // Without a percentage record the installment text uses plain decimal
                    // division, with no rounding.
                    cob.CUOTAS = cuotas.ToString() + " cuotas de $" + (cob.COBR_SUBTOTAL_TARJETA / cuotas).ToString();
                    cob.COBR_CUOTAS = cuotas;
                }
            }

            return cob;
        }

        /// <summary>
        /// Change-giving entry: its amount is the order's pendienteDePago and its register is the
        /// order's own register. No branch, currency or Saved flag is set.
        /// </summary>
        public static Cobro CrearCobroVuelto(OrdenVenta orden)
        {
            Cobro vuelto = new Cobro
            {
                COBR_EFECTIVO = orden.pendienteDePago,
                COBR_FECHA = DateTime.Now,
                FORMA_DE_PAGO = "Vuelto",
                CAJA_ID_CAJA = orden.CAJA_ID_CAJA
            };

            return vuelto;
        }
    }
}

using System;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Core.Services
{
    /// <summary>
    /// Métodos de consulta de datos AFIP en la base local: lookups de Id,
    /// conversión código↔Id y filtrado de tipos de comprobante.
    /// </summary>
    public static class AfipLookupService
    {
        /// <summary>
        /// Throws if idTipoFactura is null (the cast to long) or if the type is not found; returns
        /// null when the type has no credit-note code.
        /// </summary>
        public static EnumTipoFactura? GetTipoNCFromTipoFactura(IContext context, long? idTipoFactura)
        {
            var tipoDeFacturaRep = new RepTipoDeFactura();
            var tipoDeFactura = (TipoDeFactura)tipoDeFacturaRep.GetInstance(context, (long)idTipoFactura, false);
            // A null TIFA_CODIGO_AFIP_NC means the type has no credit-note counterpart, so the
            // caller gets null and no enum is produced.
            if (tipoDeFactura.TIFA_CODIGO_AFIP_NC == null) return null;
            return ((EnumTipoFactura)tipoDeFactura.TIFA_CODIGO_AFIP_NC);
        }

        public static CondicionDeIVAModel GetCondicionIVAFromId(IContext context, long? condicionIVAId)
        {
            // Si se especificó un Id, buscarlo; si no se obtiene el consumidor final por default.
            if (condicionIVAId != null)
            {
                // The id is concatenated straight into the filter text; an id with no match
                // returns null.
                return RepCondicionIVA.GetInstances(context, "COIV_ID=" + condicionIVAId).FirstOrDefault();
            }

            return GetCondicionIVAConsumidorFinal(context);
        }

        public static CondicionDeIVAModel GetCondicionIVAConsumidorFinal(IContext context)
        {
            // Matches on the literal name, so renaming that row in the table makes this return
            // null.
            return RepCondicionIVA.GetInstances(context, "COIV_NOMBRE= 'Consumidor Final'").FirstOrDefault();
        }

        public static TipoDeDocumentoModel GetTipoDocumentoAFIPFromId(IContext context, long? tipoDocumentoId)
        {
            // Si se especificó un Id, buscarlo; si no se obtiene DNI por default.
            if (tipoDocumentoId != null)
            {   
                    return RepTipoDeDocumento.GetInstances(context, "TIDD_ID =" + tipoDocumentoId)
                                         .FirstOrDefault();
               
            }

            // The default is looked up by its AFIP document number, not by its local id.
            return RepTipoDeDocumento.GetInstances(context, "TIDD_NUMERO_AFIP =" + ((long)EnumTipoDocumento.DNI))
                                         .FirstOrDefault();
        }

        /// <summary>
        /// Null input gives NE; an unknown id throws; a type with a missing or zero AFIP code gives
        /// null.
        /// </summary>
        public static EnumTipoFactura? GetTipoFacturaAFIP(IContext context, long? idTipoFactura)
        {
            // Sin tipo de factura, por defecto NE
            if (idTipoFactura == null) return EnumTipoFactura.NE;

            EnumTipoFactura tipoFactura = 0;

            var tipoDeFacturaRep = new RepTipoDeFactura();
            var tipoDeFactura = (TipoDeFactura)tipoDeFacturaRep.GetInstance(context, (long)idTipoFactura, false);

            if (tipoDeFactura == null)
            {
                throw new Exception("Tipo de factura " + idTipoFactura + " no encontrado");
            }
            // Zero is treated like null, so a zero code is never cast to the enum.
            if (tipoDeFactura.TIFA_CODIGO_AFIP_FA == null || tipoDeFactura.TIFA_CODIGO_AFIP_FA == 0)
            {
                return null;
            }
            else if (tipoDeFactura.TIFA_CODIGO_AFIP_FA != null && tipoDeFactura.TIFA_CODIGO_AFIP_FA != 0)
            {
                tipoFactura = ((EnumTipoFactura)tipoDeFactura.TIFA_CODIGO_AFIP_FA);
            }

            return tipoFactura;
        }

        /// <summary>
        /// Aplica el filtro al selector de comprobantes: devuelve los tipos que el cliente
        /// tenga permitidos en su configuración.
        /// </summary>
        public static IEnumerable<TipoDeFactura> FiltrarTiposComprobante(
            IEnumerable<TipoDeFactura> tipos, ClientConfiguration clientConfiguration)
        {
            // Throws if clientConfiguration is null.
            return TipoDeFacturaSelector.FilterTiposPermitidos(tipos, clientConfiguration.TiposDeFacturasPermitidos);
        }
    }
}

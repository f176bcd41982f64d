/*
 * Copies a customer's identity, tax and contact data onto a sales order, and builds a customer
 * back from the copy the order keeps. For address, postal code and locality, a non-empty shipping
 * value wins over the customer's own; country and province take any non-null shipping value.
 * Observation, time range and delivery date never come from the customer: without a shipping value
 * the order keeps what it had.
 */
using System;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Helpers
{
    public static class HelperCustomerOrder
    {
        public static void SetCustomerToOV(ClienteModel customer, DatosEnvio datosEnvio, OrdenVenta orden)
        {
            //Customer Data
            orden.CLIE_ID_CLIE = customer?.id;
            orden.ORDV_CLIE_CUIT = customer?.CLIE_CUIT;
            orden.ORDV_CLIE_ID = customer?.id;
            orden.ORDV_CLIE_MAIL = customer?.CLIE_MAIL;
            orden.ORDV_CLIE_CODIGO = customer?.CLIE_CODIGO;
            orden.ORDV_CLIE_TE1 = customer?.CLIE_TE1;
            orden.TIDD_ID_TIDD = customer?.TIDD_ID_TIDD;
            orden.COVE_ID_COVE = customer?.COVE_ID_COVE;
            orden.COIV_ID_COIV = customer?.COIV_ID_COIV;
            orden.ORDV_CLIE_NOMBRE = customer?.CLIE_NOMBRE;
            orden.AlicuotasPercepciones = customer?.Percepciones;
            // An empty shipping address counts as missing: with Direccion "" the customer's
            // CLIE_DOMICILIO is used.
            orden.ORDV_CLIE_DOMICILIO = datosEnvio?.Direccion is not null && !String.IsNullOrEmpty(datosEnvio.Direccion) ? datosEnvio.Direccion : customer?.CLIE_DOMICILIO;
            orden.ORDV_CODIGO_POSTAL = datosEnvio?.CodigoPostal is not null && !String.IsNullOrEmpty(datosEnvio.CodigoPostal) ? datosEnvio.CodigoPostal : customer?.CLIE_CP;
            orden.ORDV_LOCALIDAD = datosEnvio?.Localidad is not null && !String.IsNullOrEmpty(datosEnvio.Localidad) ? datosEnvio.Localidad : customer?.CLIE_LOCALIDAD;
            // Unlike the text fields there is no emptiness check here, so any non-null shipping
            // country or province replaces the customer's.
            orden.PAIS_ID_PAIS = datosEnvio?.PAIS_ID_PAIS is not null ? datosEnvio.PAIS_ID_PAIS : customer?.PAIS_ID_PAIS;
            orden.PROV_ID_PROV = datosEnvio?.PROV_ID_PROV is not null ? datosEnvio.PROV_ID_PROV : customer?.PROV_ID_PROV;
            // The fallback is the order's current value, so earlier observations, time range or
            // delivery date survive when the shipping data has none.
            orden.ORDV_OBSERVACION = datosEnvio?.Observaciones is not null && !String.IsNullOrEmpty(datosEnvio.Observaciones) ? datosEnvio.Observaciones : orden.ORDV_OBSERVACION;
            orden.ORDV_RANGO_HORARIO = datosEnvio?.RangoHorario is not null && !String.IsNullOrEmpty(datosEnvio.RangoHorario) ? datosEnvio.RangoHorario : orden.ORDV_RANGO_HORARIO;
            orden.ORDV_FECHA_DE_ENTREGA = datosEnvio?.FechaDeEntrega is not null && datosEnvio.FechaDeEntrega.HasValue ? datosEnvio.FechaDeEntrega : orden.ORDV_FECHA_DE_ENTREGA;
        }

        /// <summary>
        /// Id and Percepciones are not copied back, so the returned customer has no id and no
        /// perception rates even when the order had them.
        /// </summary>
        public static ClienteModel GetCustomerFromOV(OrdenVenta orden)
        {
            return new ClienteModel
            {
                CLIE_NOMBRE = orden.ORDV_CLIE_NOMBRE,
                CLIE_CUIT = orden.ORDV_CLIE_CUIT,
                TIDD_ID_TIDD = orden.TIDD_ID_TIDD,
                CLIE_DOMICILIO = orden.ORDV_CLIE_DOMICILIO,
                CLIE_MAIL = orden.ORDV_CLIE_MAIL,
                CLIE_TE1 = orden.ORDV_CLIE_TE1,
                CLIE_CP = orden.ORDV_CODIGO_POSTAL,
                CLIE_LOCALIDAD = orden.ORDV_LOCALIDAD,
                PAIS_ID_PAIS = orden.PAIS_ID_PAIS,
                PROV_ID_PROV = orden.PROV_ID_PROV,
                COVE_ID_COVE = orden.COVE_ID_COVE,
                COIV_ID_COIV = orden.COIV_ID_COIV,
                CLIE_CODIGO = orden.ORDV_CLIE_CODIGO,
            };
        }
    }
}

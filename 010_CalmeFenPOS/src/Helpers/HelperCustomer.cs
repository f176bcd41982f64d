/*
 * Validates a customer record before saving and bridges customers to sales orders. Validate
 * gathers every failing rule into one list of messages instead of stopping at the first. It relies
 * on the document-type lookups, the mail validator given to the constructor, two database
 * duplicate checks and the shared client configuration's mandatory-email flag. The order helpers
 * only forward to HelperCustomerOrder.
 */
using DriversPOSCommon;
using System;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS;
using CalmeFen.POS.App_GlobalResources;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core;
using CalmeFen.POS.Helper.Validator;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;


namespace CalmeFen.POS.Helpers
{
    public class HelperCustomer
    {
        private MailValidator mailValidator;

        public HelperCustomer(MailValidator mailValidator)
        {
            this.mailValidator = mailValidator;
        }

        /// <summary>
        /// An empty result means the customer passed every check; messages appear in the order the
        /// checks run.
        /// </summary>
        public List<string> Validate(ClienteModel customer)
        {
            List<string> errores = new List<string>();



            if (!customer.COIV_ID_COIV.HasValue)
            {
                errores.Add("Debe especificarse una condición de IVA del cliente");
            }

            if (!string.IsNullOrEmpty(customer.CLIE_CUIT))
            {
                if (!customer.TIDD_ID_TIDD.HasValue)
                {
                    errores.Add("Si se especifica un número de documento, tiene que seleccionarse un tipo de documento para el cliente");
                }
            }

            // Both document checks read CLIE_CUIT as the number. The AFIP document type selected
            // decides which validator runs, so a DNI number is checked by DNI rules and a CUIT by
            // CUIT rules.
            if (TieneCUIT(customer))
            {
                if (!new CUIT(customer.CLIE_CUIT).EsValido)
                {
                    errores.Add("El CUIT ingresado no es válido");
                }

            }
            if (TieneDNI(customer))
            {
                if (!new DNI(customer.CLIE_CUIT).EsValido)
                {
                    errores.Add("El DNI ingresado no es válido");
                }
            }
            // Runs whether or not the field is filled; the mandatory-email rule is checked
            // separately further down.
            if (!this.mailValidator.EsValido(customer.CLIE_MAIL))
            {
                errores.Add(GlobalizationDictionary.ElMailIngresadoNoEsVálido);
            }

            if (ClienteDuplicadoNombreYDocumento(customer))
            {
                errores.Add("El Cliente que se quiere crear ya existe con ese nombre");
            }

            if (ClienteDuplicadoDocumento(customer))
            {
                errores.Add("Ya existe un cliente con ese número de documento");
            }

            // Reads the shared configuration singleton, so changing that setting changes
            // validation without touching this class.
            if (SingletonPOS<ClientConfiguration>.Instance.EmailObligatorio && string.IsNullOrEmpty(customer.CLIE_MAIL))
            {
                errores.Add("El email es obligatorio");
            }

            return errores;
        }

        public bool TieneCUIT(ClienteModel customer)
        {
            // Without a document type there is no lookup, and the answer is false.
            if (customer.TIDD_ID_TIDD.HasValue)
            {
                var tipoDoc = General.GetTipoDocumentoAFIPFromId((long)customer.TIDD_ID_TIDD);
                return tipoDoc.TIDD_NUMERO_AFIP == EnumTipoDocumento.CUIT;
            }
            return false;
        }

        public bool TieneDNI(ClienteModel customer)
        {
            if (customer.TIDD_ID_TIDD.HasValue)
            {
                var tipoDoc = General.GetTipoDocumentoAFIPFromId((long)customer.TIDD_ID_TIDD);
                return tipoDoc.TIDD_NUMERO_AFIP == EnumTipoDocumento.DNI;
            }
            return false;
        }

        public static bool ClienteDuplicadoNombreYDocumento(ClienteModel customer)
        {
            // Only new customers (no id) that have a name are checked, so editing an existing
            // record never reports this duplicate.
            if (!string.IsNullOrEmpty(customer.CLIE_NOMBRE) && !customer.id.HasValue)
            {
                List<System.Data.Common.DbParameter> parameters = new List<System.Data.Common.DbParameter>();
                // Uppercasing both the parameter and the column makes the name match
                // case-insensitive, so 'perez' matches 'PEREZ'.
                parameters.Add(DatabaseAccess.CreateParameterString("NOMBRE", customer.CLIE_NOMBRE.ToUpper()));

                IEnumerable<ClienteModel> clientes;
                if (string.IsNullOrEmpty(customer.CLIE_CUIT))
                {
                    // With no document given, a match must also have no document stored.
                    clientes = RepCliente.GetInstances(General.GetContext(), "UPPER(CLIE_NOMBRE)=@NOMBRE AND CLIE_CUIT IS NULL", parameters);
                }
                else
                {
                    parameters.Add(DatabaseAccess.CreateParameterString("CUIT", customer.CLIE_CUIT.ToUpper()));
                    clientes = RepCliente.GetInstances(General.GetContext(), "UPPER(CLIE_NOMBRE)=@NOMBRE AND CLIE_CUIT IS NULL AND CLIE_CUIT = @CUIT", parameters);


                }

                return clientes.Count() > 0;
            }

            return false;
        }

        public static bool ClienteDuplicadoDocumento(ClienteModel customer)
        {
            // An empty string is not null, so it still runs the query.
            if (customer.CLIE_CUIT != null)
            {
                List<System.Data.Common.DbParameter> parameters = new List<System.Data.Common.DbParameter>();
                parameters.Add(DatabaseAccess.CreateParameterString("CUIT", customer.CLIE_CUIT));

                if (RepCliente.GetInstances(General.GetContext(), "CLIE_CUIT=@CUIT", parameters).Count() > 0)
                {
                    // An existing document counts as a duplicate only for a new customer; an
                    // edited customer that keeps its own number passes.
                    if (!customer.id.HasValue)
                        return true;
                }

                return false;
            }

            return false;
        }


        internal static ClienteModel GetCustomerFromOV(OrdenVenta orden)
        {
            return HelperCustomerOrder.GetCustomerFromOV(orden);
        }

        public static void SetCustomerToOV(ClienteModel customer, DatosEnvio datosEnvio, OrdenVenta orden)
        {
            HelperCustomerOrder.SetCustomerToOV(customer, datosEnvio, orden);
        }
    }
}

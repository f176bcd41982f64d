/*
 * Keeps customer records in step with a remote server through authenticated RPC calls, and saves
 * them locally through RepCliente. When the incoming customer has no id,
 * CreateOrUpdateRemoteCustomer first looks for an existing customer by document number; otherwise,
 * or when none is found, it posts the serialized customer and reads it back with GetClientePOS.
 * Every lookup runs through QueryClientePOS, which builds a single-filter, first-page JSON query
 * over a fixed column list and hands the reply to DeserializeClientePOSQuery.
 * IsDuplicateCustomerError classifies error text by substrings, and SaveLocalCustomer chooses
 * between insert and update by probing the local repository.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Core.Services
{
    public class ClienteApiService
    {
        public static ClienteModel CreateOrUpdateRemoteCustomer(
            ClienteModel customer,
            ClientConfiguration clientConfiguration,
            IContext context)
        {
            // A customer with no id is treated as new. If a record with the same CLIE_CUIT already
            // exists remotely, that record is returned as it stands and nothing is posted, so the
            // incoming fields are not applied to it.
            if (!customer.id.HasValue)
            {
                ClienteModel existingCustomer = FindClientePOSByDocument(
                    customer.CLIE_CUIT, clientConfiguration, context);
                if (existingCustomer != null)
                {
                    return existingCustomer;
                }
            }

            // Form fields for the save endpoint: no file changes are sent, so new files go as an
            // empty object and removed files as an empty array, while the whole customer travels
            // as JSON under "json".
            Dictionary<string, string> nameValueCollection = new Dictionary<string, string>();
            nameValueCollection["schemaId"] = clientConfiguration.SchemaId.ToString();
            nameValueCollection["entityName"] = customer.entityName;
            nameValueCollection["jsonNewFiles"] = "{}";
            nameValueCollection["jsonRemovedFiles"] = "[]";
            nameValueCollection["json"] = JSonUtils.SerializeObject(customer, false);

            string result = (string)(ServerConnectionManager.CallAuthenticatedRPC(
                                            "/api/InstancesAPI/SaveInstancePOST2",
                                            nameValueCollection,
                                            "POST",
                                            clientConfiguration,
                                            context))
                           .content;

            SaveResultFull saveResult;
            // A reply that does not deserialize into SaveResultFull is reported with the raw
            // response text attached, so the server's own message reaches the caller.
            try
            {
                saveResult = JSonUtils.DeserializeObject<SaveResultFull>(result);
            }
            catch (Exception)
            {
                throw new Exception("Error guardando cliente: " + result);
            }

            if (!saveResult.ok)
            {
                throw new Exception("Error en llamada API: " + saveResult.error);
            }

            // The reply's parameter field holds the saved customer as JSON, including the id the
            // server assigned.
            ClienteModel savedCustomer =
                JSonUtils.DeserializeObject<ClienteModel>(saveResult.parameter);

            // Re-reading by id returns the server's full view of the record. If that fails for any
            // reason, including an id missing from the save reply, the customer decoded from the
            // save reply is returned instead.
            try
            {
                return GetClientePOS(savedCustomer.id.Value, clientConfiguration, context);
            }
            catch (Exception)
            {
                return savedCustomer;
            }
        }

        public static ClienteModel GetClientePOS(long id,
                ClientConfiguration clientConfiguration,
                IContext context)
        {
            // Both values travel as parameters of a GET, and the reply body is decoded directly
            // into one ClienteModel.
            Dictionary<string, string> nameValueCollection = new Dictionary<string, string>();
            nameValueCollection["schemaId"] = clientConfiguration.SchemaId.ToString();
            nameValueCollection["id"] = id.ToString();

            var result = (string)(ServerConnectionManager.CallAuthenticatedRPC(
                    "/api/public/CLIENTE_POS/",
                    nameValueCollection,
                    "GET",
                    clientConfiguration,
                    context))
                .content;

            ClienteModel customerModel = JSonUtils.DeserializeObject<ClienteModel>(result);
            return customerModel;
        }

        public static ClienteModel FindClientePOSByDocument(string documentNumber,
                ClientConfiguration clientConfiguration,
                IContext context)
        {
            // A blank or whitespace document number skips the remote query and yields null;
            // otherwise only the first of up to 10 exact matches is returned.
            if (string.IsNullOrWhiteSpace(documentNumber))
                return null;

            return QueryClientePOS("CLIE_CUIT", "=", documentNumber, 10,
                    clientConfiguration, context).FirstOrDefault();
        }

        public static IEnumerable<ClienteModel> SearchClientePOSByDocument(string documentNumber,
                ClientConfiguration clientConfiguration,
                IContext context)
        {
            // Runs the same exact-match query as FindClientePOSByDocument but returns up to 20
            // matches, all of them. Blank input gives an empty sequence rather than null.
            if (string.IsNullOrWhiteSpace(documentNumber))
                return Enumerable.Empty<ClienteModel>();

            return QueryClientePOS("CLIE_CUIT", "=", documentNumber, 20,
                    clientConfiguration, context);
        }

        public static ClienteModel FindClientePOS(ClienteModel customer,
                ClientConfiguration clientConfiguration,
                IContext context)
        {
            if (customer == null)
                return null;

            // The document number takes priority: the name is queried only when there is no
            // document or nothing matched it. For example, a blank CUIT with name "X" goes
            // straight to the name lookup.
            if (!string.IsNullOrWhiteSpace(customer.CLIE_CUIT))
            {
                ClienteModel customerByDocument = FindClientePOSByDocument(customer.CLIE_CUIT,
                                                                            clientConfiguration,
                                                                            context);
                if (customerByDocument != null)
                    return customerByDocument;
            }

            if (string.IsNullOrWhiteSpace(customer.CLIE_NOMBRE))
                return null;

            return QueryClientePOS("CLIE_NOMBRE", "=", customer.CLIE_NOMBRE, 10,
                    clientConfiguration, context).FirstOrDefault();
        }

        /// <summary>
        /// Matching ignores case because the text is upper-cased first. Both accented and
        /// unaccented spellings of the last phrase are listed because ToUpperInvariant keeps the
        /// accent. Null or blank text never counts as a duplicate.
        /// </summary>
        public static bool IsDuplicateCustomerError(string error)
        {
            if (string.IsNullOrWhiteSpace(error))
                return false;

            string normalizedError = error.ToUpperInvariant();
            return normalizedError.Contains("UQ_CLIENTE") ||
                   normalizedError.Contains("CLAVE DUPLICADA") ||
                   normalizedError.Contains("DUPLICATE") ||
                   normalizedError.Contains("EL CUIT DE ESTA EMPRESA YA FUE INGRESADO") ||
                   normalizedError.Contains("YA EXISTÍA UN CLIENTE CON ESE DOCUMENTO") ||
                   normalizedError.Contains("YA EXISTIA UN CLIENTE CON ESE DOCUMENTO");
        }

        private static IEnumerable<ClienteModel> QueryClientePOS(string columnName,
                                                                 string op,
                                                                 object value,
                                                                 int pageSize,
                                                                 ClientConfiguration clientConfiguration,
                                                                 IContext context)
        {
            // Each requested column is sent as an object of the form {"field": name}.
            List<object> columns = K_COLUMNAS_CLIENTE
                .Select(c => (object)new Dictionary<string, object>() { { "field", c } })
                .ToList();

            // Only one filter is sent, and the page is always 1, so at most pageSize matches come
            // back.
            List<object> nameValueCollection = new List<object>();
            nameValueCollection.Add(new Dictionary<string, object>()
            {
                { "columnName", columnName },
                { "operator", op },
                { "value", value }
            });

            Dictionary<string, object> body = new Dictionary<string, object>()
            {
                { "page", 1 },
                { "pageSize", pageSize },
                { "columns", columns },
                { "filters", nameValueCollection }
            };

            // Here schemaId goes in the URL rather than the body, and the body is sent as JSON.
            string response = (string)ServerConnectionManager.CallAuthenticatedRPC(
                "/api/public/CLIENTE_POS/query?schemaId=" + clientConfiguration.SchemaId,
                body,
                "POST",
                clientConfiguration,
                context,
                "application/json")
            .content;

            return DeserializeClientePOSQuery(response);
        }

        public static void SaveLocalCustomer(ClienteModel customer, IContext context)
        {
            RepCliente repository = new RepCliente();
            // Inserts when there is no id or the local store has no row with that id; otherwise
            // updates.
            bool isNew = !customer.id.HasValue ||
                         repository.GetInstance(context, customer.id.Value, false) == null;

            RepCliente.SaveInstance(customer, context, isNew);
        }

        public static IEnumerable<ClienteModel> DeserializeClientePOSQuery(string response)
        {
            // Expects an envelope object with the rows under "data". Empty text, a missing "data"
            // or a JSON null all yield an empty sequence rather than null, while text that is not
            // JSON makes JObject.Parse throw.
            if (string.IsNullOrWhiteSpace(response))
                return Enumerable.Empty<ClienteModel>();

            JObject envelope = JObject.Parse(response);
            JToken data = envelope["data"];
            if (data == null || data.Type == JTokenType.Null)
                return Enumerable.Empty<ClienteModel>();

            return data.ToObject<List<ClienteModel>>() ?? Enumerable.Empty<ClienteModel>();
        }

        #region Campos y operadores del endpoint de consulta

        /// <summary>
        /// Columns requested from the query endpoint; any field left out here comes back unset on
        /// the ClienteModel results.
        /// </summary>
        private static readonly string[] K_COLUMNAS_CLIENTE =
        {
            "CLIE_ID", "CLIE_NOMBRE", "CLIE_CUIT", "CLIE_DOMICILIO", "CLIE_TE1", "CLIE_MAIL",
            "TIDD_ID_TIDD", "PAIS_ID_PAIS", "PROV_ID_PROV", "CLIE_CP", "CLIE_LOCALIDAD",
            "COIV_ID_COIV", "CLIE_CODIGO", "COVE_ID_COVE", "CLIE_ALIC_PER_CABA",
            "CLIE_ALIC_PER_BA", "DESCUENTO", "id"
        };

        #endregion
    }
}

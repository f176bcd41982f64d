/*
 * Gives the POS a short entry point to the remote customer API: each method forwards to
 * ClienteApiService, adding the shared General.clientConfiguration, so callers pass only the data
 * and the context. TryGetClientePOS wraps the lookup by id in a try pattern for callers that must
 * not fail on network or other errors.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using CalmeFen.Interfaces;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Services;

namespace CalmeFen.POS.Helpers
{
    internal class CalmeFenAPIUtils
    {
        public static ClienteModel CreateOrUpdateRemoteCurstomer(ClienteModel customer, IContext context)
        {
            return ClienteApiService.CreateOrUpdateRemoteCustomer(customer, General.clientConfiguration, context);
        }

        internal static ClienteModel GetClientePOS(long id, IContext context)
        {
            return ClienteApiService.GetClientePOS(id, General.clientConfiguration, context);
        }

        internal static bool TryGetClientePOS(long id, IContext context, out ClienteModel customer)
        {
            // Returns false both when the service returns null and when any exception is raised;
            // HTTP failures and all other exceptions are handled the same way, leaving customer
            // null.
            try
            {
                customer = GetClientePOS(id, context);
                return customer != null;
            }
            catch (HttpRequestException)
            {
                customer = null;
                return false;
            }
            catch (Exception)
            {
                customer = null;
                return false;
            }
        }

        internal static ClienteModel FindClientePOS(ClienteModel customer, IContext context)
        {
            return ClienteApiService.FindClientePOS(customer, General.clientConfiguration, context);
        }

        internal static ClienteModel FindClientePOSByDocument(string documentNumber, IContext context)
        {
            return ClienteApiService.FindClientePOSByDocument(documentNumber, General.clientConfiguration, context);
        }

        internal static IEnumerable<ClienteModel> SearchClientePOS(string searchText, IContext context)
        {
            // The free search text is handed to the service's search by document.
            return ClienteApiService.SearchClientePOSByDocument(searchText, General.clientConfiguration, context);
        }

        internal static bool IsDuplicateCustomerError(string error)
        {
            return ClienteApiService.IsDuplicateCustomerError(error);
        }
    }
}

/*
 * Builds readable error lines for entities that fail to save and appends them to a list the caller
 * owns. ProcesarError forwards to AgregarError with no extra message; entityName does not appear
 * in the text.
 */
using CalmeFen.Interfaces;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using CalmeFen.Libs;
using System.Collections.Generic;
using CalmeFen.POS.Business.Models;

namespace CalmeFen.POS.Business.Helpers
{
    public class Sincronizador
    {
        IContext context;
        public Sincronizador(IContext context)
        {
            this.context = context;
        }
        public void ProcesarError(SaveResultFull result, string entityName, IInstance instance, List<string> errors, string name, string res)
        {
            this.AgregarError(result, instance, errors, name, res);
        }
        private void AgregarError(SaveResultFull result, IInstance instance, List<string> errors, string name, string res)
        {
            AgregarError(result, instance, errors, name, res, null);
        }
        private void AgregarError(SaveResultFull result, IInstance instance, List<string> errors, string name, string res, string mensajeAdicional)
        {
            mensajeAdicional = string.IsNullOrWhiteSpace(mensajeAdicional) ? string.Empty : $"({mensajeAdicional})";
            // Produces "name: error(extra) => key", where the error part is result.error passed
            // through IsNull with res. The parentheses appear only when the extra message has
            // non-whitespace text, and a null key leaves nothing after the arrow.
            errors.Add($"{name}: {result.error.IsNull(res)}" + mensajeAdicional + $" => {instance.key?.ToString()}");
        }
    }
}

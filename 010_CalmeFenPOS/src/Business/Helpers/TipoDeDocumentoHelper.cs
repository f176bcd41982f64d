/*
 * Reports whether a nullable document-type id is CUIT by looking up its AFIP record and comparing
 * TIDD_NUMERO_AFIP; a null id gives false.
 */
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Business.Helpers
{
    public class TipoDeDocumentoHelper
    {
        public bool EsCUIT(long? idTipo)
        {
            if (idTipo != null)
            {
                return General.GetTipoDocumentoAFIPFromId(idTipo)
                    .TIDD_NUMERO_AFIP == CalmeFen.Interfaces.EnumTipoDocumento.CUIT;
            }
            else
            {
                return false;
            }
        }
    }
}

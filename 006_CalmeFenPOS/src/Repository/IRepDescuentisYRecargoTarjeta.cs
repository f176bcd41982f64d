/*
 * Repository contract for card discount and surcharge rules. It lists active instalment counts for
 * a bank, branch and card, filters instances, and saves one, optionally forcing an insert.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Repository
{
    public interface IRepDescuentisYRecargoTarjeta: IRepository
    {
        ObservableCollection<int> GetActiveCuotas(long bancoId, long sucursalId, long tarjetaId, IContext context);
        IEnumerable<DescuentosYRecargosTarjeta> GetInstances(IContext context, string filter);
        void SaveInstance(DescuentosYRecargosTarjeta m, IContext context, bool forceInsert = false);
    }
}

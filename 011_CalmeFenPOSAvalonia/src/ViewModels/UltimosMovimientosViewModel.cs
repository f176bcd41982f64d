/*
 * Fills Movimientos once, in the constructor, from the repository's GetLastOperations; nothing
 * here reloads it afterwards, so the view shows a snapshot.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using CalmeFen.Interfaces;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Avalonia.ViewModels
{
    public class UltimosMovimientosViewModel: ViewModelBase
    {

		public ObservableCollection<RegistroMovimientoCaja> Movimientos { get; } = new ObservableCollection<RegistroMovimientoCaja>();


		public UltimosMovimientosViewModel(IContext context)
		{

			RepRegistroMovimientoCaja rep = new(context);

			IEnumerable<IInstance> lstMovimientos = rep.GetLastOperations(context);

			foreach (IInstance item in lstMovimientos)
			{
				// This cast throws InvalidCastException if the repository yields any other
				// IInstance type.
				RegistroMovimientoCaja regMov = (RegistroMovimientoCaja)item;

				Movimientos.Add(regMov);
			}
			
		}

	}
}

namespace CalmeFen.Interfaces
{
	/// <summary>
	/// Describe una columna de una lista o de un grid.
	/// </summary>
	public interface IColumn
	{
		string title {get;set;}
		string field {get;set;}
		EnumIdTipoDato dataType { get; }

		/// <summary>
		/// Sort direction of the column.
		/// </summary>
		string Sentido { get; set; }

		int OrdenColumna {get;set;}

		/// <summary>
		/// Null when the column is not in the list order.
		/// </summary>
		int? OrdenLista { get; set; }

		TipoOperacion TipoOperacion { get; set; }

		//Para los gráficos.
		EnumPivotModes PivotMode { get; set; }

		bool encrypted {get;set;}
	}
}

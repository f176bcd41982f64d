namespace CalmeFen.Interfaces
{
	/// <summary>
	/// Un hijo de esta interfaz define un filtro para una vista.
	/// </summary>
	public interface IFilter
	{
        string columnName { get; set; }
        /// <summary>
        /// The @ is needed because operator is a C# keyword.
        /// </summary>
        EnumOperador @operator { get; set; }
        int? id { get; set; }
        /// <summary>
        /// Value compared against the column; operators without an operand do not need it.
        /// </summary>
        object operating { get; set; }
	}
}

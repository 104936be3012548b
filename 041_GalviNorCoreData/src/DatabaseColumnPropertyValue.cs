namespace GalviNor.Core.Data
{
	/// <summary>
	/// Represent a class that connect a database column linked to a CLI type property and a property value.
	/// </summary>
	public class DatabaseColumnPropertyValue
	{
		/// <summary>
		/// Database column name.
		/// </summary>
		public string ColumnName { get; set; }

		/// <summary>
		/// CLI class property name.
		/// </summary>
		public string PropertyName { get; set; }

		/// <summary>
		/// CLI class property value.
		/// </summary>
		public object Value { get; set; }
	}
}

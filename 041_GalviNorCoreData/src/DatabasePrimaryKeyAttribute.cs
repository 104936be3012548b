using System;

namespace GalviNor.Core.Data
{
	/// <summary>
	/// A class for defining database primary keys linked to CLI type properties.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
	public class DatabasePrimaryKeyAttribute : Attribute
	{
		public DatabasePrimaryKeyAttribute()
		{
			// Auto defaults to true, so a composite key given as colon-joined names must set Auto
			// to false explicitly.
			this.Auto = true;
		}

		/// <summary>
		/// Database table primary key column names (join names separated by : for multiple columns)
		/// </summary>
		public string ColumnName { get; set; }

		/// <summary>
		/// Indicates whether the database field should automatically be incremented for ADO.NET based databases, this properly can only be used on single primary key columns.
		/// </summary>
		public bool Auto { get; set; }
	}
}

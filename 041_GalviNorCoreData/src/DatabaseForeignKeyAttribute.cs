using System;
using System.Linq;

namespace GalviNor.Core.Data
{
	/// <summary>
	/// A class for defining database foreign keys linked to CLI type properties, also supports data binding when set.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
	public class DatabaseForeignKeyAttribute : Attribute
	{
		public DatabaseForeignKeyAttribute()
		{
			// Both bindings default to off, so a foreign key property is neither loaded nor saved
			// automatically unless the attribute sets them explicitly.
			this.GetObjectBinding = false;
			this.SetObjectBinding = false;
		}

		/// <summary>
		/// Table primary key columns in the order of the CLI primary key defined instance property columns
		/// </summary>
		public string ColumnName { get; set; }

		/// <summary>
		/// Determine if the value will be loaded from cache or the database or WebAPI end-point, if not, the value should be set on the CLI class instance.
		/// </summary>
		public bool GetObjectBinding { get; set; }

		/// <summary>
		/// Determine if the value must be stored in the database or the WebAPI end-point.
		/// </summary>
		public bool SetObjectBinding { get; set; }
	}
}

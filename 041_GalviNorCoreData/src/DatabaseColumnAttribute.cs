using System;
using System.Linq;

namespace GalviNor.Core.Data
{
	/// <summary>
	/// A class for defining database columns linked to CLI type properties, also supports data binding when set.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
	public class DatabaseColumnAttribute: Attribute
	{
		public DatabaseColumnAttribute()
		{
			// By default the column accepts NULL, is not computed, and is neither loaded nor saved
			// automatically, so each binding must be switched on per property.
			this.AllowNullValue = true;
			this.ComputedValue = false;
			// The two binding flags are set separately, so enabling one leaves the other off.
			this.GetObjectBinding = false;
			this.SetObjectBinding = false;
		}

		public DatabaseColumnAttribute(string columnName, bool allowNullValue) : this()
		{
			this.ColumnName = columnName;
			this.AllowNullValue = allowNullValue;
		}

		/// <summary>
		/// Property column name.
		/// </summary>
		public string ColumnName { get; set; }
		
		/// <summary>
		/// Indicates whether the information stored in a instance variable can be NULL.
		/// </summary>
		public bool AllowNullValue { get; set; }
		
		/// <summary>
		/// A computed column is computed from an expression that can use other columns in the same table.
		/// </summary>
		public bool ComputedValue { get; set; }
		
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

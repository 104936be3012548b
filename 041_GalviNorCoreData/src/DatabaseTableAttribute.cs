using System;
using System.Collections.Generic;
using System.Linq;

namespace GalviNor.Core.Data
{
	/// <summary>
	/// A class for defining database table attributes linked to CLI type classes.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, AllowMultiple = false)]
	public class DatabaseTableAttribute : Attribute
	{
		public DatabaseTableAttribute()
		{
			// PrimaryKeyAuto defaults to true, so a colon-joined composite PrimaryKey needs it set
			// to false explicitly.
			this.PrimaryKeyAuto = true;
		}

		public DatabaseTableAttribute(string name, string schema, string primaryKey)
			: this(name, schema, primaryKey, true)
		{
		}

		public DatabaseTableAttribute(string name, string schema, string primaryKey, bool primaryKeyAuto)
		{
			this.Name = name;
			this.Schema = schema;
			this.PrimaryKey = primaryKey;
			this.PrimaryKeyAuto = primaryKeyAuto;
		}

		/// <summary>
		/// Database table schema name
		/// </summary>
		public string Schema { get; set; }

		/// <summary>
		/// Database table name
		/// </summary>
		public string Name { get; set; }

		/// <summary>
		/// Database table primary key columns (join names separated by : for multiple columns)
		/// </summary>
		public string PrimaryKey { get; set; }

		/// <summary>
		/// Indicates whether the database field should automatically be incremented for ADO.NET based databases, this properly can only be used on single primary key columns.
		/// </summary>
		public bool PrimaryKeyAuto { get; set; }

		public int PrimaryKeyColumnsCount()
		{
			if (string.IsNullOrEmpty(this.PrimaryKey))
				return 0;
			
			// Only outer whitespace is trimmed. "Id:Code" gives 2, and "Id:" also gives 2 with an
			// empty second name.
			var columns = this.PrimaryKey.Trim().Split(':');
			
			return columns.Length;
		}

		public List<string> PrimaryKeyColumns()
		{
			// An unset key yields null, not an empty list, though the count method reports 0.
			if (string.IsNullOrEmpty(this.PrimaryKey) == true)
				return null;

			var columns = this.PrimaryKey.Trim().Split(':');

			return columns.ToList<string>(); 
		}
	}
}

/*
 * Holds a table update request: table name, columns to write and filter groups; the constructor
 * creates both lists empty and leaves the name null.
 */
using System.Collections.Generic;

namespace GalviNor.Core.Data
{
	/// <summary>
	/// Represents args for UpdateDataRow function.
	/// </summary>
	public class UpdateDataTableArgs
	{
		public UpdateDataTableArgs()
		{
			this.TableName = null;
			this.Columns = new List<DataTableUpdateColumn>();
			this.FilterGroups = new List<DbColumnFilterGroup>();
		}

		public string TableName { get; set; }
		public List<DataTableUpdateColumn> Columns { get; set; }
		public List<DbColumnFilterGroup> FilterGroups { get; set; }
	}
}

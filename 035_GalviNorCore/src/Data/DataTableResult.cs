/*
 * Holds a query's DataTable together with an item count, the SQL text and a DbPaging value, as
 * plain settable properties with no logic linking them.
 */
using System.Data;

namespace GalviNor.Core.Data
{
	public class DataTableResult
	{
		#region -Attribute-

		private string sqlCommandText;

		private DataTable data;

		#endregion

		#region -Constructor-

		public DataTableResult()
		{
		}

		/// <summary>
		/// TotalItems is stored as given and is not taken from Data's row count; SqlCommandText and
		/// Paging stay null.
		/// </summary>
		public DataTableResult(DataTable data, int totalItems)
		{
			this.Data = data;
			this.TotalItems = totalItems;
		}

		#endregion

		#region -Property-

		public string SqlCommandText
		{
			get { return sqlCommandText; }
			set { sqlCommandText = value; }
		}

		public DataTable Data
		{
			get { return data; }
			set { data = value; }
		}

		private DbPaging paging;
		public DbPaging Paging
		{
			get { return paging; }
			set { paging = value; }
		}

		private int totalItems;
		public int TotalItems
		{
			get { return totalItems; }
			set { totalItems = value; }
		}

		#endregion
	}
}

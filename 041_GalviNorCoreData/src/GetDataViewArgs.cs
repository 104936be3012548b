/*
 * Carries a view query request (view name, columns, sorts, filter groups, grouping filter groups
 * and paging), with every list created empty so callers can add items at once.
 */
using System.Collections.Generic;

namespace GalviNor.Core.Data
{
	/// <summary>
	/// Represents args for GetDataView function.
	/// </summary>
	public class GetDataViewArgs
	{
		public GetDataViewArgs()
		{
			// Only the lists get instances; ViewName and Paging start null, so readers of these
			// two need a null check.
			this.ViewName = null;
			this.Columns = new List<DbColumn>();
			this.Sorts = new List<DbColumnSort>();
			this.FilterGroups = new List<DbColumnFilterGroup>();
			this.GroupingFilterGroups = new List<DbColumnFilterGroup>();
			this.Paging = null;
		}
		
		public string ViewName { get; set; }
		public List<DbColumn> Columns { get; set; }
		public List<DbColumnFilterGroup> FilterGroups { get; set; }
		public List<DbColumnSort> Sorts { get; set; }
		public List<DbColumnFilterGroup> GroupingFilterGroups { get; set; }
		public DbPaging Paging { get; set; }
	}
}

/*
 * A measure unit that adds a whole-number count of minutes.
 */
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities {
	public class TimeUnit : MeasureUnit {
		public int Minutes { get; set; }
	}
}

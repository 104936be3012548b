namespace JalriNo.Integration.BusinessEntities
{
	/// <summary>
	/// Bunch is the only unit, and OrderLine starts every line with it.
	/// </summary>
	public enum UnitOfMeasure
	{
		Bunch
	}
}

namespace JalriNo.Integration.Evrizo.BusinessEntity
{
    /// <summary>
    /// Adds no members; all state and behaviour come from BusinessEntity.
    /// </summary>
    public class EvrizoSalesBusinessEntity : JalriNo.Common.BusinessEntities.BusinessEntity
    {
        public EvrizoSalesBusinessEntity()
            :base()
        {
        }
	}
}

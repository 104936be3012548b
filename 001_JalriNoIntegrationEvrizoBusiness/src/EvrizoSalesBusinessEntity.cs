namespace JalriNo.Integration.Evrizo.BusinessEntity
{
    /// <summary>
    /// One weekly estimate line of a customer group (read by EvrizoSalesDataAccess.TransferEstimates).
    /// </summary>
    public class EvrizoSalesBusinessEntity : JalriNo.Common.BusinessEntities.BusinessEntity
    {
        public EvrizoSalesBusinessEntity()
            :base()
        {
        }

        public string week { get; set; }
        public string CustomerGroupAccountNumber { get; set; }
        public string comercia { get; set; }
        public string FlowerCode { get; set; }
        public string ColorCode { get; set; }
        public int TotalStems { get; set; }
	}
}

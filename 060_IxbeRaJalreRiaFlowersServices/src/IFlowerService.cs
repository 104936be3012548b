/*
 * Exposes flower lookup data over WCF: four operations return reference lists (types, colors,
 * grades, varieties) and one returns the specification for a combination of codes. The
 * implementing class reads a connection string and a prefix from app settings when it is
 * constructed. Each operation then builds a new FlowersDataAccess from those two values and
 * returns its result unchanged, so no state is kept between calls.
 */
namespace IxbeRa.JalreRia.Flowers.Services
{
    using System.Collections.Generic;
    using System.ServiceModel;
    using IxbeRa.JalreRia.Flowers.BusinessEntities;
    using IxbeRa.JalreRia.Flowers.DataAccess;
    using System.Configuration;

    [ServiceContract]
    public interface IIFlowerService
    {
        [OperationContract]
        List<TipoFlor> GetFlowerTypes();
        [OperationContract]
        List<ColorFlor> GetFlowerColors();
        [OperationContract]
        List<CalidadFlor> GetFlowerGrades();
        [OperationContract]
        List<VariedadFlor> GetFlowerVarieties();
        [OperationContract]
        FlowerSpecification GetFlowerSpecification(string flowerCode, string flowerColorGroupCode, string flowerColorCode, string flowerVarietyCode);
    }

    public class IFlowerService : IIFlowerService
    {
        /// <summary>
        /// Both settings are read in field initializers, once per service instance; a missing key
        /// gives null, which is passed on to FlowersDataAccess as is.
        /// </summary>
        private string connectionString = ConfigurationManager.AppSettings.Get("connString");
        private string prefix = ConfigurationManager.AppSettings.Get("prefix");

        #region IFlowerService Members

        public List<TipoFlor> GetFlowerTypes()
        {
            var dao = new FlowersDataAccess(prefix, connectionString);
            return dao.GetFlowerTypes();
        }

        public List<ColorFlor> GetFlowerColors()
        {
            var dao = new FlowersDataAccess(prefix, connectionString);
            return dao.GetFlowerColors();
        }

        public List<CalidadFlor> GetFlowerGrades()
        {
            var dao = new FlowersDataAccess(prefix, connectionString);
            return dao.GetFLowerGrades();
        }

        public List<VariedadFlor> GetFlowerVarieties()
        {
            var dao = new FlowersDataAccess(prefix, connectionString);
            return dao.GetFlowerVarieties();
        }

        /// <summary>
        /// The four codes are forwarded in the same order, with no checks, to
        /// GetFlowerSpecificationWithPPCodes.
        /// </summary>
        public FlowerSpecification GetFlowerSpecification(string flowerCode, string flowerColorGroupCode, string flowerColorCode, string flowerVarietyCode)
        {
            var dao = new FlowersDataAccess(prefix, connectionString);
            return dao.GetFlowerSpecificationWithPPCodes(flowerCode, flowerColorGroupCode, flowerColorCode, flowerVarietyCode);
        }

        #endregion
    }
}

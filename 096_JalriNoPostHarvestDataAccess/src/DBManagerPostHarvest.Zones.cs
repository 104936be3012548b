// The harvest zones of a block whose
// variety is active (tblFlowers.Active), and the name of an output order type.
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using JalriNo.PostHarvest.BusinessEntities;

namespace JalriNo.PostHarvest.DataAccess
{
    public partial class DBManagerPostHarvest
    {
        private const string ActiveVarietyZonesSql = " FROM dbo.tblFarmHarvestZones INNER JOIN dbo.tblFlowers ON tblFarmHarvestZones.FlowerVarietyId = tblFlowers.FlowerId WHERE tblFlowers.Active = 1";

        /// <summary>The zones of the blocks (a comma list of ids; "" for all) whose variety is active.</summary>
        public List<FarmHarvestZone> GetFarmHarvestZonesByFarmHarvestBlockIdAndActiveVarieties(string FarmHarvestBlockId)
        {
            var results = new List<FarmHarvestZone>();
            using (var connection = new SqlConnection(ConnString))
            using (var query = new SqlCommand("SELECT tblFarmHarvestZones.*" + ActiveVarietyZonesSql, connection))
            {
                if (FarmHarvestBlockId != "")
                    query.CommandText += " AND tblFarmHarvestZones.FarmHarvestBlockId IN (" + AddInListParameters(query, "@FarmHarvestBlockId", FarmHarvestBlockId) + ")";
                connection.Open();
                using (SqlDataReader reader = query.ExecuteReader())
                    while (reader.Read())
                        results.Add(LoadFarmHarvestZones(reader));
            }
            return results;
        }

        /// <summary>The active varieties of the blocks' zones as rows of (FlowerId, Variety), as DBManagerFlowers.LoadFlowerVarietyPos reads them.</summary>
        public DataTable GetFarmHarvestZonesByFarmHarvestBlockIdAndActiveVarietiesPos(string FarmHarvestBlockId)
        {
            var result = new DataTable();
            using (var connection = new SqlConnection(ConnString))
            using (var query = new SqlCommand("SELECT DISTINCT tblFlowers.FlowerId, tblFlowers.Variety" + ActiveVarietyZonesSql, connection))
            {
                if (FarmHarvestBlockId != "")
                    query.CommandText += " AND tblFarmHarvestZones.FarmHarvestBlockId IN (" + AddInListParameters(query, "@FarmHarvestBlockId", FarmHarvestBlockId) + ")";
                new SqlDataAdapter(query).Fill(result);
            }
            return result;
        }

        /// <summary>The name of an output order type (tblOutputOrderTypes); "" when none.</summary>
        public string GetOutputOrderType(int outputOrderTypeId)
        {
            using (var connection = new SqlConnection(ConnString))
            using (var query = new SqlCommand("SELECT Name FROM dbo.tblOutputOrderTypes WHERE OutputOrderTypeId = @OutputOrderTypeId", connection))
            {
                query.Parameters.AddWithValue("@OutputOrderTypeId", outputOrderTypeId);
                connection.Open();
                return (query.ExecuteScalar() ?? "").ToString();
            }
        }
    }
}

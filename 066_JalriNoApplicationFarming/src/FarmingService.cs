/*
 * Reads and writes a farm layout through FarmingRepository instances: a tree of land areas, each
 * of which may carry a planting area with sub-plantings, plus planting batches, pilot and
 * homogeneous bed samples, flower properties and disease-monitoring catalogues. Writes build a
 * SqlDatabase from the configured connection string and run every repository Save under one
 * DbTransaction, rolling back and rethrowing on failure. Tree reads first load rows into the
 * landAreasAllByLand field. Recursive helpers then filter that list by ParentId to hang children
 * under each node, down to a level limit. That field, the planting-area caches and the batch map
 * collectionBatchs are instance state, so each helper works on whatever the most recent load on
 * this instance left there.
 */
#region
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using JalriNo.Domain.Core.Entities;
using JalriNo.Domain.Farming.Entities;
using JalriNo.Infra.Data.Farming;
#endregion

namespace JalriNo.Application.Farming
{
    /// <summary>
    /// Application service behind IFarmingService. Each public method either hands off to one
    /// repository or wraps several repository calls in a transaction that it opens itself from the
    /// configured connection string.
    /// </summary>
    public class FarmingService : Core.Service, IFarmingService
    {
        /// <summary>
        /// One repository per entity type, all created by Initialize against the same connection
        /// name. The land area and planting area repositories also carry the tree and history
        /// queries that this class uses.
        /// </summary>
        protected FarmingRepository<LandArea> landAreasRepository;
        protected FarmingRepository<PlantingArea> plantingAreasRepository;
        /// <summary>
        /// Besides property reads, this repository is also the one that SaveDiseaseMonitoringRecord
        /// and SaveMonitoringCommentary delegate to.
        /// </summary>
        protected FarmingRepository<LandAreaProperty> landAreaProperty;
        protected FarmingRepository<PlantingAreaProperty> plantingAreaProperty;
        protected FarmingRepository<PlantingBatch> plantingBatchRepository;

        /// <summary>
        /// Sample repositories: the first supplies the color lookups and pilot removal, and the
        /// second the homogeneous bed query.
        /// </summary>
        protected FarmingRepository<PlantingAreaSample> plantingAreaSampleRepository;
        protected FarmingRepository<PlantingAreaSamplePopulation> plantingAreaSamplePopulationRepository;

        /// <summary>
        /// Disease-monitoring catalogue repositories, used by the save and get methods in the last
        /// regions.
        /// </summary>
        protected FarmingRepository<LandAreasMonitorSchedule> LandAreasMonitorScheduleRepository;
        protected FarmingRepository<DiseaseMonitoringSite> DiseaseMonitoringSiteRepository;
        protected FarmingRepository<DiseaseMonitoringType> DiseaseMonitoringTypeRepository;
        protected FarmingRepository<DiseaseMonitoring> DiseaseMonitoringRespository;
        protected FarmingRepository<DiseaseMonitoringGrade> DiseaseMonitoringGradeRespository;
        protected FarmingRepository<DiseaseMonitoringRecord> DiseaseMonitoringRecordRespository;
        protected FarmingRepository<DiseaseMonitoringSubRecord> DiseaseMonitoringSubRecordRespository;
        protected FarmingRepository<Disease> DiseaseRespository;
        protected FarmingRepository<FlowerTypesDisease> FlowerTypesDiseaseRespository;


        /// <summary>
        /// Target of SaveFlowerProperties, which saves each entry through SaveFlowerPropertyNew.
        /// </summary>
        protected FarmingRepository<FlowerProperties> flowerPropertiesRepository;
        protected FarmingRepository<MonitoringCommentary> monitoringCommentaryRepository;

        /// <summary>
        /// Flat list of every land area returned by the latest load. GetSubLandAreas,
        /// GetSubLandAreasPlanting and GetSubLandAreasProeperties build children by filtering it on
        /// ParentId and LandId, so they only see rows from the load that ran just before them.
        /// </summary>
        private List<LandArea> landAreasAllByLand = new List<LandArea>();
        /// <summary>
        /// MipeLandArea projection of the same rows, filled only by GetPlantingAreasHistory and
        /// read by GetMipeSubLandAreasPlanting.
        /// </summary>
        private List<MipeLandArea> MipelandAreasAllByLand = new List<MipeLandArea>();
        /// <summary>
        /// Properties of every area loaded by GetLandAreasAll, filtered per child when properties
        /// are cloned for a copy.
        /// </summary>
        private List<LandAreaProperty> landAreaPropertyAllBlock = new List<LandAreaProperty>();
        /// <summary>
        /// Copies queued by the copy branch of the private SaveLandAreas. The public SaveLandAreas
        /// saves them after the requested tree, inside the same transaction.
        /// </summary>
        private List<LandArea> landAreasCopies = new List<LandArea>();
        /// <summary>
        /// Planting rows, both top-level (null ParentId) and sub-plantings, for all land areas
        /// loaded by GetPlantingAreas.
        /// </summary>
        private List<PlantingArea> plantingAreasByLandAreaId = new List<PlantingArea>();
        /// <summary>
        /// History counterpart of plantingAreasByLandAreaId, filled by GetPlantingAreasHistory for
        /// a given dateItem.
        /// </summary>
        private List<MipePlantingArea> plantingAreasWithFarmingProperties = new List<MipePlantingArea>();
        /// <summary>
        /// Maps a caller-side batch key (PlantingBachtLocal) to the PlantingBatch id saved for it.
        /// Several planting areas that share a key therefore reuse one batch instead of each
        /// inserting a new one.
        /// </summary>
        private Dictionary<int, int> collectionBatchs = new Dictionary<int, int>();

        /// <summary>
        /// Passes the connection name to the base service and then builds every repository, so the
        /// object is usable as soon as it is constructed.
        /// </summary>
        public FarmingService(string ConnectionStringName)
            : base(ConnectionStringName)
        {
            Initialize();
        }

        /// <summary>
        /// Hides the base Initialize rather than overriding it: it runs the base setup first and
        /// then creates the repositories. A call made through a Core.Service reference runs only
        /// the base version.
        /// </summary>
        public new void Initialize()
        {
            base.Initialize();
            landAreasRepository = new FarmingRepository<LandArea>(ConnectionStringName);
            plantingAreasRepository = new FarmingRepository<PlantingArea>(ConnectionStringName);
            landAreaProperty = new FarmingRepository<LandAreaProperty>(ConnectionStringName);
            plantingAreaProperty = new FarmingRepository<PlantingAreaProperty>(ConnectionStringName);
            plantingBatchRepository = new FarmingRepository<PlantingBatch>(ConnectionStringName);
            plantingAreaSampleRepository = new FarmingRepository<PlantingAreaSample>(ConnectionStringName);
            plantingAreaSamplePopulationRepository = new FarmingRepository<PlantingAreaSamplePopulation>(ConnectionStringName);
            flowerPropertiesRepository = new FarmingRepository<FlowerProperties>(ConnectionStringName);
            LandAreasMonitorScheduleRepository = new FarmingRepository<LandAreasMonitorSchedule>(ConnectionStringName);
            DiseaseMonitoringSiteRepository = new FarmingRepository<DiseaseMonitoringSite>(ConnectionStringName);
            DiseaseMonitoringTypeRepository = new FarmingRepository<DiseaseMonitoringType>(ConnectionStringName);
            DiseaseMonitoringRespository = new FarmingRepository<DiseaseMonitoring>(ConnectionStringName);
            DiseaseMonitoringGradeRespository = new FarmingRepository<DiseaseMonitoringGrade>(ConnectionStringName);
            FlowerTypesDiseaseRespository = new FarmingRepository<FlowerTypesDisease>(ConnectionStringName);
            DiseaseMonitoringSubRecordRespository = new FarmingRepository<DiseaseMonitoringSubRecord>(ConnectionStringName);
            DiseaseMonitoringRecordRespository = new FarmingRepository<DiseaseMonitoringRecord>(ConnectionStringName);
            DiseaseRespository = new FarmingRepository<Disease>(ConnectionStringName);
            monitoringCommentaryRepository = new FarmingRepository<MonitoringCommentary>(ConnectionStringName);
        }

        #region Land Areas methods.

        /// <summary>
        /// Saves a whole land-area tree atomically. The requested entries are saved first, then any
        /// copies the copy branch queued, and the commit comes only after both; any exception rolls
        /// everything back and is rethrown unchanged.
        /// </summary>
        public void SaveLandAreas(List<LandArea> landAreas)
        {
            try
            {
                SqlDatabase db;
                // Looks the name up in the configuration's connection strings; an unknown name
                // yields null there, and reading .ConnectionString then throws.
                db = new SqlDatabase(System.Configuration.ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString);
                using (DbConnection connection = db.CreateConnection())
                {
                    connection.Open();
                    DbTransaction transaction = connection.BeginTransaction();
                    try
                    {
                        // The same db and transaction flow through every nested save, including
                        // planting areas and batches, so one commit covers all of them.
                        SaveLandAreas(landAreas, db, transaction);
                        // Copies are only known after the first pass has walked the tree, so they
                        // are saved in a second pass on the same transaction.
                        if (landAreasCopies.Count > 0)
                        {
                            SaveLandAreas(landAreasCopies, db, transaction);
                        }
                        transaction.Commit();
                        connection.Close();
                        connection.Dispose();
                    }
                    catch (Exception)
                    {
                        // Rollback undoes the areas, planting areas and batches written so far
                        // before the exception propagates.
                        transaction.Rollback();
                        connection.Close();
                        connection.Dispose();
                        throw;
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Walks one level of the tree and recurses into LandAreas, sharing the caller's db and
        /// transaction. Each entry either asks for a copy of an existing area (LandAreaIdCopy set)
        /// or is saved itself, followed by its planting area and then its children. The list is
        /// validated first; a failed check throws a general Exception with a fixed message, which
        /// the public method turns into a rollback.
        /// </summary>
        private void SaveLandAreas(List<LandArea> landAreas, Database db, DbTransaction transaction)
        {
            try
            {
                if (ValidateLandArea(landAreas) == true)
                {
                    foreach (LandArea landArea in landAreas)
                    {
                        // Copy branch: the entry itself is not passed to the repository. Instead
                        // the source area and its descendants up to four levels are loaded and
                        // queued in landAreasCopies, and only the entry's own LandAreas are saved
                        // now.
                        if (!string.IsNullOrEmpty(landArea.LandAreaIdCopy))
                        {
                            var landAreaCopy = new LandArea();

                            // GetLandAreasAll returns the source with its Id and the Ids of its
                            // loaded descendants set to "-1", or null when the source is missing
                            // or has Deleted set. It also replaces landAreasAllByLand and
                            // landAreaPropertyAllBlock.
                            landAreaCopy = GetLandAreasAll(db, landArea.LandAreaIdCopy, 4);

                            // When the source is not found, an empty area tied to the requesting
                            // entry's LandId is queued instead.
                            if (landAreaCopy == null)
                            {
                                landAreaCopy = new LandArea();
                                landAreaCopy.Id = "-1";
                                landAreaCopy.LandId = landArea.LandId;
                            }

                            // Name, dates, properties and creation user come from the requesting
                            // entry, while the modification and global fields are cleared. The
                            // caller's LandAreasProperties replace those of the source root.
                            landAreaCopy.Name = landArea.Name;
                            landAreaCopy.Code = landArea.Name;
                            landAreaCopy.BuildingDate = landArea.BuildingDate;
                            landAreaCopy.LandAreasProperties = landArea.LandAreasProperties;
                            landAreaCopy.CreationUser = landArea.CreationUser;
                            landAreaCopy.CreationUtcDateTime = DateTime.Now;
                            landAreaCopy.ModificationUser = null;
                            landAreaCopy.ModificationUtcDateTime = null;
                            landAreaCopy.GlobalId = null;
                            landAreaCopy.GlobalModificationUtcDate = null;

                            landAreasCopies.Add(landAreaCopy);
                            if (landArea.LandAreas != null)
                            {
                                SaveLandAreas(landArea.LandAreas, db, transaction);
                            }
                        }
                        else
                        {
                            // Children records how many direct sub-areas the entry is sent with; 0
                            // when LandAreas is null.
                            if (landArea.LandAreas != null)
                            {
                                landArea.Children = landArea.LandAreas.Count;
                            }
                            else
                            {
                                landArea.Children = 0;
                            }

                            // Only roots (null ParentId) get FullCode, FullName and Level here;
                            // children receive them from the parent loop below before they are
                            // saved.
                            if (landArea.ParentId == null)
                            {
                                landArea.FullCode = landArea.Code;
                                landArea.FullName = landArea.Name;
                                landArea.Level = 1;
                            }
                            // Save returns the id that becomes the parent link for the planting
                            // area and the children, so it must run before both.
                            int landAreaId = landAreasRepository.Save(landArea, db, transaction);
                            if (landArea.PlantingArea != null)
                            {
                                // The planting area is linked to the new id and saved in the same
                                // transaction, so its batch and sub-plantings roll back together
                                // with the area.
                                landArea.PlantingArea.LandAreaId = landAreaId.ToString();
                                SavePlantingArea(landArea.PlantingArea, db, transaction);
                            }

                            if (landArea.LandAreas != null)
                            {
                                landArea.Children = landArea.LandAreas.Count;
                                // Example: a root with Code "A", Level 1, saved with id 10, and a
                                // child with Code "B1". The child gets ParentId "10", Level 2 and
                                // FullCode "A:B1", and its own child "C" later gets Level 3 and
                                // "A:B1:C". FullName is joined the same way.
                                foreach (var subLandArea in landArea.LandAreas)
                                {
                                    subLandArea.ParentId = landAreaId.ToString();
                                    subLandArea.Level = landArea.Level + 1;
                                    subLandArea.FullCode = landArea.FullCode + ":" + subLandArea.Code;
                                    subLandArea.FullName = landArea.FullName + ":" + subLandArea.Name;
                                }
                                // The recursive call comes after these fields are set, so the
                                // children take the save branch with ParentId already filled and
                                // keep the computed paths.
                                SaveLandAreas(landArea.LandAreas, db, transaction);
                            }
                        }
                    }
                }
                else
                {
                    throw new Exception("Debe de ingresar todos los campos.");
                }
            }
            catch (Exception)
            {

                throw;
            }
        }


        /// <summary>
        /// Returns false on the first entry whose Name equals string.Empty or whose Area is
        /// negative, and true otherwise. A null Name does not equal string.Empty, so it passes.
        /// </summary>
        private bool ValidateLandArea(List<LandArea> landAreas)
        {
            foreach (LandArea landArea in landAreas)
            {
                if (landArea.Name == string.Empty)
                {
                    return false;
                }

                if (landArea.Area < 0)
                {
                    return false;
                }

                if (landArea.LandAreas != null)
                {
                    ValidateLandArea(landArea.LandAreas);
                }
            }
            return true;
        }

        /// <summary>
        /// Loads and shapes a land-area tree. With no landAreaId it loads every area of the land
        /// (landId must parse as an int) and returns the roots: entries with that LandId, no
        /// ParentId and no Deleted. With a landAreaId it returns just that entry if it is not
        /// deleted. Level 1 returns the entries without expanding them; any other value expands
        /// them through GetSubLandAreas, and 0 gives the full subtree.
        /// </summary>
        public List<LandArea> GetLandAreas(string landAreaId, string landId, int level)
        {
            if (landAreaId == null)
            {
                // The load replaces the landAreasAllByLand cache that GetSubLandAreas filters, so
                // this must run before the expansion.
                landAreasAllByLand = landAreasRepository.GetLandAreasByLandId(int.Parse(landId));
            }
            else
            {
                // With a landAreaId, Get supplies the rows; the subtree filter below can only find
                // children that are among the rows Get returned.
                landAreasAllByLand = landAreasRepository.Get(landAreaId, null);
            }

            List<LandArea> listLandAreas = new List<LandArea>();

            if (landAreaId == null)
            {
                listLandAreas = landAreasAllByLand.Where(l => l.LandId == landId && l.ParentId == null && !l.Deleted.HasValue).ToList();
            }
            else
            {
                listLandAreas = landAreasAllByLand.Where(l => l.Id == landAreaId && !l.Deleted.HasValue).ToList();
            }


            foreach (LandArea landArea in listLandAreas)
            {
                if (level != 1)
                {
                    GetSubLandAreas(landArea, level, 2);
                }
            }
            return listLandAreas;
        }

        /// <summary>
        /// Sets landArea.LandAreas to its non-deleted children from the cache, then recurses,
        /// raising levelStop by one per level, until depth &lt;= levelStop stops before the next
        /// level. Traced from GetLandAreas (levelStop 2): depth 2 fills the root's children and
        /// stops, and depth 3 also fills the grandchildren. Depth 0 or below never satisfies depth
        /// &gt; 0, so the whole subtree is loaded. It only reads landAreasAllByLand, so it must
        /// follow a load.
        /// </summary>
        public void GetSubLandAreas(LandArea landArea, int depth, int levelStop)
        {
            landArea.LandAreas =
                landAreasAllByLand.Where(l => l.ParentId == landArea.Id && l.LandId == landArea.LandId && !l.Deleted.HasValue).ToList();

            if (landArea.LandAreas.Count > 0)
            {
                foreach (var landAreaSub in landArea.LandAreas)
                {
                    // The stop test uses no per-child state, so when it holds it breaks at the
                    // first child and none of the children are expanded.
                    if (depth <= levelStop && depth > 0)
                    {
                        break;
                    }
                    GetSubLandAreas(landAreaSub, depth, levelStop + 1);
                }
            }
        }

        /// <summary>
        /// Marks an area and its subtree as deleted instead of removing rows. It loads the subtree
        /// through GetLandAreas at level 0 (full depth), sets Deleted to the current local time
        /// and, where a planting area is attached, its RemovingDate, then persists everything
        /// through SaveLandAreas in one transaction. The readers in this class filter on Deleted,
        /// so marked areas drop out of later trees.
        /// </summary>
        public void DeleteLandArea(string landAreaId)
        {
            var landAreasToDelete = new List<LandArea>();
            var landAreasByLandAreId = landAreasRepository.Get(landAreaId, null);
            string landId = "";

            // GetLandAreas needs the LandId; it comes from the first row Get returns and stays
            // null when Get returns nothing.
            landId = landAreasByLandAreId.Select(l => l.LandId).FirstOrDefault();
            var listLandAreas = new List<LandArea>();
            listLandAreas = GetLandAreas(landAreaId, landId, 0);


            foreach (LandArea landArea in listLandAreas)
            {
                // Children is the count stored on the loaded row. Entries with children are marked
                // recursively, and leaves are marked directly.
                if (landArea.Children > 0)
                {
                    UpdateDelete(landArea);
                }
                else
                {
                    landArea.Deleted = DateTime.Now;

                    if (landArea.PlantingArea != null)
                    {
                        landArea.PlantingArea.RemovingDate = DateTime.Now;
                    }
                }
            }
            SaveLandAreas(listLandAreas);
        }

        /// <summary>
        /// Marks the node and, depth first, every descendant in LandAreas as deleted. Planting
        /// areas get a RemovingDate only on descendants whose stored Children is 0.
        /// </summary>
        private void UpdateDelete(LandArea landArea)
        {
            landArea.Deleted = DateTime.Now;

            if (landArea.LandAreas != null)
            {
                foreach (var sublandArea in landArea.LandAreas)
                {
                    if (sublandArea.Children == 0)
                    {
                        if (sublandArea.PlantingArea != null)
                        {
                            sublandArea.PlantingArea.RemovingDate = DateTime.Now;
                        }
                    }
                    UpdateDelete(sublandArea);
                }
            }
        }

        /// <summary>
        /// landAreaId is used as the parent key; GetLandAreasAll passes a comma-joined list of ids
        /// through the private overload.
        /// </summary>
        public List<LandAreaProperty> GetLandAreaPropertyByLandAreaId(string landAreaId)
        {
            return landAreaProperty.GetEntitiesByParentId(landAreaId, null, null); //null
        }

        /// <summary>
        /// Overload for the copy flow, which hands over the Database of the save in progress
        /// instead of null.
        /// </summary>
        private List<LandAreaProperty> GetLandAreaPropertyByLandAreaId(string landAreaId, Database db)
        {
            return landAreaProperty.GetEntitiesByParentId(landAreaId, null, db); //null
        }
        #endregion

        #region Planting Areas methods.

        /// <summary>
        /// Saves a top-level planting area and its sub-plantings under the caller's transaction.
        /// When sub-plantings exist, the parent's summary fields are derived from them, a batch is
        /// resolved or created, the parent is saved to get its id, and each sub-planting is then
        /// linked and saved. When PlantingAreas is null, only Level is set and nothing is written.
        /// </summary>
        public void SavePlantingArea(PlantingArea plantingArea, Database db, DbTransaction transaction)
        {
            try
            {

                plantingArea.Level = 1;
                string OwnerEmployeeId = null;

                // Next batch sequence is the current maximum plus one, read once per call; for
                // example, a maximum of 41 gives 42 to a batch created below.
                int sequence = plantingBatchRepository.GetPlantingBatchsMaxSequence(db) + 1;

                if (plantingArea.PlantingAreas != null)
                {
                    // Children grows by the number of sub-plantings whose Id is "-1"; for example,
                    // a stored 3 plus two such entries gives 5.
                    plantingArea.Children += plantingArea.PlantingAreas.Where(p => p.Id == "-1").Count();
                    // A partial parent has its variety, type, date, season, removal cause and
                    // notes cleared, and its display later shows "Multi..". Otherwise it mirrors
                    // the first sub-planting, which must exist or index 0 throws.
                    if (plantingArea.IsPartial)
                    {
                        plantingArea.FlowerVarietyId = null;
                        plantingArea.TypeId = null;
                        plantingArea.PlantingDate = null;
                        plantingArea.SeasonId = null;
                        plantingArea.RemovingCauseId = null;
                        plantingArea.Notes = null;
                    }
                    else
                    {
                        var partialPLantingAreaTemplate = plantingArea.PlantingAreas[0];
                        plantingArea.FlowerVarietyId = partialPLantingAreaTemplate.FlowerVarietyId;
                        plantingArea.PlantingBatchId = partialPLantingAreaTemplate.PlantingBatchId;
                        plantingArea.PlantingDate = partialPLantingAreaTemplate.PlantingDate;
                        // A season of "-1" is stored as null.
                        plantingArea.SeasonId = partialPLantingAreaTemplate.SeasonId == "-1" ? null : partialPLantingAreaTemplate.SeasonId;
                        plantingArea.RemovingCauseId = partialPLantingAreaTemplate.RemovingCauseId;
                        plantingArea.OwnerEmployeeId = partialPLantingAreaTemplate.OwnerEmployeeId;
                        plantingArea.Notes = partialPLantingAreaTemplate.Notes;
                        plantingArea.TypeId = partialPLantingAreaTemplate.TypeId;
                    }

                    // The parent gets a RemovingDate only when every sub-planting has one, and it
                    // takes the latest of them; a single sub-planting without one leaves the
                    // parent's value as it was.
                    if (plantingArea.PlantingAreas.Count(p => !p.RemovingDate.HasValue) == 0)
                    {
                        plantingArea.RemovingDate = plantingArea.PlantingAreas.Max(p => p.RemovingDate);
                    }

                    // The first non-null owner among the sub-plantings becomes the parent's owner
                    // and, below, every sub-planting's owner. When none has one, the sub-plantings
                    // all get null.
                    if (plantingArea.PlantingAreas.Count(p => p.OwnerEmployeeId != null) > 0)
                    {
                        OwnerEmployeeId = plantingArea.PlantingAreas.Where(p => p.OwnerEmployeeId != null).Select(p => p.OwnerEmployeeId).FirstOrDefault();
                        plantingArea.OwnerEmployeeId = OwnerEmployeeId;
                    }
                }

                if (plantingArea.PlantingAreas != null)
                {
                    // A PlantingBachtLocal other than null and -1 is looked up in
                    // collectionBatchs; a missing key yields 0 from FirstOrDefault. A new batch is
                    // then inserted, dated by the first sub-planting with Id "-1", and remembered
                    // under the key. Example: two planting areas with key 5 in one save; the first
                    // inserts a batch, say id 37, and stores 5→37, and the second finds 37 and
                    // reuses it.
                    int? idBatch = null;
                    if (plantingArea.PlantingBachtLocal != null && plantingArea.PlantingBachtLocal != -1)
                    {
                        idBatch = collectionBatchs.Where(b => b.Key == plantingArea.PlantingBachtLocal).Select(b => b.Value).FirstOrDefault();
                        if (idBatch == 0)
                        {
                            DateTime? dateBatch = plantingArea.PlantingAreas.Where(p => p.Id == "-1").Select(p => p.PlantingDate).FirstOrDefault();
                            // With no "-1" sub-planting, or a null date on it, no batch is created
                            // and idBatch stays 0, which becomes null below.
                            if (dateBatch != null)
                            {
                                var PlatingBach = new PlantingBatch();
                                PlatingBach.Sequence = sequence;
                                PlatingBach.PlantingDate = dateBatch.Value;
                                idBatch = plantingBatchRepository.Save(PlatingBach, db, transaction);
                                collectionBatchs.Add(plantingArea.PlantingBachtLocal.Value, idBatch.Value);
                            }
                        }
                    }
                    else
                    {
                        // Reached when the key is null or -1. The extra -1 test means only a null
                        // key with a non-empty PlantingBatchId reuses that id, which must parse as
                        // an int.
                        if ((plantingArea.PlantingBatchId != null) && plantingArea.PlantingBachtLocal != -1
                          && plantingArea.PlantingBatchId != "")
                        {
                            idBatch = int.Parse(plantingArea.PlantingBatchId);
                        }
                        else
                        {
                            idBatch = null;
                        }
                    }

                    // 0 and null both map to a null PlantingBatchId; any other id is stored as its
                    // string.
                    plantingArea.PlantingBatchId = (idBatch != 0) ? (idBatch == null) ? null : idBatch.ToString() : null;
                    // The parent is saved first because its returned id becomes each
                    // sub-planting's ParentId.
                    int Id = plantingAreasRepository.Save(plantingArea, db, transaction);

                    // Select is used for its side effects, and ToList forces the deferred lambda
                    // to run. Each sub-planting becomes a level-2, non-partial leaf of this parent
                    // with the parent's land area, batch and owner.
                    plantingArea.PlantingAreas.Select(l =>
                    {
                        l.ParentId = Id.ToString();
                        l.LandAreaId = plantingArea.LandAreaId;
                        l.Level = 2;
                        l.IsPartial = false;
                        l.Children = 0;
                        l.PlantingBatchId = (idBatch != 0) ? (idBatch == null) ? null : idBatch.ToString() : null;
                        l.OwnerEmployeeId = OwnerEmployeeId;
                        l.SeasonId = l.SeasonId == "-1" ? null : l.SeasonId;
                        return l;
                    }).ToList();

                    foreach (var subPlantingArea in plantingArea.PlantingAreas)
                    {
                        // A sub-planting with a RemovingDate is recorded as fully removed:
                        // QuantityRemoved takes QuantityPlanted.
                        if (subPlantingArea.RemovingDate != null)
                        {
                            subPlantingArea.QuantityRemoved = subPlantingArea.QuantityPlanted;
                        }
                    }

                    foreach (var subPlantingArea in plantingArea.PlantingAreas)
                    {
                        plantingAreasRepository.Save(subPlantingArea, db, transaction);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Same tree read as GetLandAreas, but GetSubLandAreasPlanting also attaches each visited
        /// node's planting area and sub-plantings from plantingAreasByLandAreaId.
        /// </summary>
        public List<LandArea> GetPlantingAreas(string landAreaId, string landId, int level)
        {
            string landAreasIds = "";
            if (landAreaId == null)
            {
                landAreasAllByLand = landAreasRepository.GetLandAreasByLandId(int.Parse(landId));
            }
            else
            {
                landAreasAllByLand = landAreasRepository.Get(landAreaId, null);
            }

            if (landAreasAllByLand.Count > 0)
            {
                // All loaded ids go to the repository in one comma-joined string; ids 4, 7 and 9
                // give "4,7,9".
                landAreasIds = string.Join(",", landAreasAllByLand.Select(p => p.Id.ToString()));
                plantingAreasByLandAreaId = plantingAreaProperty.GetPlantingAreasByLandAreaId(landAreasIds);
            }

            List<LandArea> listLandAreas = new List<LandArea>();

            if (landAreaId == null)
            {
                listLandAreas = landAreasAllByLand.Where(l => l.LandId == landId && l.ParentId == null && !l.Deleted.HasValue).ToList();
            }
            else
            {
                listLandAreas = landAreasAllByLand.Where(l => l.Id == landAreaId && !l.Deleted.HasValue).ToList();
            }


            foreach (var landArea in listLandAreas)
            {
                if (level != 1)
                {
                    GetSubLandAreasPlanting(landArea, level, 2);
                }
            }
            return listLandAreas;
        }

        /// <summary>
        /// History counterpart of GetPlantingAreas. It works on MipeLandArea copies of the rows,
        /// with planting data for dateItem, and expands them through GetMipeSubLandAreasPlanting.
        /// </summary>
        public List<MipeLandArea> GetPlantingAreasHistory(string landAreaId, string landId, string dateItem, int level)
        {
            string landAreasIds = "";
            if (landAreaId == null)
            {
                landAreasAllByLand = landAreasRepository.GetLandAreasByLandId(int.Parse(landId));
            }
            else
            {
                landAreasAllByLand = landAreasRepository.Get(landAreaId, null);
            }
            // Each loaded LandArea is projected field by field into a new MipeLandArea, the type
            // the Mipe tree helper filters.
            MipelandAreasAllByLand = landAreasAllByLand.Select(l => new MipeLandArea
                {
                    Id = l.Id,
                    LandId = l.LandId,
                    Code = l.Code,
                    FullCode = l.FullCode,
                    Name = l.Name,
                    FullName = l.FullName,
                    Area = l.Area,
                    BuildingDate = l.BuildingDate,
                    CreationUser = l.CreationUser,
                    CreationUtcDateTime = l.CreationUtcDateTime,
                    ModificationUser = l.ModificationUser,
                    ModificationUtcDateTime = l.ModificationUtcDateTime,
                    Status = l.Status,
                    ParentId = l.ParentId,
                    Children = l.Children,
                    Level = l.Level,
                    BuiltIn = l.BuiltIn,
                    Deleted = l.Deleted,
                    GlobalId = l.GlobalId,
                    GlobalModificationUtcDate = l.GlobalModificationUtcDate,
                    Plate = l.Plate
                }).ToList();


            if (MipelandAreasAllByLand.Count > 0)
            {
                // Same comma-joined id list as GetPlantingAreas, with dateItem passed through to
                // the history query.
                landAreasIds = string.Join(",", MipelandAreasAllByLand.Select(p => p.Id.ToString()));
                plantingAreasWithFarmingProperties = plantingAreaProperty.GetPlantingAreasByLandAreaIdHistory(landAreasIds, dateItem);
            }

            List<MipeLandArea> listLandAreas = new List<MipeLandArea>();

            if (landAreaId == null)
            {
                listLandAreas = MipelandAreasAllByLand.Where(l => l.LandId == landId && l.ParentId == null && !l.Deleted.HasValue).ToList();
            }
            else
            {
                // The single-entry branch selects by Id alone, so an entry with Deleted set is
                // still returned here.
                listLandAreas = MipelandAreasAllByLand.Where(l => l.Id == landAreaId).ToList();
            }


            foreach (var landArea in listLandAreas)
            {
                if (level != 1)
                {
                    GetMipeSubLandAreasPlanting(landArea, level, 2);
                }
            }
            return listLandAreas;
        }

        /// <summary>
        /// Fills one node: its non-deleted children, its top-level planting area (the first row for
        /// this land area with null ParentId), that planting area's sub-plantings, and display
        /// fields. The stop test is depth &lt; levelStop, one level deeper than GetSubLandAreas.
        /// From GetPlantingAreas (levelStop 2), depth 2 visits the root and its children and lists
        /// the grandchildren, depth 3 goes one level further, and depth 0 visits the whole tree.
        /// </summary>
        private void GetSubLandAreasPlanting(LandArea landArea, int depth, int levelStop)
        {
            landArea.LandAreas =
            landAreasAllByLand.Where(l => l.ParentId == landArea.Id && l.LandId == landArea.LandId && !l.Deleted.HasValue).ToList();

            landArea.PlantingArea =
             plantingAreasByLandAreaId.Where(p => p.LandAreaId == landArea.Id && p.ParentId == null).FirstOrDefault();
            if (landArea.PlantingArea != null)
            {
                landArea.PlantingArea.PlantingAreas =
                 plantingAreasByLandAreaId.Where(p => p.ParentId == landArea.PlantingArea.Id).ToList();

                // A partial planting area has no single date, variety or type, so all three
                // display fields show "Multi..".
                if (landArea.PlantingArea.IsPartial)
                {
                    landArea.PlantingArea.PlantingDateView = "Multi..";
                    landArea.PlantingArea.VarietyView = "Multi..";
                    landArea.PlantingArea.TypeView = "Multi..";
                }
                else
                {
                    // The date is shown as two-digit year, month and day separated by slashes; a
                    // null PlantingDate formats as an empty string.
                    landArea.PlantingArea.PlantingDateView = string.Format("{0:yy/MM/dd}", landArea.PlantingArea.PlantingDate);
                    landArea.PlantingArea.VarietyView = landArea.PlantingArea.Variety;
                    landArea.PlantingArea.TypeView = landArea.PlantingArea.Type;

                    // Kind and color come from the first sub-planting, so a non-partial planting
                    // area without sub-plantings makes index 0 throw. A sample sets
                    // IsPilotOrHomogeneous to 1 and a sample population sets it to 2; when both
                    // flags are set, the later check wins with 2. An empty Color falls back to
                    // "green".
                    if (landArea.PlantingArea.PlantingAreas[0].PlantingAreaSample)
                    {
                        landArea.PlantingArea.IsPilotOrHomogeneous = 1;
                        if (!string.IsNullOrEmpty(landArea.PlantingArea.PlantingAreas[0].Color))
                        {
                            landArea.PlantingArea.Color = landArea.PlantingArea.PlantingAreas[0].Color;
                        }
                        else
                        {
                            landArea.PlantingArea.Color = "green";
                        }
                    }

                    if (landArea.PlantingArea.PlantingAreas[0].PlantingAreasSamplePopulation)
                    {
                        landArea.PlantingArea.IsPilotOrHomogeneous = 2;
                        if (!string.IsNullOrEmpty(landArea.PlantingArea.PlantingAreas[0].Color))
                        {
                            landArea.PlantingArea.Color = landArea.PlantingArea.PlantingAreas[0].Color;
                        }
                        else
                        {
                            landArea.PlantingArea.Color = "green";
                        }
                    }

                }
            }

            // The stop test sits inside the loop but uses only depth and levelStop, so it expands
            // either all children or none.
            foreach (var landAreaSub in landArea.LandAreas)
            {
                if (depth < levelStop && depth > 0)
                {
                    break;
                }
                GetSubLandAreasPlanting(landAreaSub, depth, levelStop + 1);
            }
        }

        /// <summary>
        /// Mirror of GetSubLandAreasPlanting over MipelandAreasAllByLand and
        /// plantingAreasWithFarmingProperties, with the same depth rule and display fields. It must
        /// follow GetPlantingAreasHistory, which fills both lists.
        /// </summary>
        private void GetMipeSubLandAreasPlanting(MipeLandArea landArea, int depth, int levelStop)
        {
            landArea.MipeLandAreas =
            MipelandAreasAllByLand.Where(l => l.ParentId == landArea.Id && l.LandId == landArea.LandId && !l.Deleted.HasValue).ToList();

            landArea.MipePlantingArea =
             plantingAreasWithFarmingProperties.Where(p => p.LandAreaId == landArea.Id && p.ParentId == null).FirstOrDefault();
            if (landArea.MipePlantingArea != null)
            {
                landArea.MipePlantingArea.MipePlantingAreas =
                 plantingAreasWithFarmingProperties.Where(p => p.ParentId == landArea.MipePlantingArea.Id).ToList();

                if (landArea.MipePlantingArea.IsPartial)
                {
                    landArea.MipePlantingArea.PlantingDateView = "Multi..";
                    landArea.MipePlantingArea.VarietyView = "Multi..";
                    landArea.MipePlantingArea.TypeView = "Multi..";
                }
                else
                {
                    landArea.MipePlantingArea.PlantingDateView = string.Format("{0:yy/MM/dd}", landArea.MipePlantingArea.PlantingDate);
                    landArea.MipePlantingArea.VarietyView = landArea.MipePlantingArea.Variety;
                    landArea.MipePlantingArea.TypeView = landArea.MipePlantingArea.Type;

                    if (landArea.MipePlantingArea.MipePlantingAreas[0].PlantingAreaSample)
                    {
                        landArea.MipePlantingArea.IsPilotOrHomogeneous = 1;
                        if (!string.IsNullOrEmpty(landArea.MipePlantingArea.MipePlantingAreas[0].Color))
                        {
                            landArea.MipePlantingArea.Color = landArea.MipePlantingArea.MipePlantingAreas[0].Color;
                        }
                        else
                        {
                            landArea.MipePlantingArea.Color = "green";
                        }
                    }

                    if (landArea.MipePlantingArea.MipePlantingAreas[0].PlantingAreasSamplePopulation)
                    {
                        landArea.MipePlantingArea.IsPilotOrHomogeneous = 2;
                        if (!string.IsNullOrEmpty(landArea.MipePlantingArea.MipePlantingAreas[0].Color))
                        {
                            landArea.MipePlantingArea.Color = landArea.MipePlantingArea.MipePlantingAreas[0].Color;
                        }
                        else
                        {
                            landArea.MipePlantingArea.Color = "green";
                        }
                    }

                }
            }

            foreach (var landAreaSub in landArea.MipeLandAreas)
            {
                if (depth < levelStop && depth > 0)
                {
                    break;
                }
                GetMipeSubLandAreasPlanting(landAreaSub, depth, levelStop + 1);
            }
        }

        public List<PlantingAreaProperty> GetPlantingAreaPropertyByPlantingAreaId(string plantingAreaId)
        {
            return plantingAreaProperty.GetEntitiesByParentId(plantingAreaId, null, null); //null
        }

        /// <summary>
        /// flowerTypeId is the key for Get, called with no Database.
        /// </summary>
        public List<FlowerTypesDisease> GetFlowerTypesDiseases(string flowerTypeId)
        {
            return FlowerTypesDiseaseRespository.Get(flowerTypeId, null); //null
        }

        public List<PlantingArea> GetPlantingAreaByLandAreaId(string landAreaId)
        {
            return plantingAreasRepository.GetPlantingAreasByLandAreaId(landAreaId);
        }


        /// <summary>
        /// Builds a copy template of one land area. It reloads landAreasAllByLand through Get,
        /// loads the properties of all those rows in one query, and returns the entry if it is not
        /// deleted, or null otherwise. For any level other than 1, the children are expanded with
        /// cloned properties and the loaded nodes get Id "-1".
        /// </summary>
        private LandArea GetLandAreasAll(Database db, string landAreaId, int level)
        {
            landAreasAllByLand = landAreasRepository.Get(landAreaId, db);

            string landAreasIds = string.Join(",", landAreasAllByLand.Select(p => p.Id.ToString()));
            landAreaPropertyAllBlock = GetLandAreaPropertyByLandAreaId(landAreasIds, db);

            LandArea LandAreaCopy = new LandArea();
            LandAreaCopy = landAreasAllByLand.Where(l => l.Id == landAreaId && !l.Deleted.HasValue).FirstOrDefault();
            if (LandAreaCopy != null)
            {
                if (level != 1)
                {
                    GetSubLandAreasProeperties(LandAreaCopy, level, 2);
                    // The root's Id is reset only after the expansion, because
                    // GetSubLandAreasProeperties finds children by matching ParentId to the
                    // current Id; resetting it first would find none.
                    LandAreaCopy.Id = "-1";
                }
            }
            return LandAreaCopy;
        }

        /// <summary>
        /// Fills children by the same &lt;= stop rule as GetSubLandAreas and gives each child new
        /// LandAreaProperty objects built from landAreaPropertyAllBlock, with Id and LandAreaId
        /// "-1". Their selected values are reset to "-1" as well. With depth 4 from GetLandAreasAll
        /// (levelStop 2), children, grandchildren and great-grandchildren are filled, and the
        /// grandchildren's own call breaks before going further.
        /// </summary>
        private void GetSubLandAreasProeperties(LandArea landArea, int depth, int levelStop)
        {
            landArea.LandAreas =
            landAreasAllByLand.Where(l => l.ParentId == landArea.Id && l.LandId == landArea.LandId && !l.Deleted.HasValue).ToList();

            foreach (var Area in landArea.LandAreas)
            {
                Area.LandAreasProperties = landAreaPropertyAllBlock.Where(p => p.LandAreaId == Area.Id).Select(p => new LandAreaProperty
                {
                    Id = "-1",
                    LandAreaId = "-1",
                    propertyId = p.propertyId,
                    Sequence = p.Sequence,
                    LandAreaselectedValues = p.LandAreaselectedValues
                }).ToList();

                foreach (var property in Area.LandAreasProperties)
                {
                    // ToList forces the Select, so the ids of the selected values are actually
                    // rewritten.
                    property.LandAreaselectedValues.Select(l =>
                    {
                        l.Id = "-1";
                        l.LandAreaPropertyId = "-1";

                        return l;
                    }
                    ).ToList();
                }
            }

            if (landArea.LandAreas.Count > 0)
            {
                foreach (var landAreaSub in landArea.LandAreas)
                {
                    if (depth <= levelStop && depth > 0)
                    {
                        break;
                    }
                    GetSubLandAreasProeperties(landAreaSub, depth, levelStop + 1);
                    // A child's Id and its children's Ids are reset only after its subtree is
                    // built; resetting before the recursive call would break the ParentId match
                    // that call relies on.
                    landAreaSub.Id = "-1";

                    landAreaSub.LandAreas.Select(l =>
                    {
                        l.Id = "-1";
                        return l;
                    }).ToList();
                }
            }
        }
        #endregion


        #region  Systems Monitoring methods

        /// <summary>
        /// Returns the records that the repository's Get finds for landAreaId, called with no
        /// Database.
        /// </summary>
        public List<DiseaseMonitoringRecord> GetDiseaseMonitoringRecords(string landAreaId)
        {
            var DiseaseMonitoringRecords = new List<DiseaseMonitoringRecord>();

            return DiseaseMonitoringRecordRespository.Get(landAreaId, null); //null
        }
        #endregion

        #region  Pilot Beds methods

        /// <summary>
        /// The filter object is handed to the repository unchanged.
        /// </summary>
        public List<HomogeneousBed> GetHomogeneousBeds(HomogeneousBed homogeneousBed)
        {
            return plantingAreaSamplePopulationRepository.GetHomogeneousBeds(homogeneousBed);
        }

        /// <summary>
        /// Removes a pilot or homogeneous bed in its own transaction. On failure it rolls back and
        /// throws a new Exception with a fixed message; the original exception is not attached, so
        /// its details do not reach the caller.
        /// </summary>
        public void RemovePilotAndHomogeniosBed(string PlantingAreaId, string PlantingAreaSampleId)
        {
            var db = new SqlDatabase(System.Configuration.ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString);
            DbConnection connection = db.CreateConnection();
            connection.Open();
            DbTransaction transaction = connection.BeginTransaction();
            try
            {
                RemovePilotBed(PlantingAreaId, PlantingAreaSampleId, db, transaction);
                transaction.Commit();
                connection.Close();
                connection.Dispose();
            }
            catch (Exception)
            {
                transaction.Rollback();
                connection.Close();
                connection.Dispose();
                throw new Exception("Error guardando.");
            }
        }


        /// <summary>
        /// Saves one sample in its own transaction; on a save failure it rolls back and throws a
        /// fixed-message Exception. The color lookup for a sample with Id "-1" runs before the try,
        /// so an error there skips that wrapping, although the using block still disposes the
        /// connection.
        /// </summary>
        public void SavePlantingAreasSamples(PlantingAreaSample plantingAreaSample)
        {
            var db = new SqlDatabase(System.Configuration.ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString);
            using (DbConnection connection = db.CreateConnection())
            {
                connection.Open();
                DbTransaction transaction = connection.BeginTransaction();

                //Logica si es Id == -1
                if (plantingAreaSample.Id == "-1")
                {
                    // Highest color id already used in the sample's block; BlockId must parse as
                    // an int.
                    int colorIdMax =
                       plantingAreaSampleRepository.GetPlantingAreasSamplesColorMax(db, int.Parse(plantingAreaSample.BlockId));

                    // The repository supplies the color that follows colorIdMax; null leaves
                    // ColorId as sent.
                    int? colorIdNext = plantingAreaSampleRepository.GetColorIdNext(db, colorIdMax);

                    if (colorIdNext != null)
                    {
                        plantingAreaSample.ColorId = colorIdNext.ToString();
                    }
                }

                try
                {
                    plantingAreaSampleRepository.Save(plantingAreaSample, db, transaction);
                    transaction.Commit();
                    connection.Close();
                    connection.Dispose();
                }
                catch (Exception)
                {
                    transaction.Rollback();
                    connection.Close();
                    connection.Dispose();
                    throw new Exception("Error Guardando.");
                }
            }
        }

        public List<PlantingAreaSample> GetPlantingAreasSamples(string id)
        {
            var plantingAreaSamples = new List<PlantingAreaSample>();
            return plantingAreaSampleRepository.Get(id, null);
        }

        #endregion

        #region Helpers methods

        /// <summary>
        /// Saves every flower property in one transaction, in list order. The first failure rolls
        /// back all of them and is replaced by a fixed-message Exception.
        /// </summary>
        public void SaveFlowerProperties(List<FlowerProperties> flowerproperties)
        {
            ConnectionStringName = "JalriNoCentral";
            var db = new SqlDatabase(System.Configuration.ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString);
            DbConnection connection = db.CreateConnection();
            connection.Open();
            DbTransaction transaction = connection.BeginTransaction();
            try
            {
                foreach (var flowerpropery in flowerproperties)
                {
                    SaveFlowerPropertyNew(flowerpropery, db, transaction);
                }
                transaction.Commit();
                connection.Close();
                connection.Dispose();
            }
            catch (Exception)
            {
                transaction.Rollback();
                connection.Close();
                connection.Dispose();
                throw new Exception("Error guardando.");
            }
        }

        /// <summary>
        /// Delegates to the land area property repository and returns its result as is.
        /// </summary>
        public bool SaveDiseaseMonitoringRecord(DiseaseMonitoringRecord diseaseMonitoringRecord)
        {
            return landAreaProperty.SaveDiseaseMonitoringRecord(diseaseMonitoringRecord);
        }

        #endregion

        #region Private Methods WorkWith Database

        private void RemovePilotBed(string PlantingAreaId, string PlantingSampleId, Database db, DbTransaction transaction)
        {
            plantingAreaSampleRepository.RemovePilot(PlantingAreaId, PlantingSampleId, db, transaction);
        }


        private void SaveFlowerPropertyNew(FlowerProperties flowerproperties, Database db, DbTransaction transaction)
        {

            flowerPropertiesRepository.SaveFlowerProperty(flowerproperties, db, transaction);
        }
        #endregion


        #region New Logic


        /// <summary>
        ///  Obtiene todas las areas.
        /// </summary>
        /// <returns></returns>
        public List<LandArea> GetAllLandAreas()
        {
            return landAreasRepository.GetAllLandAreas();
        }

        /// <summary>
        /// Passes from, to and id straight to the repository; no transaction is opened here.
        /// </summary>
        public List<LandAreasMonitorSchedule> GetAllLandAreasMonitorSchedules(int from, int to, int id)
        {

            return LandAreasMonitorScheduleRepository.GetAllLandAreasMonitorSchedules(from, to, id);
        }

        /// <summary>
        /// No transaction is opened here; the whole list goes to the repository as is.
        /// </summary>
        public void SaveLandAreasMonitorSchedule(List<LandAreasMonitorSchedule> landAreaMonitorSchedules)
        {
            LandAreasMonitorScheduleRepository.SaveLandAreasMonitorSchedule(landAreaMonitorSchedules);
        }

        /// <summary>
        /// Saves only sites whose ObjectState is not Unchanged, stamping CreationUtcDate with the
        /// current UTC time on each one saved, all in one transaction. A failure rolls back and
        /// throws a new Exception carrying only the message, so the original type and stack trace
        /// do not reach the caller.
        /// </summary>
        public void SaveDiseaseMonitoringSite(List<DiseaseMonitoringSite> ListDiseaseMonitoringSites)
        {
            var db = new SqlDatabase(System.Configuration.ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString);
            using (DbConnection connection = db.CreateConnection())
            {
                connection.Open();
                DbTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (var Sites in ListDiseaseMonitoringSites)
                    {
                        if (Sites.ObjectState != (int)ObjectState.Unchanged)
                        {
                            Sites.CreationUtcDate = DateTime.UtcNow;
                            DiseaseMonitoringSiteRepository.Save(Sites, db, transaction);
                        }
                    }

                    transaction.Commit();
                    connection.Close();
                    connection.Dispose();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    connection.Close();
                    connection.Dispose();
                    throw new Exception(ex.Message);
                }
            }
        }

        /// <summary>
        /// Returns every site from GetAll; the connection opened here is disposed when the using
        /// block ends.
        /// </summary>
        public List<DiseaseMonitoringSite> GetDiseaseMonitoringSites(string DiseaseMonitoringId)
        {
            var db = new SqlDatabase(System.Configuration.ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString);
            var DiseaseMonitoringSites = new List<DiseaseMonitoringSite>();
            using (DbConnection connection = db.CreateConnection())
            {
                connection.Open();
                DiseaseMonitoringSites = DiseaseMonitoringSiteRepository.GetAll(db);
            }
            return DiseaseMonitoringSites;
        }

        /// <summary>
        /// IsDirect is passed to Get in its string form, so 1 becomes "1".
        /// </summary>
        public List<DiseaseMonitoringType> GetDiseaseMonitoringTypes(int IsDirect)
        {
            var db = new SqlDatabase(System.Configuration.ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString);
            var DiseaseMonitoringTypes = new List<DiseaseMonitoringType>();
            using (DbConnection connection = db.CreateConnection())
            {
                connection.Open();
                DiseaseMonitoringTypes = DiseaseMonitoringTypeRepository.Get(IsDirect.ToString(), db);
            }
            return DiseaseMonitoringTypes;
        }

        public List<DiseaseMonitoring> GetDiseaseMonitorings(string DiseaseMonitoringTypeId)
        {
            var db = new SqlDatabase(System.Configuration.ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString);
            var diseaseMonitorings = new List<DiseaseMonitoring>();
            using (DbConnection connection = db.CreateConnection())
            {
                connection.Open();
                diseaseMonitorings = DiseaseMonitoringRespository.Get(DiseaseMonitoringTypeId, db);
            }
            // Entries with Deleted set are filtered out after loading, so callers only see entries
            // without it.
            return diseaseMonitorings.Where(dm => !dm.Deleted.HasValue).ToList();
        }


        public List<DiseaseMonitoringGrade> GetDiseaseMonitoringGrades(string DiseaseMonitoringId)
        {
            var db = new SqlDatabase(System.Configuration.ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString);
            var DiseaseMonitoringGrades = new List<DiseaseMonitoringGrade>();
            using (DbConnection connection = db.CreateConnection())
            {
                connection.Open();
                DiseaseMonitoringGrades = DiseaseMonitoringGradeRespository.Get(DiseaseMonitoringId, db);
            }
            // Same Deleted filter as GetDiseaseMonitorings, applied to the grades loaded for
            // DiseaseMonitoringId.
            return DiseaseMonitoringGrades.Where(dm => !dm.Deleted.HasValue).ToList();
        }


        /// <summary>
        /// Returns all diseases from GetAll with no filtering.
        /// </summary>
        public List<Disease> GetDiseases()
        {
            var db = new SqlDatabase(System.Configuration.ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString);
            var Diseases = new List<Disease>();
            using (DbConnection connection = db.CreateConnection())
            {
                connection.Open();
                Diseases = DiseaseRespository.GetAll(db);
            }
            return Diseases;
        }

        /// <summary>
        /// Unlike the site and monitoring saves, every entry here is stamped and saved regardless
        /// of ObjectState.
        /// </summary>
        public void SaveDiseaseMonitoringType(List<DiseaseMonitoringType> ListDiseasesMonitoringTypes)
        {
            var db = new SqlDatabase(System.Configuration.ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString);
            using (DbConnection connection = db.CreateConnection())
            {
                connection.Open();
                DbTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (var diseaseMonitoringType in ListDiseasesMonitoringTypes)
                    {
                        diseaseMonitoringType.CreationUtcDate = DateTime.UtcNow;
                        DiseaseMonitoringTypeRepository.Save(diseaseMonitoringType, db, transaction);
                    }

                    transaction.Commit();
                    connection.Close();
                    connection.Dispose();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    connection.Close();
                    connection.Dispose();
                    throw new Exception(ex.Message);
                }
            }
        }

        /// <summary>
        /// Same flow as SaveDiseaseMonitoringSite: Unchanged entries are skipped, and the rest are
        /// stamped with UTC time and saved in one transaction.
        /// </summary>
        public void SaveDiseaseMonitoring(List<DiseaseMonitoring> ListDiseasesMonitorings)
        {
            var db = new SqlDatabase(System.Configuration.ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString);
            using (DbConnection connection = db.CreateConnection())
            {
                connection.Open();
                DbTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (var DiseasesMonitoring in ListDiseasesMonitorings)
                    {
                        if (DiseasesMonitoring.ObjectState != (int)ObjectState.Unchanged)
                        {
                            DiseasesMonitoring.CreationUtcDate = DateTime.UtcNow;
                            DiseaseMonitoringRespository.Save(DiseasesMonitoring, db, transaction);
                        }
                    }

                    transaction.Commit();
                    connection.Close();
                    connection.Dispose();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    connection.Close();
                    connection.Dispose();
                    throw new Exception(ex.Message);
                }
            }
        }

        #endregion

        #region AddProductPlan and CommentaryMonitoring
        /// <summary>
        /// Delegates to the land area property repository and returns its bool unchanged.
        /// </summary>
        public bool SaveMonitoringCommentary(MonitoringCommentary monitoringCommentary)
        {
            return landAreaProperty.SaveMonitoringCommentary(monitoringCommentary);
        }
        #endregion
    }
}

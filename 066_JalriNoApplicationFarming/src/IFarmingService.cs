/*
 * Declares the application-layer farming service contract: land areas, planting areas, samples,
 * flower properties, monitoring schedules and disease monitoring data are saved through methods
 * taking lists or single entities, and are read back through lookups mostly keyed by string
 * identifiers. Because it inherits IService, an implementer must also satisfy that interface.
 */
using System.Collections.Generic;
using JalriNo.Application.Core;
using JalriNo.Domain.Core.Entities;
using JalriNo.Domain.Farming.Entities;
using JalriNo.Infra.Data.Farming;

namespace JalriNo.Application.Farming {

    /// <summary>
    /// Interface de serviços do dominio
    /// </summary>
    public interface IFarmingService :IService {
        void SaveLandAreas(List<LandArea> landAreas);
        List<LandArea> GetLandAreas(string landAreaId, string landId, int level);
        void DeleteLandArea(string landAreaId);
        List<LandAreaProperty> GetLandAreaPropertyByLandAreaId(string landAreaId);
        List<PlantingArea> GetPlantingAreaByLandAreaId(string landAreaId);
        List<PlantingAreaProperty> GetPlantingAreaPropertyByPlantingAreaId(string plantingAreaId);
        /// <summary>
        /// Unlike GetPlantingAreaByLandAreaId, this returns LandArea items, not PlantingArea ones.
        /// </summary>
        List<LandArea> GetPlantingAreas(string landAreaId, string landId, int level);
        /// <summary>
        /// The history lookup adds a date passed as a string and returns MipeLandArea items, not
        /// LandArea ones.
        /// </summary>
        List<MipeLandArea> GetPlantingAreasHistory(string landAreaId, string landId, string dateItem, int level);
        /// <summary>
        /// A HomogeneousBed instance serves as the query argument, and the result is a list of that
        /// same type.
        /// </summary>
        List<HomogeneousBed> GetHomogeneousBeds(HomogeneousBed homogeneousBed);
        void SavePlantingAreasSamples(PlantingAreaSample plantingAreaSample);
        List<PlantingAreaSample> GetPlantingAreasSamples(string id);
        void SaveFlowerProperties(List<FlowerProperties> flowerproperties);
        List<LandArea> GetAllLandAreas();
        List<LandAreasMonitorSchedule> GetAllLandAreasMonitorSchedules(int from, int to,int id);
        void SaveLandAreasMonitorSchedule(List<LandAreasMonitorSchedule> LandAreaMonitorSchedule);
        List<DiseaseMonitoringRecord> GetDiseaseMonitoringRecords(string landAreaId);
        void SaveDiseaseMonitoringSite(List<DiseaseMonitoringSite> ListDiseaseMonitoringSites);
        List<DiseaseMonitoringSite> GetDiseaseMonitoringSites(string DiseaseMonitoringId);
        /// <summary>
        /// The filter is an int named IsDirect, not a bool.
        /// </summary>
        List<DiseaseMonitoringType> GetDiseaseMonitoringTypes(int IsDirect);
        List<DiseaseMonitoring> GetDiseaseMonitorings(string GlobalId);
        List<DiseaseMonitoringGrade> GetDiseaseMonitoringGrades(string DiseaseMonitoringId);
        void SaveDiseaseMonitoringType(List<DiseaseMonitoringType> ListDiseasesMonitoringTypes);
        void SaveDiseaseMonitoring(List<DiseaseMonitoring> ListDiseasesMonitorings);
        /// <summary>
        /// Returns void, so whatever it gathers for the given depth and stop level reaches the
        /// caller other than through a return value.
        /// </summary>
        void GetSubLandAreas(JalriNo.Domain.Farming.Entities.LandArea landArea, int depth, int levelStop);
        List<JalriNo.Domain.Farming.Entities.FlowerTypesDisease> GetFlowerTypesDiseases(string diseaseId);
    }
}

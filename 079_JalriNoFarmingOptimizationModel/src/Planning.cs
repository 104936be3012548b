/*
 * Holds the data for a partial class: public auto-properties take input lists, flags and result
 * lists of FlowerItemTransactionExplicit, while internal properties hold tuple-keyed dictionaries
 * and integer bounds that only code in the same assembly can reach. No member has an initializer,
 * so every list and dictionary is null and every number is zero until something assigns it.
 */
using System;
using System.Collections.Generic;

namespace JalriNo.Farming.OptimizationModel
{
    public partial class Planning
    {
        public List<FlowerPropagationSettings> Settings { get; set; }

        public List<FlowerItemTransactionExplicit> Laboratory { get; set; }

        public List<FlowerItemTransactionExplicit> Productivities { get; set; }

        public List<FlowerItemTransactionExplicit> Missing { get; set; }

        public List<FlowerItemTransactionExplicit> Orders { get; set; }

        public List<FlowerItemTransactionExplicit> InventoryBalance { get; set; }

        public List<FlowerItemTransactionExplicit> PlantingBalance { get; set; }

        public List<FlowerItemTransactionExplicit> LastPlantingPlan { get; set; }

        /// <summary>
        /// Maps an int key to a double. A lookup with an absent key throws from the indexer, so
        /// code reading it may need TryGetValue.
        /// </summary>
        public Dictionary<int, double> SafetyMargin { get; set; }

        public List<WeeklyCalendar> Calendar { get; set; }

        public Dictionary<int, int> GenerationsDic { get; set; }

        public Dictionary<string, int> FacilitiesDic { get; set; }

        public int CurrentWeek { get; set; }

        public int MaxPlanningWeek { get; set; }

        /// <summary>
        /// Tuple compares by its components, so a newly built Tuple with equal ints finds the same
        /// entry as the one stored.
        /// </summary>
        public Dictionary<Tuple<int, int>, int> OrdersForecastConstraint { get; set; }

        /// <summary>
        /// Both flags default to false when nothing sets them.
        /// </summary>
        public bool BatchProgramming { get; set; }

        public bool FullBeds { get; set; }

        public List<FlowerItemTransactionExplicit> PlantingPlan { get; set; }

        public List<FlowerItemTransactionExplicit> HarvestPlan { get; set; }

        public List<FlowerItemTransactionExplicit> RestorePlan { get; set; }

        public List<FlowerItemTransactionExplicit> HarvestPrediction { get; set; }

        public List<FlowerItemTransactionExplicit> InventoryPrediction { get; set; }

        public List<FlowerItemTransactionExplicit> DeliveryForPlantingPrediction { get; set; }

        public List<FlowerItemTransactionExplicit> AbsoluteDeliveryPrediction { get; set; }

        public List<FlowerItemTransactionExplicit> AbsoluteDeliveryForPlantingPrediction { get; set; }

        public List<FlowerItemTransactionExplicit> AbsoluteMissingPrediction { get; set; }

        public List<FlowerItemTransactionExplicit> AbsoluteWastePrediction { get; set; }

        public List<FlowerItemTransactionExplicit> RelativeDeliveryPrediction { get; set; }

        public List<FlowerItemTransactionExplicit> RelativeMissingPrediction { get; set; }

        public List<FlowerItemTransactionExplicit> RelativeWastePrediction { get; set; }

        public List<FlowerItemTransactionExplicit> EfficiencyPrediction { get; set; }

        public List<FlowerItemTransactionExplicit> OccupationPrediction { get; set; }

        public List<FlowerItemTransactionExplicit> PotentialWastePrediction { get; set; }

        public List<FlowerItemTransactionExplicit> OrdersPlusMissingPrediction { get; set; }

        /// <summary>
        /// The ED and DE dictionaries all share the int-to-int shape. Being internal, they cannot
        /// be set by callers outside the assembly.
        /// </summary>
        internal Dictionary<int, int> WeekIndexED { get; set; }

        internal Dictionary<int, int> VarietyIndexED { get; set; }

        internal Dictionary<int, int> FacilityIndexED { get; set; }

        internal Dictionary<int, int> WeekIndexDE { get; set; }

        internal Dictionary<int, int> VarietyIndexDE { get; set; }

        internal Dictionary<int, int> FacilityIndexDE { get; set; }

        /// <summary>
        /// Each Neos dictionary has exactly the same key and value types as its Dic counterpart
        /// further down, so one can be assigned to the other without conversion.
        /// </summary>
        internal Dictionary<Tuple<int, int, int, int>, double> ProductivitiesNeos { get; set; }

        /// <summary>
        /// The value is a seven-item Tuple, the largest Tuple that needs no nested TRest element.
        /// </summary>
        internal Dictionary<Tuple<int, int, int>, Tuple<int, int, int, int, int, int, int>> SettingsNeos { get; set; }

        internal Dictionary<Tuple<int, int>, double> OrdersNeos { get; set; }

        internal Dictionary<Tuple<int, int, int, int, int>, double> PlantingBalanceNeos { get; set; }

        internal Dictionary<Tuple<int, int, int, int, int>, double> InventoryBalanceNeos { get; set; }

        internal Dictionary<Tuple<int, int>, double> LaboratoryNeos { get; set; }

        internal Dictionary<Tuple<int, int, int, int>, double> LastPlantingPlanNeos { get; set; }

        /// <summary>
        /// Unlike the other Neos members, these two are public and can be set from outside the
        /// assembly.
        /// </summary>
        public Dictionary<int, int> GenerationByVarietyNeos { get; set; }

        public Dictionary<int, double> MissingBalanceNeos { get; set; }

        internal Dictionary<Tuple<int, int, int, int>, double> ProductivitiesDic { get; set; }

        internal Dictionary<Tuple<int, int, int>, Tuple<int, int, int, int, int, int, int>> SettingsDic { get; set; }

        internal Dictionary<Tuple<int, int>, double> OrdersDic { get; set; }

        internal Dictionary<Tuple<int, int, int, int, int>, double> PlantingBalanceDic { get; set; }

        internal Dictionary<Tuple<int, int, int, int, int>, double> InventoryBalanceDic { get; set; }

        internal Dictionary<Tuple<int, int>, double> LaboratoryDic { get; set; }

        internal Dictionary<Tuple<int, int, int, int>, double> LastPlantingPlanDic { get; set; }

        /// <summary>
        /// Has the same type as GenerationByVarietyNeos.
        /// </summary>
        public Dictionary<int, int> GenerationByVariety { get; set; }

        /// <summary>
        /// DateTime keys compare by ticks and ignore Kind, so two dates on the same day but at
        /// different times are separate entries.
        /// </summary>
        internal Dictionary<DateTime, int> CalendarDic { get; set; }

        internal List<int> Varieties { get; set; }

        /// <summary>
        /// Each value is a mutable List, so changing a list fetched from here changes what the
        /// dictionary holds.
        /// </summary>
        internal Dictionary<Tuple<int, int>, List<int>> Generations { get; set; }

        /// <summary>
        /// These cycle, rotation and mode bounds are plain ints that start at zero.
        /// </summary>
        internal int MaxGeneration { get; set; }

        internal int MaxCycle { get; set; }

        internal int RegularCycle { get; set; }

        internal int MaxRotation { get; set; }

        internal int RegularRotation { get; set; }

        internal int MaxCycleMode { get; set; }

        internal int RegularCycleMode { get; set; }

        internal int MaxRotationMode { get; set; }

        internal int RegularRotationMode { get; set; }

        internal List<int> Facilities { get; set; }

        internal int State { get; set; }

        /// <summary>
        /// MaxGain is a double that starts at 0.0.
        /// </summary>
        internal double MaxGain { get; set; }

        /// <summary>
        /// These time and week bounds are ints that start at zero until assigned.
        /// </summary>
        internal int StartTime { get; set; }

        internal int CurrentTime { get; set; }

        internal int LaboratoryEndTime { get; set; }

        internal int EndTime { get; set; }

        internal int MaxWeekOrder { get; set; }

        internal int MinWeekPlanting { get; set; }

        internal int MaxWeekPlanting { get; set; }
    }
}

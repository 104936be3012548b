/*
 * Turns raw planning inputs into a solver-ready model, solves it, and splits the returned rows
 * into prediction lists, all by reading and reassigning fields of the partial Planning class.
 * Orders, productivities, planting and inventory balances are filtered, have their generations
 * clamped against each variety's highest productivity generation, and are regrouped. Settings then
 * yield cycle and rotation maxima and their most frequent values, and the lists are converted to
 * dictionaries and completed. Each input is serialised to a string and inserted into an integer or
 * linear model template. The solver rows are partitioned by their Report tag, and missing
 * quantities are also expressed relative to orders.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using MoreLinq;


namespace JalriNo.Farming.OptimizationModel
{
    public partial class Planning
    {
        /// <summary>
        /// Every step reads fields left by earlier steps, so the order of calls here matters;
        /// moving a step above the one that prepares its input changes what it sees.
        /// </summary>
        public void PlanningGeneration()
        {
            // Runs before any use of Varieties, which the filters below depend on.
            GetVarieties();
            var OrdersPlus109 = (from item in Orders
                                 select new FlowerItemTransactionExplicit()
                                 {
                                     FlowerVarietyId = item.FlowerVarietyId,
                                     TransactionWeek = item.TransactionWeek,
                                     CustomerId = item.CustomerId,
                                     Quantity = item.Quantity *1.09,
                                 }).ToList();
            // Maps each variety in Varieties to the largest GenerationId among its productivity
            // rows, e.g. rows with ids 2 and 3 give 3; the maximum is taken over raw ids, not over
            // the GenerationsDic ranking used below.
            GenerationByVariety = (from item in Productivities
                               where Varieties.Contains(item.FlowerVarietyId)
                               group item by item.FlowerVarietyId into k
                               select new { Variety = k.Key, Gen = k.Max(x => x.GenerationId) }).ToDictionary(x => x.Variety, y => y.Gen);
            List<int> YoungOrders = new List<int>();
            // A planting row whose generation ranks higher in GenerationsDic than its variety's
            // productivity generation is pulled down to that generation; varieties absent from
            // GenerationByVariety are left untouched.
            for (int i = 0; i < PlantingBalance.Count; i++)
            {
                if (GenerationByVariety.ContainsKey(PlantingBalance[i].FlowerVarietyId))
                {
                    if (GenerationsDic[PlantingBalance[i].GenerationId] > GenerationsDic[GenerationByVariety[PlantingBalance[i].FlowerVarietyId]])
                        PlantingBalance[i].GenerationId = GenerationByVariety[PlantingBalance[i].FlowerVarietyId];
                }
            }
            // Regrouping after the generation clamp merges rows that now share a key.
            PlantingBalance = (from item in PlantingBalance
                               group item by new
                               {
                                   item.FlowerVarietyId,
                                   item.TransactionWeek,
                                   item.GenerationTypeId,
                                   item.GenerationId,
                                   item.FacilityId
                               } into k
                               select new FlowerItemTransactionExplicit()
                               {
                                   FlowerVarietyId = k.Key.FlowerVarietyId,
                                   FacilityId = k.Key.FacilityId,
                                   GenerationTypeId = k.Key.GenerationTypeId,
                                   GenerationId = k.Key.GenerationId,
                                   TransactionWeek = k.Key.TransactionWeek,
                                   Quantity = k.Sum(x => x.Quantity)
                               }).ToList();                     
            
            // Inventory may sit one rank above the variety's generation: a row ranked higher is
            // moved to the first key whose rank equals that rank plus one. Every inventory variety
            // must be in GenerationByVariety and such a key must exist, otherwise the lookup or
            // First throws.
            for (int i = 0; i < InventoryBalance.Count; i++)
            {
                if(GenerationsDic[InventoryBalance[i].GenerationId]>GenerationsDic[GenerationByVariety[InventoryBalance[i].FlowerVarietyId]] + 1)
                    InventoryBalance[i].GenerationId = GenerationsDic.Where(x => x.Value == GenerationsDic[GenerationByVariety[InventoryBalance[i].FlowerVarietyId]] + 1).First().Key;

            }
            // GenerationTypeId groups the rows but is not carried into the result.
            InventoryBalance = (from item in InventoryBalance
                               group item by new
                               {
                                   item.FlowerVarietyId,
                                   item.Age,
                                   item.GenerationTypeId,
                                   item.GenerationId,
                                   item.FacilityId
                               } into k
                               select new FlowerItemTransactionExplicit()
                               {
                                   // TransactionWeek is neither in the key nor copied, so rows
                                   // that differ only in week are merged and their quantities
                                   // summed.
                                   FlowerVarietyId = k.Key.FlowerVarietyId,
                                   FacilityId = k.Key.FacilityId,
                                   GenerationId = k.Key.GenerationId,
                                   Age = k.Key.Age,
                                   Quantity = k.Sum(x => x.Quantity)
                               }).ToList();
            // Keeps only translations for varieties in play so later conversion handles just
            // those.
            VarietiesTranslation = VarietiesTranslation.Where(item => Varieties.Contains(item.Key)).ToDictionary(x => x.Key, x => x.Value); 
            DataTranslation();
            GetFacilities();
            SettingToWeeks();
            // The calendar is sorted by week before CalendarToDic builds the lookup from it.
            Calendar = Calendar.OrderBy(x => x.Week).ToList();
            CalendarDic = CalendarToDic(Calendar);
            GetGenerations();
            // These maxima span all settings rows, and Max throws if Settings is empty.
            MaxCycle = Settings.Select(x => x.MaxCycle).Max();
            RegularCycle = Settings.Select(x => x.Cycle).Max();
            MaxRotation = Settings.Select(x => x.MaxInventoryDays).Max();
            RegularRotation = Settings.Select(x => x.InventoryDays).Max();
            // MaxGeneration is a GenerationsDic rank, not a generation id.
            MaxGeneration = Settings.Select(x => GenerationsDic[x.GenerationId]).Max();
            // Picks the most frequent MaxCycle; MoreLinq's MaxBy yields every group tied on count,
            // and First keeps the earliest-appearing one, e.g. values 10, 12, 12, 10 give 10. The
            // three modes below follow the same pattern.
            MaxCycleMode = (from item in Settings
                       group item by new
                       {
                           item.MaxCycle
                       } into k
                       select new { Key = k.Key.MaxCycle, count = k.Count() }).MaxBy(x => x.count).First().Key;
            RegularCycleMode = (from item in Settings
                        group item by new
                        {
                            item.Cycle
                        } into k
                        select new { Key = k.Key.Cycle, count = k.Count() }).MaxBy(x => x.count).First().Key ;
            MaxRotationMode = (from item in Settings
                           group item by new
                           {
                               item.MaxInventoryDays
                           } into k
                           select new { Key = k.Key.MaxInventoryDays, count = k.Count() }).MaxBy(x => x.count).First().Key;
            RegularRotationMode = (from item in Settings
                           group item by new
                           {
                               item.InventoryDays
                           } into k
                           select new { Key = k.Key.InventoryDays, count = k.Count() }).MaxBy(x => x.count).First().Key;
            // The time of day is dropped so the date falls inside a calendar week's
            // InitialDate–FinalDate range inclusively; First throws if no week covers today.
            DateTime Now = DateTime.Now;
            CurrentWeek = Calendar.Where(x => x.InitialDate <= new DateTime(Now.Year, Now.Month, Now.Day) && x.FinalDate >= new DateTime(Now.Year, Now.Month, Now.Day)).First().Week;
            // OrdersEstimation replaces the order list, so every later filter works on its result.
            Orders = OrdersEstimation(Orders);
            var OrdersPlus331 = (from item in Orders
                                 select new FlowerItemTransactionExplicit()
                                 {
                                     FlowerVarietyId = item.FlowerVarietyId,
                                     TransactionWeek = item.TransactionWeek,
                                     CustomerId = item.CustomerId,
                                     Quantity = item.Quantity * 1.09,
                                 }).ToList();
            // Orders and laboratory rows with TransactionWeek above 201652 are dropped.
            Orders = Orders.Where(x => x.TransactionWeek <= 201652).ToList();
            Laboratory = Laboratory.Where(x => x.TransactionWeek <= 201652).ToList();
            // Rows of customer 731 from week 201530 onward are removed from the orders.
            Orders = Orders.Except(Orders.Where(item => item.TransactionWeek >= 201530 && item.CustomerId == 731).ToList()).ToList();
            // Customers are collapsed: one row per variety and week with the summed quantity, and
            // CustomerId is not kept.
            Orders = (from item in Orders
                                 group item by new
                                 {
                                     item.FlowerVarietyId,
                                     item.TransactionWeek
                                 } into k
                                 select new FlowerItemTransactionExplicit()
                                 {
                                     FlowerVarietyId = k.Key.FlowerVarietyId,
                                     TransactionWeek = k.Key.TransactionWeek,
                                     Quantity = k.Sum(x => x.Quantity)
                                 }).ToList();
            // Negative missing quantities reduce the matching aggregated order, floored at zero,
            // e.g. order 100 with missing −30 becomes 70 and with −150 becomes 0; rows with no
            // matching order are ignored.
            var NegativeMissing = Missing.Where(item => item.Quantity < 0).ToList();
            for (int i = 0; i < NegativeMissing.Count; i++)
            {
                int index = Orders.FindIndex(x => x.FlowerVarietyId == NegativeMissing[i].FlowerVarietyId &&
                                          x.TransactionWeek == NegativeMissing[i].TransactionWeek);
                if (index >= 0)
                    Orders[index].Quantity = Math.Max(Orders[index].Quantity + NegativeMissing[i].Quantity, 0);
            }
            // Only positive missing rows remain, so zero-quantity rows are discarded as well.
            Missing = Missing.Where(item => item.Quantity > 0).ToList();
            GetScaleTime();
            // The dictionaries are built only after all filtering and aggregation so they reflect
            // the final lists.
            SettingsDic = ListToDicSettings(Settings);
            OrdersDic = ListToDicOrders(Orders);
            LaboratoryDic = ListToDicLaboratory(Laboratory);
            ProductivitiesDic = ListToDicProductivities(Productivities);
            CompleteProductivities();
            CompleteSettings();
            CompleteOrders();
            // A null balance becomes an empty list so the dictionary builders and serialisers
            // below always receive a list.
            if(InventoryBalance!=null)
                InventoryBalance = CompleteInventoryBalance(InventoryBalance);
            else
                InventoryBalance = new List<FlowerItemTransactionExplicit>();
            if(PlantingBalance != null)
                PlantingBalance = CompletePlantingBalance(PlantingBalance);
            else
                PlantingBalance = new List<FlowerItemTransactionExplicit>();
            SetNeosIndexes();
            PlantingBalanceDic = ListToDicPlantingBalance(PlantingBalance);
            InventoryBalanceDic = ListToDicInventoryBalance(InventoryBalance);
            SetNeosParameters();
            // Each string below serialises one model input for the variety count in
            // Varieties.Count.
            string Orders331 = OrdersToString(OrdersNeos, Varieties.Count);
            Dictionary<Tuple<int, int>, int> Temp = new Dictionary<Tuple<int, int>, int>();
            Dictionary<int, int> OrdersPlus331Neos = (from item in Temp
                                           group item by item.Key.Item1 into k
                                           select new { Key = k.Key, total = k.Sum(x => x.Value) }).ToDictionary(x => x.Key, x => x.total);
            string Variety = IndexesToString(BuildIndexes(Varieties.Count, 1));
            string ProductivitiesString = ProductivitiesToString(ProductivitiesNeos, Varieties.Count);
            string PlantingBalanceString = PlantingBalanceToString(PlantingBalanceNeos, Varieties.Count);
            string InventoryBalanceString = InventoryBalanceToString(InventoryBalanceNeos, Varieties.Count);
            string LaboratoryString = LaboratoryToString(LaboratoryNeos, Varieties.Count);
            string GenerationByVarietyString = GensByVarietyToString(GenerationByVarietyNeos, Varieties.Count);
            string Cycle = CycleToString(SettingsNeos, Varieties.Count);
            string MaxCycleString = MaxCycleToString(SettingsNeos, Varieties.Count);
            string Rotation = RotationToString(SettingsNeos, Varieties.Count);
            string MaxRotationString = MaxRotationToString(SettingsNeos, Varieties.Count);
            string MissingBalance = MissingBalanceToString(MissingBalanceNeos, Varieties.Count);
            string ExponentialIndexes = ExponentialIndexesToString(this.MaxCycle);
            Cycle = "";
            MaxCycleString = "";
            Rotation = "";
            MaxRotationString = "";
            string MaxSize = "";
            MaxSize = "";
            string FinalModel = "";
            // FullBeds selects the integer model template; otherwise the linear template is used.
            if (FullBeds)
                FinalModel = FinalModelInteger;
            else
                FinalModel = FinalModelLinear;
            // The data strings are inserted into the chosen template in the argument order
            // InsertDataToModel expects.
            FinalModel = InsertDataToModel(FinalModel, Variety, Orders331, ProductivitiesString, InventoryBalanceString, PlantingBalanceString, LaboratoryString, MaxSize, Densities, Areas, GenerationByVarietyString, Cycle, MaxCycleString, Rotation, MaxRotationString, MissingBalance, ExponentialIndexes);
            List<FlowerItemTransactionExplicit> Solution = new List<FlowerItemTransactionExplicit>();
            // The solver call returns one list of rows, each tagged by Report with the quantity it
            // represents.
            Solution = PlantingPlanGenerationByNeosByVarietyBatch(FinalModel);
            // Each row is copied unchanged except TransactionDate, which is set to the current
            // time.
            Solution = (from item in Solution
                        select new FlowerItemTransactionExplicit()
                        {
                            Age = item.Age,
                            CustomerId = item.CustomerId,
                            Cycle = item.Cycle,
                            FacilityId = item.FacilityId,
                            FlowerVarietyId = item.FlowerVarietyId,
                            GenerationId = item.GenerationId,
                            GenerationTypeId = item.GenerationTypeId,
                            LandAreaId = item.LandAreaId,
                            Quantity = item.Quantity,
                            Report = item.Report,
                            TransactionDate = DateTime.Now,
                            TransactionWeek = item.TransactionWeek
                        }).ToList();
            // Rows are partitioned by exact Report text; a row whose tag matches none of these
            // strings lands in no list.
            PlantingPlan = Solution.Where(item => item.Report == "Planting").ToList();
            AbsoluteDeliveryPrediction = Solution.Where(item => item.Report == "Delivery").ToList();
            InventoryPrediction = Solution.Where(item => item.Report == "Inventory").ToList();
            AbsoluteMissingPrediction = Solution.Where(item => item.Report == "Missing").ToList();
            AbsoluteWastePrediction = Solution.Where(item => item.Report == "Waste").ToList();
            OccupationPrediction = Solution.Where(item => item.Report == "AccumulatedPlanting").ToList();
            AbsoluteDeliveryForPlantingPrediction = Solution.Where(item => item.Report == "DeliveryPlanting").ToList();
            PotentialWastePrediction = Solution.Where(item => item.Report == "PotentialWaste").ToList();

            OrdersPlusMissingPrediction = Solution.Where(item => item.Report == "OrdersPlusMissing").ToList();
            // RestorePlanGeneration receives the same planting rows that went into PlantingPlan.
            RestorePlanGeneration(Solution.Where(item => item.Report == "Planting").ToList());
            var Miss = Solution.Where(x => x.Report == "Missing").ToList();
            List<FlowerItemTransactionExplicit> Out = new List<FlowerItemTransactionExplicit>();
            // Relative missing is missing divided by total orders for the same variety and week,
            // e.g. 20 missing against 80 ordered gives 0.25; weeks with zero orders are skipped so
            // no division by zero occurs.
            for (int i = 0; i < Miss.Count; i++)
            {
                var denom = Orders.Where(x => x.FlowerVarietyId == Miss[i].FlowerVarietyId && x.TransactionWeek == Miss[i].TransactionWeek).Sum(x => x.Quantity);
                if (denom == 0)
                    continue;
                Out.Add(new FlowerItemTransactionExplicit()
                {
                    Report = "MissingR",
                    FlowerVarietyId = Miss[i].FlowerVarietyId,
                    TransactionWeek = Miss[i].TransactionWeek,
                    Quantity = Miss[i].Quantity / denom
                });
            }
            // Only rows whose week had orders appear here, tagged MissingR.
            RelativeMissingPrediction = Out;
            
        }
        
    }
}

/*
 * Converts the farm's transaction lists and settings into dictionaries keyed by plain integer
 * indexes, and builds the scalar parameters that go into the model's text. Lists are first merged
 * by variety name, then turned into dictionaries keyed by raw ids, then filled with default
 * entries for every combination the model indexes. Last, VarietyIndexDE and FacilityIndexDE swap
 * the ids for indexes. Because the Complete methods and SetNeosParameters read and replace the
 * same Dic fields, defaults only reach the index-keyed copies if the Complete calls run first.
 * DecodeReports maps result rows back from indexes to ids and real weeks.
 */
using MoreLinq;
using System;
using System.Collections.Generic;
using System.Linq;

namespace JalriNo.Farming.OptimizationModel
{
    public partial class Planning
    {
        /// <summary>
        /// Builds each index-keyed copy from its id-keyed source. Every variety and facility id met
        /// must exist in the index maps, or the lookup throws KeyNotFoundException.
        /// </summary>
        internal void SetNeosParameters ()
        {
            // Key order stays (variety, week); only the variety id is replaced by its index.
            OrdersNeos = OrdersDic.ToDictionary(x => new Tuple<int, int>(VarietyIndexDE[x.Key.Item1], x.Key.Item2), x => x.Value);
            ProductivitiesNeos = ProductivitiesDic.ToDictionary(x => new Tuple<int, int, int, int>(VarietyIndexDE[x.Key.Item1], x.Key.Item2, FacilityIndexDE[x.Key.Item3], x.Key.Item4), x => x.Value);

            // Raw generation ids that GenerationsDic maps to the same value fall into one group,
            // and their balances are summed, so the index-keyed dictionary gets one entry per
            // mapped generation. For example, two rows of 40 and 60 whose generations map to 2
            // become a single entry of 100.
            var aux = PlantingBalanceDic.GroupBy(item => new
            {
                Item1 = item.Key.Item1,
                Item2 = item.Key.Item2,
                Item3 = item.Key.Item3,
                gen = GenerationsDic[item.Key.Item4],
                Item5 = item.Key.Item5,
            }).Select(k => new Tuple<int, int, int, int, int, double>(k.Key.Item1, k.Key.Item2, k.Key.Item3, k.Key.gen, k.Key.Item5, k.Sum(x => x.Value))).ToList();
            // Translation runs after grouping, so two groups can only clash here if two ids share
            // one index, and then ToDictionary throws.
            PlantingBalanceNeos = aux.ToDictionary(x => new Tuple<int, int, int, int, int>(VarietyIndexDE[x.Item1], x.Item2, FacilityIndexDE[x.Item3], x.Item4, x.Item5), x => x.Item6);

            var Inventory_aux = InventoryBalanceDic.GroupBy(item => new
            {
                Item1 = item.Key.Item1,
                Item2 = item.Key.Item2,
                Item3 = item.Key.Item3,
                gen = GenerationsDic[item.Key.Item4],
                Item5 = item.Key.Item5,
            }).Select(k => new Tuple<int, int, int, int, int, double>(k.Key.Item1, k.Key.Item2, k.Key.Item3, k.Key.gen, k.Key.Item5, k.Sum(x => x.Value))).ToList();

            InventoryBalanceNeos = Inventory_aux.ToDictionary(x => new Tuple<int, int, int, int, int>(VarietyIndexDE[x.Item1], x.Item2, FacilityIndexDE[x.Item3], x.Item4, x.Item5), x => x.Item6);

            SettingsNeos = SettingsDic.ToDictionary(x => new Tuple<int, int, int>(VarietyIndexDE[x.Key.Item1], FacilityIndexDE[x.Key.Item2], x.Key.Item3),x => x.Value);
            LaboratoryNeos = LaboratoryDic.ToDictionary(x => new Tuple<int, int>(VarietyIndexDE[x.Key.Item1], x.Key.Item2), x => x.Value);

            // Both sides are translated: the key becomes a variety index and the value becomes the
            // mapped generation.
            GenerationByVarietyNeos = GenerationByVariety.ToDictionary(x => VarietyIndexDE[x.Key], y => GenerationsDic[y.Value]);

            // ToDictionary throws if Missing still holds two rows for one variety index.
            // DataTranslation only merges rows whose other fields match as well.
            MissingBalanceNeos = Missing.ToDictionary(x => VarietyIndexDE[x.FlowerVarietyId], x => x.Quantity);
        }

        /// <summary>
        /// Rewrites each row in place through the reverse maps and returns the same list object, so
        /// the caller's list is changed too.
        /// </summary>
        internal List<FlowerItemTransactionExplicit> DecodeReports(List<FlowerItemTransactionExplicit> Reports)
        {
            for (int i = 0; i < Reports.Count; i++)
            {
                Reports[i].FlowerVarietyId = VarietyIndexED[Reports[i].FlowerVarietyId];
                Reports[i].TransactionWeek = WeekIndexED[Reports[i].TransactionWeek];
            }
            return Reports;
        }

        /// <summary>
        /// Concatenates one clause per pair, e.g. ("nvarieties", 5) gives "param nvarieties :=5; ".
        /// An empty list gives an empty string.
        /// </summary>
        internal string IndexesToString(List<Tuple<string, int>> Params)
        {
            var indexes = "";
            for (int i = 0; i < Params.Count; i++)
                indexes = indexes + "param " + Params[i].Item1 + " :=" + Params[i].Item2 + "; ";

            return indexes;
        }
              
        /// <summary>
        /// A reduced parameter set holding only the variety count and the two week bounds, where
        /// nhweeks is EndTime and npweeks is StartTime.
        /// </summary>
        internal List<Tuple<string, int>> BuildGroupIndexes()
        {
            List<Tuple<string, int>> Indexes = new List<Tuple<string, int>>();                 
            Indexes.Add(new Tuple<string, int>("nvarieties", Varieties.Count));
            Indexes.Add(new Tuple<string, int>("nhweeks", EndTime));
            Indexes.Add(new Tuple<string, int>("npweeks", StartTime));
            return Indexes;
        }

        /// <summary>
        /// The nv argument, not Varieties.Count, supplies nvarieties, so callers can pass a subset
        /// size.
        /// </summary>
        internal List<Tuple<string, int>> BuildIndexes(int nv, int MaxGain)
        {
            List<Tuple<string, int>> Indexes = new List<Tuple<string, int>>();
            Indexes.Add(new Tuple<string, int>("nvarieties", nv));
            Indexes.Add(new Tuple<string, int>("nfacilities", Facilities.Count));
            Indexes.Add(new Tuple<string, int>("nhweeks", EndTime));
            Indexes.Add(new Tuple<string, int>("npweeks", StartTime));
            Indexes.Add(new Tuple<string, int>("ncweeks", CurrentTime));
            Indexes.Add(new Tuple<string, int>("nlweeks", LaboratoryEndTime));
            Indexes.Add(new Tuple<string, int>("regularcycle", RegularCycle));
            Indexes.Add(new Tuple<string, int>("maxcycle", MaxCycle));
            Indexes.Add(new Tuple<string, int>("maxgen", MaxGeneration));
            Indexes.Add(new Tuple<string, int>("rotation", RegularRotation));
            Indexes.Add(new Tuple<string, int>("maxrotation", RegularRotation));
            // FacilitiesDic must contain the keys "JS" and "TR", and each resulting id must be in
            // FacilityIndexDE, or this throws.
            Indexes.Add(new Tuple<string, int>("js", FacilityIndexDE[FacilitiesDic["JS"]]));
            Indexes.Add(new Tuple<string, int>("tr", FacilityIndexDE[FacilitiesDic["TR"]]));
            Indexes.Add(new Tuple<string, int>("firstgens", 3));
            Indexes.Add(new Tuple<string, int>("batchlength", 3));
            // The subtraction and division are integer, so the result is truncated before the
            // cast, e.g. EndTime 20 and StartTime 3 give 17 / 3 = 5.
            Indexes.Add(new Tuple<string, int>("nbatchs", (int)Math.Floor((double)((EndTime - StartTime) / 3))));
            return Indexes;
        }

        /// <summary>
        /// Merges rows whose fields are all equal once each variety id is replaced by its
        /// VarietiesTranslation name. Every FlowerVarietyId must be a key of VarietiesTranslation.
        /// </summary>
        internal List<FlowerItemTransactionExplicit> GroupTransactionsByVarieties(List<FlowerItemTransactionExplicit> List)
        {
            // Quantity is part of the group key, so only rows with equal quantities merge, and
            // their sum is that quantity times the row count: three rows of 10 become one row of
            // 30.
            List = List.GroupBy(item => new
            {
                Age = item.Age,
                CustomerId = item.CustomerId,
                Cycle = item.Cycle,
                FacilityId = item.FacilityId,
                VarietyName = VarietiesTranslation[item.FlowerVarietyId],
                GenerationId = item.GenerationId,
                LandAreaId = item.LandAreaId,
                Quantity = item.Quantity,
                Report = item.Report,
                TransactionDate = item.TransactionDate,
                TransactionWeek = item.TransactionWeek
            }).Select(k => new FlowerItemTransactionExplicit
            {
                Age = k.Key.Age,
                CustomerId = k.Key.CustomerId,
                Cycle = k.Key.Cycle,
                FacilityId = k.Key.FacilityId,
                FlowerVarietyId = VarietiesTranslation.Where(x => x.Value == k.Key.VarietyName).First().Key,
                GenerationId = k.Key.GenerationId,
                LandAreaId = k.Key.LandAreaId,
                Quantity = k.Sum(x => x.Quantity),
                Report = k.Key.Report,
                TransactionDate = k.Key.TransactionDate,
                TransactionWeek = k.Key.TransactionWeek     
            }).ToList();
            return List;
        }

        /// <summary>
        /// Replaces the five lists with merged copies, so anything holding the old list objects
        /// keeps the unmerged rows.
        /// </summary>
        internal void DataTranslation()
        {
            InventoryBalance = GroupTransactionsByVarieties(InventoryBalance);
            PlantingBalance = GroupTransactionsByVarieties(PlantingBalance);
            Orders = GroupTransactionsByVarieties(Orders);
            Laboratory = GroupTransactionsByVarieties(Laboratory);
            Missing = GroupTransactionsByVarieties(Missing);
        }

        /// <summary>
        /// Keeps only known varieties with cycle up to MaxCycle, then adds a 0.0 entry for each
        /// facility, generation 0..MaxGeneration, variety and cycle 0..MaxCycle that is missing.
        /// With 2 facilities, MaxGeneration 1, 3 varieties and MaxCycle 4, the result has at least
        /// 2·2·3·5 = 60 keys.
        /// </summary>
        internal void CompleteProductivities()
        {
            var d = new Dictionary<Tuple<int, int, int, int>, double>();
            // When ProductivitiesDic is null, the empty dictionary is used, so every entry comes
            // out as a 0.0 default.
            if (ProductivitiesDic != null)
            {
                d = ProductivitiesDic.Where(item => Varieties.Contains(item.Key.Item1) && item.Key.Item2 <= MaxCycle).ToDictionary(x => x.Key, x => x.Value);
            }

            for (int i = 0; i < Facilities.Count; i++)
            {
                for (int k = 0; k <= MaxGeneration; k++)
                {
                    for (int j = 0; j < Varieties.Count; j++)
                    {
                        for (int g = 0; g <= MaxCycle; g++)
                        {
                            var index = new Tuple<int, int, int, int>(Varieties[j], g, Facilities[i], k);
                            if (!d.ContainsKey(index))
                            {
                                d.Add(index, 0.0);
                            }
                        }
                    }
                }
            }
            var M = d.Max(x => x.Key.Item4);
            ProductivitiesDic = d;
        }

        /// <summary>
        /// Fills generations 0 through 10 for every facility and known variety, keeping existing
        /// entries and dropping unknown varieties.
        /// </summary>
        internal void CompleteSettings()
        {
            var d = new Dictionary<Tuple<int, int, int>, Tuple<int, int, int, int, int, int, int>>();

            if (SettingsDic != null)
            {
                d = SettingsDic.Where(item => Varieties.Contains(item.Key.Item1)).ToDictionary(x => x.Key, x => x.Value);
            }
            for (int f = 0; f < Facilities.Count; f++)
            {
                for (int k = 0; k <= 10; k++)
                {
                    for (int i = 0; i < Varieties.Count; i++)
                    {
                        var index = new Tuple<int, int, int>(Varieties[i], Facilities[f], k);
                        if (!d.ContainsKey(index))
                        {
                            // Positions follow ListToDicSettings: BatchLength 0, Cycle
                            // RegularCycleMode, DaysBeforeDelivery 0, InventoryDays
                            // RegularRotationMode, MaxCycle MaxCycleMode, MaxInventoryDays
                            // MaxRotationMode, RootingDays 0.
                            d.Add(index, new Tuple<int, int, int, int, int, int, int>(0, RegularCycleMode, 0, RegularRotationMode, MaxCycleMode, MaxRotationMode, 0));
                        }
                    }
                }
            }
            SettingsDic = d;
        }

        /// <summary>
        /// Copies OrdersDic, which must not be null, and adds 0.0 for each variety and every week 0
        /// through EndTime. Existing keys outside that range are kept.
        /// </summary>
        internal void CompleteOrders()
        {
            var d = OrdersDic.Select(item=>item).ToDictionary(x => x.Key, x => x.Value);      

            for (int i = 0; i < Varieties.Count; i++)
            {
                for (int k = 0; k <= EndTime; k++)
                {
                    var index = new Tuple<int, int>(Varieties[i], k);
                    if (!d.ContainsKey(index))
                    {
                        d.Add(index, 0.0);
                    }
                }
            }
            OrdersDic = d;
        }

        internal Dictionary<Tuple<int, int, int, int, int, int, int, Tuple<int, int>>, double> ListToDicTransactions(List<FlowerItemTransactionExplicit> List)
        {
            return new Dictionary<Tuple<int, int, int, int, int, int, int, Tuple<int, int>>, double>();
        }

        /// <summary>
        /// Key is (variety, facility, mapped generation). A second row with the same key makes Add
        /// throw.
        /// </summary>
        internal Dictionary<Tuple<int, int, int>, Tuple<int, int, int, int, int, int, int>> ListToDicSettings(List<FlowerPropagationSettings> List)
        {
            var d = new Dictionary<Tuple<int, int, int>, Tuple<int, int, int, int, int, int, int>>();
            for (int i = 0; i < List.Count; i++)
            {
                var k = new Tuple<int, int, int>(List[i].FlowerVarietyId, List[i].FacilityId, GenerationsDic[List[i].GenerationId]);
                var l = new Tuple<int, int, int, int, int, int, int>(List[i].BatchLength, List[i].Cycle, List[i].DaysBeforeDelivery, List[i].InventoryDays, List[i].MaxCycle, List[i].MaxInventoryDays, List[i].RootingDays);
                d.Add(k, l);
            }
            return d;
        }

        /// <summary>
        /// Reads the Orders field, not the argument: the argument is overwritten by the aggregate.
        /// Orders itself is replaced by the aggregated rows, e.g. 100 and 200 for one variety and
        /// week become 327.
        /// </summary>
        internal Dictionary<Tuple<int, int>, double> ListToDicOrders(List<FlowerItemTransactionExplicit> List)
        {
            //Orders are aggregated by week and increased by 9% for production
            var aggregatedorders = Orders.GroupBy(item => new
            {
                fv = item.FlowerVarietyId,
                week = item.TransactionWeek
            }).Select(k => new FlowerItemTransactionExplicit
            {
                FlowerVarietyId = k.Key.fv,
                TransactionWeek = k.Key.week,
                Quantity = k.Sum(x => x.Quantity)*1.09,
                Report = "Orders"
            }).ToList();

            Orders = aggregatedorders;
            List = aggregatedorders;
            var d = new Dictionary<Tuple<int, int>, double>();

            for (int i = 0; i < List.Count; i++) //variety
            {
                // The week is shifted through OperateWeeks against MinWeekPlanting before use as a
                // key. If two weeks shift to the same value, Add throws.
                var k = new Tuple<int, int>(List[i].FlowerVarietyId, OperateWeeks(List[i].TransactionWeek, MinWeekPlanting, true));
                d.Add(k, List[i].Quantity);
            }
            // Zero-fill starts at CurrentTime, not 0, so earlier weeks get no default here.
            for (int i = 0; i < Varieties.Count; i++)
            {
                for (int j = CurrentTime; j <= EndTime; j++) //week
                {
                    var g = new Tuple<int, int>(Varieties[i], j);
                    if (!d.ContainsKey(g))
                    {
                        d.Add(g, 0.0);
                    }
                }
            }
            return d;
        }

        /// <summary>
        /// The key is (variety, TransactionWeek, facility, mapped generation), so TransactionWeek
        /// fills the slot that CompleteProductivities treats as the cycle. Duplicate keys make Add
        /// throw.
        /// </summary>
        internal Dictionary<Tuple<int, int, int, int>, double> ListToDicProductivities(List<FlowerItemTransactionExplicit> List)
        {
            var d = new Dictionary<Tuple<int, int, int, int>, double>();

            for (int i = 0; i < List.Count; i++)
            {
                var k = new Tuple<int, int, int, int>(List[i].FlowerVarietyId, List[i].TransactionWeek, List[i].FacilityId, GenerationsDic[List[i].GenerationId]);

                d.Add(k, List[i].Quantity);
            }

            return d;
        }

        /// <summary>
        /// d is the same object as SafetyMargin, so defaults are added to it in place. Existing
        /// margins stay, and each variety without one gets RegularSafety.
        /// </summary>
        internal void CompleteSafety(double RegularSafety)
        {
            var d = SafetyMargin;

            for (int i = 0; i < Varieties.Count; i++)
            {
                if (!d.ContainsKey(Varieties[i]))
                {
                    d.Add(Varieties[i], RegularSafety);
                }
            }
            SafetyMargin = d;
        }
    }
}

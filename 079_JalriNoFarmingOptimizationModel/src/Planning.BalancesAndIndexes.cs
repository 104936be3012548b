/*
 * Prepares input data for the planting model: it finds the varieties, facilities and generations
 * in play, fixes the week scale, and turns inventory, planting, laboratory and calendar lists into
 * dense, zero-filled lookups keyed by tuples. All the methods share state through fields of the
 * partial class (Varieties, Facilities, GenerationsDic, MinWeekPlanting, StartTime and others).
 * The code needs a certain call order. GetVarieties and GetFacilities must run before
 * GetGenerations and the completion methods, because those loop over Varieties and Facilities.
 * GetScaleTime must set MinWeekPlanting and StartTime before any week is converted or enumerated.
 * A Complete method's output suits its ListToDic method, because each key then appears exactly
 * once.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace JalriNo.Farming.OptimizationModel
{
    /// <summary>
    /// Class for planting (propagation of seedling) process.
    /// </summary>
    public partial class Planning
    {
        /// <summary>
        /// Methods completes inventory balance with null planning.
        /// </summary>
        /// <param name="Inventory"></param>
        internal List<FlowerItemTransactionExplicit> CompleteInventoryBalance(List<FlowerItemTransactionExplicit> Inventory)
        {
            // Rows older than 35 or with negative quantity are dropped before bucketing. The
            // filter builds a new list, but the items in it are the caller's objects, so the age
            // and generation edits below also change them.
            Inventory = Inventory.Where(item => item.Age <= 35 && item.Quantity >= 0).ToList();
            List<FlowerItemTransactionExplicit> InventoryComplete = new List<FlowerItemTransactionExplicit>();

            for (int i = 0; i < Inventory.Count; i++)
            {
                // Ages go into 7-day buckets numbered from 2. For example, age 10 becomes 3 and
                // age 30 becomes 6. Age zero or negative lands in bucket 2, so no row ever gets
                // age 1, and slot 1 is always filled with a zero row below.
                if (Inventory[i].Age <= 7) { Inventory[i].Age = 2; }
                else if (Inventory[i].Age <= 14) { Inventory[i].Age = 3; }
                else if (Inventory[i].Age <= 21) { Inventory[i].Age = 4; }
                else if (Inventory[i].Age <= 28) { Inventory[i].Age = 5; }
                else { Inventory[i].Age = 6; }
                // A generation whose GenerationsDic value is above MaxGeneration is folded into
                // the first id whose value equals MaxGeneration. The indexer throws for an id that
                // is not in GenerationsDic, and First throws if no id has exactly MaxGeneration.
                if (GenerationsDic[Inventory[i].GenerationId] > MaxGeneration) { Inventory[i].GenerationId = GenerationsDic.Where(x => x.Value == MaxGeneration).First().Key; }
            }
            // Merges rows that became identical after bucketing and clamping, summing their
            // quantities. This leaves at most one row per key for the lookup below.
            Inventory = Inventory.GroupBy(item => new { item.FlowerVarietyId, item.FacilityId, item.GenerationTypeId, item.GenerationId, item.Age }).Select(k =>
            {
                var It = new FlowerItemTransactionExplicit();
                It.FlowerVarietyId = k.Key.FlowerVarietyId;
                It.FacilityId = k.Key.FacilityId;
                It.GenerationTypeId = k.Key.GenerationTypeId;
                It.GenerationId = k.Key.GenerationId;
                It.Age = k.Key.Age;
                It.Quantity = k.Sum(x => x.Quantity);
                return It;
            }).ToList();

            List<int> ages = Inventory.Select(x => x.Age).Distinct().ToList();
            // Facilities come from the filtered inventory itself, not from the Facilities field,
            // so a facility with no stock gets no rows.
            List<int> companies = Inventory.Select(x => x.FacilityId).Distinct().ToList();
            List<int> gens = GenerationsDic.Where(x => x.Value <= MaxGeneration).Select(x=> x.Key).Distinct().ToList();

            // Emits one row for every variety × facility × type 0..2 × generation × age
            // 1..MaxRotation. For example, 2 varieties, 1 facility, 3 types, 2 generations and
            // MaxRotation 6 give 72 rows. Inventory rows whose variety is outside Varieties, or
            // whose bucket is above MaxRotation, are left out.
            for (int i = 0; i < Varieties.Count; i++)
            {
                for (int j = 0; j < companies.Count; j++)
                {
                    for (int opration = 0; opration <= 2; opration++)
                    {
                        for (int k = 0; k < gens.Count; k++)
                        {
                            var tag = new Tuple<int, int, int>(Varieties[i], companies[j], gens[k]);
                            for (int l = 1; l <= MaxRotation; l++)
                            {
                                var query = Inventory.Where(item => item.FlowerVarietyId == Varieties[i] &&
                                item.FacilityId == companies[j] &&
                                item.GenerationTypeId == opration &&
                                item.GenerationId == gens[k] && item.Age == l).FirstOrDefault();
                                // A missing combination gets an explicit zero-quantity row, so the
                                // later dictionary lookups always find a key.
                                if (query == null)
                                {
                                    InventoryComplete.Add(new FlowerItemTransactionExplicit
                                    {
                                        FlowerVarietyId = Varieties[i],
                                        FacilityId = companies[j],
                                        GenerationTypeId = opration,
                                        GenerationId = gens[k],
                                        Age = l,
                                        Quantity = 0
                                    });
                                }
                                else
                                {
                                    InventoryComplete.Add(query);
                                }
                            }
                        }
                    }
                }
            }
            return InventoryComplete;
        }

        /// <summary>
        /// Methods completes planting balance with null planning.
        /// </summary>
        /// <param name="Planting"></param>
        internal List<FlowerItemTransactionExplicit> CompletePlantingBalance(List<FlowerItemTransactionExplicit> Planting)
        {
            List<FlowerItemTransactionExplicit> PlantingComplete = new List<FlowerItemTransactionExplicit>();
            // Unlike inventory, planting rows are not filtered by age. Only negative quantities
            // are dropped.
            Planting = Planting.Where(x => x.Quantity >= 0).ToList();
            for (int i = 0; i < Planting.Count; i++)
            {
                // Uses the same generation clamp as the inventory path, with the same exceptions
                // for unknown ids.
                if (GenerationsDic[Planting[i].GenerationId] > MaxGeneration) { Planting[i].GenerationId = GenerationsDic.Where(x => x.Value == MaxGeneration).First().Key; }
            }
            // Varieties must be filled before this runs. GenerationTypeId is part of the group
            // key, so the new rows keep their type, and the search below matches each type.
            Planting = Planting.Where(item => Varieties.Contains(item.FlowerVarietyId)).GroupBy(item => new { item.FlowerVarietyId, item.FacilityId, item.GenerationTypeId, item.GenerationId, item.TransactionWeek }).Select(k =>
            {
                var It = new FlowerItemTransactionExplicit();
                It.FlowerVarietyId = k.Key.FlowerVarietyId;
                It.FacilityId = k.Key.FacilityId;
                It.GenerationTypeId = k.Key.GenerationTypeId;
                It.GenerationId = k.Key.GenerationId;
                It.TransactionWeek = k.Key.TransactionWeek;
                It.Quantity = k.Sum(x => x.Quantity);
                return It;
            }).ToList();

            // Only generation ids whose value is at or below MaxGeneration are enumerated. After
            // the clamp above, no grouped row should carry any other id.
            List<int> gens = GenerationsDic.Where(x => x.Value <= MaxGeneration).Select(x => x.Key).Distinct().ToList();

            for (int i = 0; i < Varieties.Count; i++)
            {
                for (int j = 0; j < Facilities.Count; j++)
                {
                    for (int opration = 0; opration <= 2; opration++)
                    {
                        for (int k = 0; k < gens.Count; k++)
                        {
                            // Walks StartTime consecutive weeks, starting at MinWeekPlanting, with
                            // OperateWeeks producing each week. Both values come from
                            // GetScaleTime, which must run first.
                            for (int l = 0; l < StartTime; l++)
                            {
                                var query = Planting.Where(item => item.FlowerVarietyId == Varieties[i] &&
                                item.FacilityId == Facilities[j] &&
                                item.GenerationTypeId == opration &&
                                item.GenerationId == gens[k] && item.TransactionWeek == OperateWeeks(MinWeekPlanting, l, false)).FirstOrDefault();
                                // Each absent variety/facility/type/generation/week combination
                                // becomes a zero row. The output therefore has Varieties ×
                                // Facilities × 3 × generations × StartTime rows.
                                if (query == null)
                                {
                                    PlantingComplete.Add(new FlowerItemTransactionExplicit
                                    {
                                        FlowerVarietyId = Varieties[i],
                                        FacilityId = Facilities[j],
                                        GenerationTypeId = opration,
                                        GenerationId = gens[k],
                                        TransactionWeek = OperateWeeks(MinWeekPlanting, l, false),
                                        Quantity = 0
                                    });
                                }
                                else
                                {
                                    PlantingComplete.Add(query);
                                }
                            }
                        }
                    }
                }
            }
            return PlantingComplete;
        }

        /// <summary>
        /// Converts List of FlowerItemTransaction to Dictionary for laboratory.
        /// </summary>
        /// <param name="List"></param>
        internal Dictionary<Tuple<int, int>, double> ListToDicLaboratory(List<FlowerItemTransactionExplicit> List)
        {
            // The key is the variety plus the week after OperateWeeks with MinWeekPlanting and
            // true, the same conversion used for every week key here. ToDictionary throws if two
            // rows share both parts.
            Dictionary<Tuple<int, int>, double> Dic = List.ToDictionary(x => new Tuple<int, int>(x.FlowerVarietyId, OperateWeeks(x.TransactionWeek, MinWeekPlanting, true)), x => x.Quantity);
            // facilties holds the distinct second key parts already present, so zero entries are
            // added only for those, never for other weeks.
            List<int> facilties = Dic.Select(item => item.Key.Item2).Distinct().ToList();
            for (int i = 0; i < Varieties.Count; i++)
            {
                for (int j = 0; j < facilties.Count; j++)
                {
                    var tag = new Tuple<int, int>(Varieties[i], facilties[j]);
                    if (!Dic.ContainsKey(tag)) { Dic.Add(tag, 0); }
                }
            }
            return Dic;
        }

        /// <summary>
        /// Converts List of FlowerItemTransaction to Dictionary for last process of planting plan.
        /// </summary>
        /// <param name="List"></param>
        internal Dictionary<Tuple<int, int, int, int>, double> ListToDicLastPlantingPlan(List<FlowerItemTransactionExplicit> List)
        {
            // Grouping first sums rows that differ only in fields outside the key, such as
            // GenerationTypeId, so ToDictionary gets one row per raw week, facility and
            // generation.
            Dictionary<Tuple<int, int, int, int>, double> Dic = List.GroupBy(item => new { item.FlowerVarietyId, item.TransactionWeek, item.FacilityId, item.GenerationId }).Select(k =>
            {
                var It = new FlowerItemTransactionExplicit();
                It.FlowerVarietyId = k.Key.FlowerVarietyId;
                It.TransactionWeek = k.Key.TransactionWeek;
                It.FacilityId = k.Key.FacilityId;
                It.GenerationId = k.Key.GenerationId;
                It.Quantity = k.Sum(x => x.Quantity);
                return It;
            }).ToDictionary(x => new Tuple<int, int, int, int>(x.FlowerVarietyId, OperateWeeks(x.TransactionWeek, MinWeekPlanting, true), x.FacilityId, x.GenerationId), x => x.Quantity);
            // As in ListToDicLaboratory, facilties holds the distinct second key parts, which are
            // converted weeks.
            List<int> facilties = Dic.Select(item => item.Key.Item2).Distinct().ToList();
            for (int i = 0; i < Varieties.Count; i++)
            {
                for (int j = 0; j < facilties.Count; j++)
                {
                    for (int k = 0; k < Facilities.Count; k++)
                    {
                        // The zero fill uses the plain numbers 0 through MaxGeneration-1 as the
                        // fourth key part. Keys from the input keep their GenerationId values.
                        for (int gen = 0; gen < MaxGeneration; gen++)
                        {
                            var tag = new Tuple<int, int, int, int>(Varieties[i], facilties[j], Facilities[k], gen);
                            if (!Dic.ContainsKey(tag)) { Dic.Add(tag, 0); }
                        }
                    }
                }
            }
            return Dic;
        }

        /// <summary>
        /// Converts List of FlowerItemTransaction to Dictionary for planting balance.
        /// </summary>
        /// <param name="List"></param>
        internal Dictionary<Tuple<int, int, int, int, int>, double> ListToDicPlantingBalance(List<FlowerItemTransactionExplicit> List)
        {
            // The key order is variety, converted week, facility, generation, generation type. Add
            // throws on a repeated key, so the input must be unique per key, as
            // CompletePlantingBalance produces.
            Dictionary<Tuple<int, int, int, int, int>, double> Dic = new Dictionary<Tuple<int, int, int, int, int>, double>();
            for (int i = 0; i < List.Count; i++)
            {
                var tag = new Tuple<int, int, int, int, int>(List[i].FlowerVarietyId, OperateWeeks(List[i].TransactionWeek, MinWeekPlanting, true), List[i].FacilityId,
                    List[i].GenerationId, List[i].GenerationTypeId);
                Dic.Add(tag, List[i].Quantity);
            }
            return Dic;
        }

        /// <summary>
        /// Converts List of FlowerItemTransaction to Dictionary for inventory balance.
        /// </summary>
        /// <param name="List"></param>
        internal Dictionary<Tuple<int, int, int, int, int>, double> ListToDicInventoryBalance(List<FlowerItemTransactionExplicit> List)
        {
            // Uses the same tuple layout as the planting dictionary, but with the age bucket in
            // place of the week. Add throws on a repeated key, which CompleteInventoryBalance
            // output avoids.
            Dictionary<Tuple<int, int, int, int, int>, double> Dic = new Dictionary<Tuple<int, int, int, int, int>, double>();
            for (int i = 0; i < List.Count; i++)
            {
                var tag = new Tuple<int, int, int, int, int>(List[i].FlowerVarietyId, List[i].Age, List[i].FacilityId,
                    List[i].GenerationId, List[i].GenerationTypeId);
                Dic.Add(tag, List[i].Quantity);
            }
            return Dic;
        }

        /// <summary>
        /// Converts List of WeeklyCalendar to Dictionary of WeeklyCalendar.
        /// </summary>
        /// <param name="WeeklyCalendar"></param>
        internal Dictionary<DateTime, int> CalendarToDic(List<WeeklyCalendar> WeeklyCalendar)
        {
            Dictionary<DateTime, int> dic = new Dictionary<DateTime, int>();
            for (int i = 0; i < WeeklyCalendar.Count; i++)
            {
                // Both ends count. A range whose dates differ by 6 days gives 7 entries. Days
                // truncates, so a time of day on FinalDate does not add a day.
                int days = WeeklyCalendar[i].FinalDate.Subtract(WeeklyCalendar[i].InitialDate).Days + 1;

                for (int j = 0; j < days; j++)
                {
                    // Each calendar day maps to its week number. Ranges that overlap on any day
                    // make Add throw.
                    dic.Add(WeeklyCalendar[i].InitialDate.AddDays(j), WeeklyCalendar[i].Week);
                }
            }
            return dic;
        }

        /// <summary>
        /// Converts Productivities from Weekly Time Series to Daily.
        /// Days 1 and 3 of each week will have productions.
        /// </summary>
        internal void ProductivitiesWeekToDay()
        {
            // Each weekly row becomes seven daily rows, and TransactionWeek then holds a day
            // index. For example, week 10 with quantity 100 yields indexes 70 to 76, where 71 and
            // 73 carry 50 each and the rest carry 0.
            List<FlowerItemTransactionExplicit> I=new List<FlowerItemTransactionExplicit>();
            for (int i = 0; i < Productivities.Count; i++)
            {
                for (int j = 0; j < 7; j++)
                {
                    var It = new FlowerItemTransactionExplicit();
                    // ShallowCopy gives each day its own object, so editing Quantity and
                    // TransactionWeek leaves the weekly row alone.
                    It = Productivities[i].ShallowCopy();
                    It.TransactionWeek = It.TransactionWeek * 7 + j;
                    if (j == 1 || j == 3) { It.Quantity = It.Quantity / 2; }
                    else { It.Quantity = 0; }
                    I.Add(It);
                }
            }
            // The field is replaced by the daily series. A second call would expand the day
            // indexes again.
            Productivities = I;
        }

        /// <summary>
        /// Discoveries varieties at task and Inventory.
        /// </summary>
        internal void GetVarieties()
        {
            // Sums order quantity per variety. Orders must be non-null here.
            var facilitySupply = Orders.GroupBy(item => item.FlowerVarietyId).Select(k => new Tuple<int, double>(k.Key, k.Sum(x => x.Quantity))).ToList();
            facilitySupply.OrderBy(x => x.Item2);
            List<int> varieties = facilitySupply.Select(item => item.Item1).ToList();
            // Varieties that appear only in planting, inventory, laboratory or missing lists are
            // also kept, so they get zero-filled rows later.
            if (PlantingBalance != null) { varieties.AddRange(PlantingBalance.Select(item => item.FlowerVarietyId).ToList()); }
            if (InventoryBalance != null) { varieties.AddRange(InventoryBalance.Select(item => item.FlowerVarietyId).ToList()); }
            if (Laboratory != null) { varieties.AddRange(Laboratory.Select(item => item.FlowerVarietyId).ToList()); }
            if (Missing != null) { varieties.AddRange(Missing.Select(item => item.FlowerVarietyId).ToList()); }
            // Distinct keeps the first occurrence, so varieties seen in Orders come first, then
            // the others in the order they were added.
            varieties = varieties.Distinct().ToList();
            Varieties = varieties;
        }

        /// <summary>
        /// Discoveries facilities.
        /// </summary>
        internal void GetFacilities()
        {
            // Facilities are the distinct facility ids in Settings, in first-seen order.
            List<int> facilities = Settings.Select(item => item.FacilityId).Distinct().ToList();
            Facilities = facilities;
        }

        /// <summary>
        /// Discoveries generations.
        /// </summary>
        internal void GetGenerations()
        {
            var dic = new Dictionary<Tuple<int, int>, List<int>>();
            var genSeq = new Dictionary<Tuple<int, int>, List<int>>();
            // Groups Settings by variety and facility, then sorts each group's generation ids
            // before passing them to GenerationIdToSequence.
            dic = Settings.GroupBy(item => new { item.FlowerVarietyId, item.FacilityId }).Select(k =>
                    new
                    {
                        FlowerVarieryId = k.Key.FlowerVarietyId,
                        FacilityId = k.Key.FacilityId,
                        List = k.Select(x => x.GenerationId).OrderBy(x => x).ToList()
                    }).ToDictionary(x => new Tuple<int, int>(x.FlowerVarieryId, x.FacilityId), x => x.List);
            foreach (var item in dic)
            {
                genSeq.Add(item.Key, GenerationIdToSequence(item.Value));
            }

            // A variety/facility pair with no Settings row falls back to every distinct generation
            // id in Settings. All such pairs share this one list instance. Varieties and
            // Facilities must already be filled.
            var distintGens = Settings.Select(item => item.GenerationId).Distinct().ToList();
            for (int i = 0; i < Varieties.Count; i++)
            {
                for (int j = 0; j < Facilities.Count; j++)
                {
                    var tag = new Tuple<int, int>(Varieties[i], Facilities[j]);
                    if (!genSeq.ContainsKey(tag)) { genSeq.Add(tag, distintGens); }
                }
            }

            Generations = genSeq;
        }

        /// <summary>
        /// Creates a range from min value to max value.
        /// </summary>
        /// <param name="min">Min Value</param>
        /// <param name="max">Max Value</param>
        internal List<int> CreateRange(int min, int max)
        {
            List<int> range = new List<int>();
            // Both ends are included, so (3, 5) gives 3, 4, 5. When min is greater than max, the
            // result is empty.
            for (int i = min; i <= max; i++)
            {
                range.Add(i);
            }
            return range;
        }

        /// <summary>
        /// Calculates time limits of planning process.
        /// </summary>
        internal void GetScaleTime()
        {
            // Max throws if Orders is empty.
            MaxWeekOrder = Orders.Select(x => x.TransactionWeek).Max();
            // A null planting balance and an empty one are handled the same way: the planting
            // window is only the current week.
            if (PlantingBalance == null)
            {
                MinWeekPlanting = CurrentWeek;
                MaxWeekPlanting = CurrentWeek;
            }
            else if (PlantingBalance.Count == 0)
            {
                MinWeekPlanting = CurrentWeek;
                MaxWeekPlanting = CurrentWeek;
            }
            else
            {
                // The window starts at the earlier of the first planting week and CurrentWeek
                // moved back by MaxCycle through OperateWeeks. It ends at the last planting week.
                MinWeekPlanting = Math.Min(PlantingBalance.Select(x => x.TransactionWeek).Min(), OperateWeeks(CurrentWeek, -MaxCycle, false));
                MaxWeekPlanting = PlantingBalance.Select(x => x.TransactionWeek).Max();
            }
            // StartTime is the number of weeks in the planting window, because the offset of the
            // last week is one less than the count. CompletePlantingBalance uses it as its loop
            // bound.
            StartTime = OperateWeeks(MaxWeekPlanting, MinWeekPlanting, true) + 1;
            CurrentTime = OperateWeeks(CurrentWeek, MinWeekPlanting, true);
            EndTime = OperateWeeks(MaxWeekOrder, MinWeekPlanting, true);
            // Laboratory must be non-null and non-empty here, because Max throws otherwise.
            LaboratoryEndTime = OperateWeeks(Laboratory.Select(x => x.TransactionWeek).Max(), MinWeekPlanting, true);
        }
    }
}

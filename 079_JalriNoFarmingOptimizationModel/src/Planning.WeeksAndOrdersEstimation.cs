using System;
using System.Collections.Generic;
using System.Linq;
using CookComputing.XmlRpc;

namespace JalriNo.Farming.OptimizationModel
{
    /// <summary>
    /// Week-based planning inputs: day counts and stock ages are turned into weeks, and orders are
    /// extended across the Calendar from CurrentWeek onward.
    /// </summary>
    public partial class Planning
    {
        //Methods
        internal void GetVariable(string VariableString, out string VariableName, out List<int> Indexes)
        {
            Indexes = new List<int>();
            VariableName = "";
            int i = 0;
            if (VariableString.Contains("(") && VariableString.Contains(")"))
            {
                while (VariableString.Substring(i, 1) != "(")
                {
                    VariableName = VariableName + VariableString.Substring(i, 1);
                    i++;
                }
                i++;
                while (i<VariableString.Length)
                {
                    string Index = "";
                    while (VariableString.Substring(i,1)!=","&&VariableString.Substring(i,1)!=")")
	                {
                        Index = Index + VariableString.Substring(i, 1);
                        i++;
	                }
                    Indexes.Add(Convert.ToInt32(Index));
                    i++;
                }
            }
        }
        /// <summary>
        /// Union of the generation ids allowed for a variety across every facility; every (variety,
        /// facility) pair must be in Generations, or the lookup throws.
        /// </summary>
        internal List<int> GetMaxGenerations(int VarietyId)
        {
            List<int> MaxGenerations = new List<int>();
            for (int i = 0; i < Facilities.Count; i++)
            {
                Tuple<int,int> pair = new Tuple<int, int>(VarietyId, Facilities[i]);
                List<int> Succession = Generations[pair];
                MaxGenerations.AddRange(Succession);
            }
            MaxGenerations = MaxGenerations.Distinct().ToList();
            return (MaxGenerations);
            //get the generations that a specific variety can have
        }
        /// <summary>
        /// Maps each generation id to its sequence through GenerationsDic, keeping input order; an
        /// unknown id throws.
        /// </summary>
        internal List<int> GenerationIdToSequence(List<int> GenerationsId)
        {
            List<int> GenerationsSequence = new List<int>();
            for (int i = 0; i < GenerationsId.Count; i++)
            {
                GenerationsSequence.Add(GenerationsDic[GenerationsId[i]]);
            }
            return (GenerationsSequence);
            //Linking the generations ids with the generation sequence
        }
        /// <summary>
        /// With AbsoluteYounger, returns how many calendar weeks lie between YoungerWeek and
        /// OlderWeek, so equal weeks give 0. Otherwise YoungerWeek is a step count and the week
        /// that many rows after OlderWeek is returned, which needs OlderWeek in Calendar and the
        /// rows in date order.
        /// </summary>
        internal int OperateWeeks(int OlderWeek, int YoungerWeek, bool AbsoluteYounger)
        {
            int Week = 0;
            if (AbsoluteYounger)
            {
                // Counting rows rather than subtracting week numbers keeps the result right across
                // a year change, e.g. 201452 to 201502 gives 2, not 50.
                Week = Calendar.Where(x => x.Week <= OlderWeek && x.Week >= YoungerWeek).Count() - 1;
                //Substract x weeks of the current if younger is absolute
            }
            else
            {
                int Pos = Calendar.IndexOf(Calendar.Where(item => item.Week == OlderWeek).First());
                Week = Calendar[Pos + YoungerWeek].Week;
                //Adds x following weeks from the current in the calendar
            }

            return (Week);
        }
        internal void SettingToWeeks()
        {
            List<FlowerPropagationSettings> GSettings = Settings;
            for (int i = 0; i < GSettings.Count; i++)
            {
                // Floor plus one always rounds up to a whole extra week: 0 days gives 1, 6 gives
                // 1, 7 gives 2, 14 gives 3. This overwrites the settings in place, so calling it
                // twice converts already-converted values again.
                GSettings[i].InventoryDays = Convert.ToInt32(Math.Floor(GSettings[i].InventoryDays / 7d)) + 1; //parse inventory days to weeks
                GSettings[i].MaxInventoryDays = Convert.ToInt32(Math.Floor(GSettings[i].MaxInventoryDays / 7d)) + 1; //parse max inventory days to weeks
            }
            Settings = GSettings;
            //Parse days to weeks with inventory settings
        }
        internal void InitialInventoryToWeeks()
        {
            List<FlowerItemTransactionExplicit> GInventoryBalance = InventoryBalance;
            for (int i = 0; i < GInventoryBalance.Count; i++)
            {
                // Ceiling gives 0 days as week 0, 1 to 7 days as week 1 and 8 days as week 2; it
                // changes the objects in the input list.
                GInventoryBalance[i].Age = Convert.ToInt32(Math.Ceiling(GInventoryBalance[i].Age / 7d)); //parse days to weeks
            }
            // Stock of different day ages can land in the same week, so rows are merged by week
            // age, variety, generation and facility with summed quantity. Other fields are not
            // copied to the merged rows.
            GInventoryBalance = GInventoryBalance.GroupBy(item => new { item.Age, item.FlowerVarietyId, item.GenerationId, item.FacilityId })
                .Select(k => new FlowerItemTransactionExplicit 
                { 
                    Age = k.Key.Age, 
                    FlowerVarietyId = k.Key.FlowerVarietyId, 
                    GenerationId = k.Key.GenerationId, 
                    FacilityId = k.Key.FacilityId, 
                    Quantity =k.Sum(x=>x.Quantity) 
                }).ToList();
            //Agreggate into a single from due parse
            
            InventoryBalance = GInventoryBalance;
        }
        /// <summary>
        /// Builds the demand from CurrentWeek to the end of Calendar per customer and variety.
        /// Known weeks keep their quantity, gaps up to each customer's last order week are zero,
        /// and later weeks copy the same week of the previous year, or zero when that is missing
        /// too.
        /// </summary>
        public List<FlowerItemTransactionExplicit> OrdersEstimation(List<FlowerItemTransactionExplicit> InitialOrders)
        {
            List<FlowerItemTransactionExplicit> RefinedOrders = new List<FlowerItemTransactionExplicit>();
            
            //Removes duplicates aggregating
            InitialOrders = InitialOrders.GroupBy(item => new { item.CustomerId, item.TransactionWeek, item.FlowerVarietyId }).Select(k => new FlowerItemTransactionExplicit { CustomerId = k.Key.CustomerId, TransactionWeek = k.Key.TransactionWeek, FlowerVarietyId = k.Key.FlowerVarietyId, Quantity = k.Sum(x => x.Quantity) }).ToList();

            //Creates a dictonary where orders are classified by tuple key, and quantity is the value of the dictionary
            Dictionary<Tuple<int, int, int>, double> dOrders = new Dictionary<Tuple<int, int, int>, double>();
            // The grouping above makes each key unique, so Add cannot collide here.
            for (int i = 0; i < InitialOrders.Count; i++)
            {
                dOrders.Add(new Tuple<int, int, int>(InitialOrders[i].CustomerId, InitialOrders[i].TransactionWeek, InitialOrders[i].FlowerVarietyId), InitialOrders[i].Quantity);
            }

            //Sided list of the calendar to write the order estimation
            List<int> Weeks = Calendar.Select(x => x.Week).ToList();
            //Locate the current week in the calendar list
            int CurrentWeekLocation = Weeks.FindIndex(x => x == CurrentWeek);

            //Unique list of customers in the InitialOrders list
            List<int> Customers = InitialOrders.Select(item => item.CustomerId).Distinct().ToList();
            //Locate the final order week for all the customers
            Dictionary<int, int> MaxWeekByCustomer = InitialOrders.GroupBy(item => item.CustomerId).Select(k => new {Key = k.Key ,MaxWeek = k.Max(x=>x.TransactionWeek)}).ToDictionary(x => x.Key, x => x.MaxWeek);

            //Unique list of varieties in the InitialOrders list
            List<int> Varieties = InitialOrders.Select(item => item.FlowerVarietyId).Distinct().ToList();
            //Up to the last order week of each customer, fills the missing customer and variety combinations with zero
            for (int i = 0; i < Customers.Count; i++)
            {
                // If a customer's last order week is outside Calendar this is -1 and no weeks are
                // zero-filled for that customer.
                int CustomerWeekLocation = Weeks.FindIndex(x => x == MaxWeekByCustomer[Customers[i]]);
                // Zero filling here blocks the previous-year copy below for these weeks, so only
                // weeks after the last real order are copied.
                for (int w = CurrentWeekLocation; w <= CustomerWeekLocation; w++)
                {
                    //Fills weeks without orders with zero
                    for (int v = 0; v < Varieties.Count; v++)
                    {
                        Tuple<int, int, int> CompositeKey = new Tuple<int, int, int>(Customers[i], Weeks[w], Varieties[v]);
                        {
                            if (!dOrders.ContainsKey(CompositeKey))
                            {
                                dOrders.Add(CompositeKey, 0);
                            }
                        }
                    }
                }
            }

            //After the final week of orders assumes that they are repeated from the previous year until the horizon is reached
            for (int c = 0; c < Customers.Count; c++)
            {
                for (int w = CurrentWeekLocation; w < Weeks.Count; w++)
                {
                    for (int v = 0; v < Varieties.Count; v++)
                    {
                        Tuple<int, int, int> CompositeKey1 = new Tuple<int, int, int>(Customers[c], Weeks[w], Varieties[v]);
                        // Customers 738 and 731 never get weeks past their last order filled, so
                        // they have no demand there.
                        if (!dOrders.ContainsKey(CompositeKey1) && (Customers[c]!=738 && Customers[c]!=731)) //We have to hard code those anomalies
                        {
                            //We search the previous week
                            int Year = Convert.ToInt32(Math.Floor(Weeks[w] / 100d));
                            int NewWeek = 0;
                            // Week 53 has no match in most years, so it copies week 52 of the
                            // previous year: 201553 reads 201452. Any other week reads the same
                            // week number a year back, e.g. 201512 reads 201412.
                            if (Weeks[w] - (Year * 100) == 53) //Including normal and bisiesto years
                            {
                                NewWeek = ((Year - 1) * 100) + ((Weeks[w] - (Year * 100)) - 1);
                            }
                            else
                            {
                                NewWeek = ((Year - 1) * 100) + (Weeks[w] - (Year * 100));
                            }
                            Tuple<int, int, int> CompositeKey2 = new Tuple<int, int, int>(Customers[c], NewWeek, Varieties[v]);
                            // The source week may itself have been filled earlier in this pass
                            // only if it lies inside the calendar range; older history comes from
                            // the original orders.
                            if (dOrders.ContainsKey(CompositeKey2))
                            {
                                //We asign that value to the current week
                                dOrders.Add(CompositeKey1, dOrders[CompositeKey2]);
                            }
                            else
                            {
                                dOrders.Add(CompositeKey1, 0);
                            }
                        }
                    }
                }
            }

            // The dictionary keys are already unique, so this grouping only turns entries back
            // into one row per customer, week and variety.
            RefinedOrders = dOrders.GroupBy(item => new { Week = item.Key.Item2, VarietyId = item.Key.Item3, CustomerId = item.Key.Item1 })
                .Select(k => new FlowerItemTransactionExplicit { TransactionWeek = k.Key.Week, FlowerVarietyId = k.Key.VarietyId, CustomerId = k.Key.CustomerId, Quantity = k.Sum(y => y.Value) })
                .ToList();
            //Returns to the original one week per row transaction list
            RefinedOrders = RefinedOrders.Where(x => x.TransactionWeek >= CurrentWeek).ToList();
            Orders = RefinedOrders;
            return (RefinedOrders); 
        }
        /// <summary>
        /// Returns one new empty transaction per input row; the values of the input are not copied.
        /// </summary>
        internal List<FlowerItemTransactionExplicit> DecodeTransactions(List<FlowerItemTransactionExplicit> List)
        {
            List<FlowerItemTransactionExplicit> Transactions = new List<FlowerItemTransactionExplicit>();
            for (int i = 0; i < List.Count; i++)
            {
                FlowerItemTransactionExplicit Transaction = new FlowerItemTransactionExplicit();
                Transactions.Add(Transaction);
            }
            return (Transactions);
        }
        //NEOS
        [XmlRpcUrl("http://www.neos-server.org:3332")]
        public interface INeos : IXmlRpcProxy
        {
            [XmlRpcMethod("submitJob")]
            Array submitJob(string xmlstr);

            [XmlRpcMethod("getJobStatus")]
            string getJobStatus(int job_number, string password);

            [XmlRpcMethod("getFinalResults")]
            byte[] getFinalResults(int job_number, string password);

            [XmlRpcMethod("killJob")]
            string killJob(int job_number, string password);
        }
    }
}

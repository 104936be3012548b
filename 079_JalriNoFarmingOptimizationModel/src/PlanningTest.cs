/*
 * Holds one set of planning inputs and fills each plan and prediction list with randomly generated
 * transactions. Callers pass the input lists to SetInputs, then call PlanningGeneration, which
 * runs one generator per output property. Each generator hands a row count to RandomList, which
 * draws ids only from PlantingBalance and Orders, so those two lists must be set and non-empty
 * before generation. Every run replaces the output lists with new objects rather than adding to
 * them.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace JalriNo.Farming.OptimizationModel
{
    public class PlanningTest
    {
        //Params
            //Capacity constraints
            public List<FlowerPropagationSettings> Configurations { get; set; }
            //Min and max constraints
            public List<FlowerItemTransactionExplicit> Productivities { get; set; }
            public List<FlowerItemTransactionExplicit> Missing { get; set; }
            //Demand
            public List<FlowerItemTransactionExplicit> Orders { get; set; }
            //Starting position
            public List<FlowerItemTransactionExplicit> InventoryBalance { get; set; }
            /// <summary>
            /// PlantingBalance supplies the generation and facility ids that RandomList picks from,
            /// while Orders supplies the customer and variety ids.
            /// </summary>
            public List<FlowerItemTransactionExplicit> PlantingBalance { get; set; }
        //Vars
            public List<FlowerItemTransactionExplicit> PlantingPlan { get; set; }
            public List<FlowerItemTransactionExplicit> HarvestPlan { get; set; }
            public List<FlowerItemTransactionExplicit> RestorePlan { get; set; }
        //Results
            //KPI
            public List<FlowerItemTransactionExplicit> HarvestPrediction { get; set; }
            public List<FlowerItemTransactionExplicit> InventoryPrediction { get; set; }
            public List<FlowerItemTransactionExplicit> AbsoluteDeliveryPrediction { get; set; }
            public List<FlowerItemTransactionExplicit> AbsoluteWastePrediction { get; set; }
            public List<FlowerItemTransactionExplicit> RelativeDeliveryPrediction { get; set; }
            public List<FlowerItemTransactionExplicit> RelativeWastePrediction { get; set; }
            public List<FlowerItemTransactionExplicit> EfficiencyPrediction { get; set; }
        //Methods
            public PlanningTest()
            {

            }
            /// <summary>
            /// Stores the caller's list references without copying them, so later changes to those
            /// lists show through these properties. A null here is accepted, but a null
            /// PlantingBalance or Orders makes RandomList throw later.
            /// </summary>
            public void SetInputs(
                //Params
                //Capacity constraints
                List<FlowerPropagationSettings> Configurations,
                //Min and max constraints
                List<FlowerItemTransactionExplicit> Productivities,
                List<FlowerItemTransactionExplicit> Missing,
                //Demand
                List<FlowerItemTransactionExplicit> Orders,
                //Starting position
                List<FlowerItemTransactionExplicit> InventoryBalance,
                List<FlowerItemTransactionExplicit> PlantingBalance
                )
            {
                //Params
                //Capacity constraints
                this.Configurations = Configurations;
                //Min and max constraints
                this.Productivities = Productivities;
                this.Missing = Missing;
                //Demand
                this.Orders = Orders;
                //Starting position
                this.InventoryBalance = InventoryBalance;
                this.PlantingBalance = PlantingBalance;
            }
            /// <summary>
            /// Assigns all ten output lists in one call, storing references just as SetInputs does.
            /// </summary>
            private void SetOutputs(
                //Vars
                List<FlowerItemTransactionExplicit> PlantingPlan,
                List<FlowerItemTransactionExplicit> HarvestPlan,
                List<FlowerItemTransactionExplicit> RestorePlan,
                //Results
                //KPI
                List<FlowerItemTransactionExplicit> HarvestPrediction,
                List<FlowerItemTransactionExplicit> InventoryPrediction,
                List<FlowerItemTransactionExplicit> AbsoluteDeliveryPrediction,
                List<FlowerItemTransactionExplicit> AbsoluteWastePrediction,
                List<FlowerItemTransactionExplicit> RelativeDeliveryPrediction,
                List<FlowerItemTransactionExplicit> RelativeWastePrediction,
                List<FlowerItemTransactionExplicit> EfficiencyPrediction)
            {
                //Vars
                this.PlantingPlan = PlantingPlan;
                this.HarvestPlan = HarvestPlan;
                this.RestorePlan=RestorePlan;
                //Results
                //KPI
                this.HarvestPrediction = HarvestPrediction;
                this.InventoryPrediction = InventoryPrediction;
                this.AbsoluteDeliveryPrediction = AbsoluteDeliveryPrediction;
                this.AbsoluteWastePrediction = AbsoluteWastePrediction;
                this.RelativeDeliveryPrediction = RelativeDeliveryPrediction;
                this.RelativeWastePrediction = RelativeWastePrediction;
                this.EfficiencyPrediction = EfficiencyPrediction;
            }

            /// <summary>
            /// The ten steps are independent of each other: each reads only PlantingBalance and
            /// Orders and writes only its own property, so reordering them changes nothing but
            /// which random values land where.
            /// </summary>
            public void PlanningGeneration()
            {
                PlantingPlanGeneration();
                HarvestPlanGeneration();
                RestorePlanGeneration();
                HarvestPredictionGeneration();
                InventoryPredictionGeneration();
                AbsoluteDeliveryPredictionGeneration();
                AbsoluteWastePredictionGeneration();
                RelativeDeliveryPredictionGeneration();
                RelativeWastePredictionGeneration();
                EfficiencyPredictionGeneration();
            }
            private void PlantingPlanGeneration()
            {
                // Thirty million rows are built in one in-memory list, far more than any other
                // output, so this step outweighs the rest in time and memory.
                PlantingPlan = RandomList(30000000);
            }
            private void HarvestPlanGeneration()
            {
                HarvestPlan = RandomList(3000);
            }
            private void RestorePlanGeneration()
            {
                // RestorePlan and each of the seven prediction lists get 100 rows, against 3000
                // for HarvestPlan.
                RestorePlan = RandomList(100);
            }
            private void HarvestPredictionGeneration()
            {
                HarvestPrediction = RandomList(100);
            }
            private void InventoryPredictionGeneration()
            {
                InventoryPrediction = RandomList(100);
            }
            private void AbsoluteDeliveryPredictionGeneration()
            {
                AbsoluteDeliveryPrediction = RandomList(100);
            }
            private void AbsoluteWastePredictionGeneration()
            {
                AbsoluteWastePrediction = RandomList(100);
            }
            private void RelativeDeliveryPredictionGeneration()
            {
                RelativeDeliveryPrediction = RandomList(100);
            }
            private void RelativeWastePredictionGeneration()
            {
                RelativeWastePrediction = RandomList(100);
            }
            private void EfficiencyPredictionGeneration()
            {
                EfficiencyPrediction = RandomList(100);
            }
            internal List<FlowerItemTransactionExplicit> RandomList(int Length)
            {
                // Each call creates its own Random, so every output list draws from a separate
                // generator.
                Random random = new Random();
                List<FlowerItemTransactionExplicit> Plan = new List<FlowerItemTransactionExplicit>();
                // The id pools are the distinct values found in the inputs. If a pool is empty,
                // random.Next(0, 0) returns 0 and indexing that empty list throws
                // ArgumentOutOfRangeException, so every pool needs at least one entry.
                List<int> GenerationIds = PlantingBalance.Select(x=>x.GenerationId).Distinct().ToList();
                List<int> FacilityIds = PlantingBalance.Select(x => x.FacilityId).Distinct().ToList();
                List<int> CustomersIds = Orders.Select(x=>x.CustomerId).Distinct().ToList();
                List<int> FlowerVarietyIds = Orders.Select(x=>x.FlowerVarietyId).Distinct().ToList();
                for (int i = 0; i < Length; i++)
                {
                    FlowerItemTransactionExplicit trans = new FlowerItemTransactionExplicit();
                    // Random.Next excludes its upper bound, so Age and Cycle fall in 10 to 19,
                    // Quantity in 10000 to 1999999 and TransactionWeek in 201401 to 201451.
                    trans.Age = random.Next(10,20);
                    // Each id is picked uniformly from its pool; with a pool of three customers,
                    // random.Next(0, 3) yields index 0, 1 or 2.
                    trans.CustomerId = CustomersIds[random.Next(0,CustomersIds.Count)];
                    trans.Cycle = random.Next(10, 20);
                    trans.FacilityId = FacilityIds[random.Next(0,FacilityIds.Count)];
                    trans.FlowerVarietyId = FlowerVarietyIds[random.Next(0,FlowerVarietyIds.Count)];
                    trans.GenerationId = GenerationIds[random.Next(0,GenerationIds.Count)];
                    // Every generated row gets LandAreaId -1 and the time of generation as
                    // TransactionDate, independent of the random TransactionWeek.
                    trans.LandAreaId = -1;
                    trans.Quantity = random.Next(10000, 2000000);
                    trans.TransactionDate = DateTime.Now;
                    trans.TransactionWeek = random.Next(201401, 201452);
                    Plan.Add(trans);
                }
                return (Plan);
            }
    }
}

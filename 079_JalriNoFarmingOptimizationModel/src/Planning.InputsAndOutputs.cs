/*
 * Stores the model's input lists through a public setter and its result lists through a private
 * one, both as fields of the partial Planning class.
 */
using System.Collections.Generic;

namespace JalriNo.Farming.OptimizationModel
{
    public partial class Planning
    {
        /// <summary>
        /// Keeps the caller's seven list references as given, with no copying, null check or
        /// validation, so later changes the caller makes to these lists show through the fields.
        /// </summary>
        public void SetInputs(List<FlowerPropagationSettings> Settings, List<FlowerItemTransactionExplicit> Productivities, List<FlowerItemTransactionExplicit> Missing,
            List<FlowerItemTransactionExplicit> Orders, List<FlowerItemTransactionExplicit> InventoryBalance, List<FlowerItemTransactionExplicit> PlantingBalance,
            List<FlowerItemTransactionExplicit> Laboratory)
        {
            // The parameters share the field names, so this. is required; without it each line
            // would assign a parameter to itself and leave the field unchanged.
            this.Settings = Settings;
            this.Productivities = Productivities;
            this.Missing = Missing;
            this.Orders = Orders;
            this.InventoryBalance = InventoryBalance;
            this.PlantingBalance = PlantingBalance;
            this.Laboratory = Laboratory;
        }
        /// <summary>
        /// Only code inside Planning can record the ten result lists; like SetInputs, it stores
        /// references and checks nothing.
        /// </summary>
        private void SetOutputs(List<FlowerItemTransactionExplicit> PlantingPlan, List<FlowerItemTransactionExplicit> HarvestPlan, List<FlowerItemTransactionExplicit> RestorePlan,
            List<FlowerItemTransactionExplicit> HarvestPrediction, List<FlowerItemTransactionExplicit> InventoryPrediction, List<FlowerItemTransactionExplicit> AbsoluteDeliveryPrediction,
            List<FlowerItemTransactionExplicit> AbsoluteWastePrediction, List<FlowerItemTransactionExplicit> RelativeDeliveryPrediction, List<FlowerItemTransactionExplicit> RelativeWastePrediction, 
            List<FlowerItemTransactionExplicit> EfficiencyPrediction)
        {
            this.PlantingPlan = PlantingPlan;
            this.HarvestPlan = HarvestPlan;
			this.RestorePlan = RestorePlan;
			this.HarvestPrediction = HarvestPrediction;
            this.InventoryPrediction = InventoryPrediction;
            this.AbsoluteDeliveryPrediction = AbsoluteDeliveryPrediction;
            this.AbsoluteWastePrediction = AbsoluteWastePrediction;
            this.RelativeDeliveryPrediction = RelativeDeliveryPrediction;
            this.RelativeWastePrediction = RelativeWastePrediction;
            this.EfficiencyPrediction = EfficiencyPrediction;
        }
    }
}

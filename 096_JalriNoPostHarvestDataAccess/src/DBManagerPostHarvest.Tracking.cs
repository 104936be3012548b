// The tracking helpers that DBManagerPostHarvest.SaveProductionUnitTrackingHandwork (.10) calls on its command:
// the same steps as in 055's PostHarvestDataAccess (JalriNo.PostHarvest.SLDataAccess), which this class mirrors.
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;

namespace JalriNo.PostHarvest.DataAccess
{
    public partial class DBManagerPostHarvest
    {
        private int SaveProductionUnitTrackingHandwork(
                                                                            IDbCommand command,
                                                                            int? ProductionUnitTrackingId,
                                                                            int? orderLineId,
                                                                            int? recipeId,
                                                                            int? orderLineProductId,
                                                                            int? totalBunches,
                                                                            int? useReasonId,
                                                                            string SerialNumber,
                                                                            string Composition,
                                                                            string hardgoods,
                                                                            int? ProductionPlanningOrderLineId,
                                                                            int? PrimaryFlowerTypeId,
                                                                            int? PrimaryFlowerColorId,
                                                                            int? PrimaryStemsPerBunch,
                                                                            int? ClassificationPrimaryGradeId,
                                                                            int? PrimaryGradeId, int MadeByEmployee, int MadeByEmployeeRoleCode, DateTime DateProduction)
        {

            //Reset PrimaryColorId
            if (PrimaryFlowerColorId == -1)
            {
                PrimaryFlowerColorId = null;
            }

            command.CommandType = CommandType.StoredProcedure;
            command.Parameters.Clear();

            SqlParameter sqlParameterProductionUnitTrackingId = new SqlParameter("@ProductionUnitTrackingId", SqlDbType.Int);
            sqlParameterProductionUnitTrackingId.Value = ProductionUnitTrackingId;
            sqlParameterProductionUnitTrackingId.Direction = ParameterDirection.InputOutput;
            command.Parameters.Add(sqlParameterProductionUnitTrackingId);

            SqlParameter returnVal = new SqlParameter("@return_value", SqlDbType.Int);
            returnVal.Direction = ParameterDirection.ReturnValue;
            command.Parameters.Add(returnVal);

            SqlParameter sqlParameterOrderLineId = new SqlParameter("@OrderLineId", SqlDbType.Int);
            sqlParameterOrderLineId.Direction = ParameterDirection.Input;
            if (orderLineId == null)
            {
                sqlParameterOrderLineId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterOrderLineId.Value = orderLineId;
            }
            command.Parameters.Add(sqlParameterOrderLineId);

            SqlParameter sqlParameterRecipeId = new SqlParameter("@RecipeId", SqlDbType.Int);
            sqlParameterRecipeId.Direction = ParameterDirection.Input;
            if (recipeId == null)
            {
                sqlParameterRecipeId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterRecipeId.Value = recipeId;
            }
            command.Parameters.Add(sqlParameterRecipeId);


            SqlParameter sqlParameterOrderLineProductId = new SqlParameter("@OrderLineProductId", SqlDbType.Int);
            sqlParameterOrderLineProductId.Direction = ParameterDirection.Input;
            if (orderLineProductId == null)
            {
                sqlParameterOrderLineProductId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterOrderLineProductId.Value = orderLineProductId;
            }
            command.Parameters.Add(sqlParameterOrderLineProductId);

            command.Parameters.Add(new SqlParameter("@Units", totalBunches));
            command.Parameters.Add(new SqlParameter("@UsedReasonId", useReasonId));


            SqlParameter sqlParameterSerialNumberId = new SqlParameter("@SerialNumber", SqlDbType.NVarChar);
            sqlParameterSerialNumberId.Direction = ParameterDirection.Input;
            if (SerialNumber == null)
            {
                sqlParameterSerialNumberId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterSerialNumberId.Value = SerialNumber;
            }
            command.Parameters.Add(sqlParameterSerialNumberId);


            SqlParameter sqlParameterSecondaryFlowersCompositionDefined = new SqlParameter("@SecondaryFlowersCompositionDefined", SqlDbType.Bit);
            if (!(string.IsNullOrEmpty(Composition)))
            {
                sqlParameterSecondaryFlowersCompositionDefined.Value = true;
            }
            else
            {
                sqlParameterSecondaryFlowersCompositionDefined.Value = false;
            }
            command.Parameters.Add(sqlParameterSecondaryFlowersCompositionDefined);

            SqlParameter sqlParameterHardgoodCompositionDefined = new SqlParameter("@HardgoodsCompositionDefined", SqlDbType.Bit);
            if (!(string.IsNullOrEmpty(hardgoods)))
            {
                sqlParameterHardgoodCompositionDefined.Value = true;
            }
            else
            {
                sqlParameterHardgoodCompositionDefined.Value = false;
            }
            command.Parameters.Add(sqlParameterHardgoodCompositionDefined);


            SqlParameter sqlParameterProductionPlanningOrderLineId = new SqlParameter("@ProductionPlanningOrderLineId", SqlDbType.Int);
            sqlParameterProductionPlanningOrderLineId.Direction = ParameterDirection.Input;
            if (ProductionPlanningOrderLineId == null)
            {
                sqlParameterProductionPlanningOrderLineId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterProductionPlanningOrderLineId.Value = ProductionPlanningOrderLineId;
            }
            command.Parameters.Add(sqlParameterProductionPlanningOrderLineId);

            SqlParameter sqlParameterPrimaryFlowerTypeId = new SqlParameter("@PrimaryFlowerTypeId", SqlDbType.Int);
            sqlParameterPrimaryFlowerTypeId.Direction = ParameterDirection.Input;
            if (PrimaryFlowerTypeId == null)
            {
                sqlParameterPrimaryFlowerTypeId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterPrimaryFlowerTypeId.Value = PrimaryFlowerTypeId;
            }
            command.Parameters.Add(sqlParameterPrimaryFlowerTypeId);

            SqlParameter sqlParameterPrimaryColorId = new SqlParameter("@PrimaryFlowerColorId", SqlDbType.Int);
            sqlParameterPrimaryColorId.Direction = ParameterDirection.Input;
            if (PrimaryFlowerColorId == null)
            {
                sqlParameterPrimaryColorId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterPrimaryColorId.Value = PrimaryFlowerColorId;
            }
            command.Parameters.Add(sqlParameterPrimaryColorId);

            SqlParameter sqlParameterPrimaryStemsPerBunch = new SqlParameter("@PrimaryStemsPerBunch", SqlDbType.Int);
            sqlParameterPrimaryStemsPerBunch.Direction = ParameterDirection.Input;
            if (PrimaryStemsPerBunch == null)
            {
                sqlParameterPrimaryStemsPerBunch.Value = DBNull.Value;
            }
            else
            {
                sqlParameterPrimaryStemsPerBunch.Value = PrimaryStemsPerBunch;
            }
            command.Parameters.Add(sqlParameterPrimaryStemsPerBunch);

            SqlParameter sqlClassificationPrimaryGradeId = new SqlParameter("@ClassificationPrimaryFlowerGradeId ", SqlDbType.Int);
            sqlClassificationPrimaryGradeId.Direction = ParameterDirection.Input;
            if (ClassificationPrimaryGradeId == null)
            {
                sqlClassificationPrimaryGradeId.Value = DBNull.Value;
            }
            else
            {
                sqlClassificationPrimaryGradeId.Value = ClassificationPrimaryGradeId;
            }
            command.Parameters.Add(sqlClassificationPrimaryGradeId);

            SqlParameter sqlPrimaryGradeId = new SqlParameter("@PrimaryFlowerGradeId ", SqlDbType.Int);
            sqlPrimaryGradeId.Direction = ParameterDirection.Input;
            if (PrimaryGradeId == null)
            {
                sqlPrimaryGradeId.Value = DBNull.Value;
            }
            else
            {
                sqlPrimaryGradeId.Value = PrimaryGradeId;
            }
            command.Parameters.Add(sqlPrimaryGradeId);

            SqlParameter sqlMadeByEmployee = new SqlParameter("@MadeByEmployeeId ", SqlDbType.Int);
            sqlMadeByEmployee.Direction = ParameterDirection.Input;
            sqlMadeByEmployee.Value = MadeByEmployee;
            command.Parameters.Add(sqlMadeByEmployee);


            SqlParameter sqlMadeByEmployeeRoleCode = new SqlParameter("@MadeByEmployeeRoleCode ", SqlDbType.Int);
            sqlMadeByEmployeeRoleCode.Direction = ParameterDirection.Input;
            sqlMadeByEmployeeRoleCode.Value = MadeByEmployeeRoleCode;
            command.Parameters.Add(sqlMadeByEmployeeRoleCode);

            SqlParameter sqlDateProduction = new SqlParameter("@DateProduction ", SqlDbType.DateTime);
            sqlDateProduction.Direction = ParameterDirection.Input;
            sqlDateProduction.Value = DateProduction.ToString();
            command.Parameters.Add(sqlDateProduction);


            command.CommandText = "SaveProductionUnitTrackingHandwork";
            command.ExecuteNonQuery();

            int ProductionUnitTrackingIdResult = int.Parse(returnVal.Value.ToString());
            return ProductionUnitTrackingIdResult;
        } //SaveProductionUnitTrackingHandwork(*)

        private void SaveProductionUnitsTrackingHardgoods(
                                                                                                IDbCommand command,
                                                                                                int? ProductionUnitTrackingHardgoodId,
                                                                                                int? ProductionUnitTrackingId,
                                                                                                string Hardgood)
        {
            string[] Hardgoods = Hardgood.Split(',');
            foreach (string HardgoodInfo in Hardgoods)
            {
                command.Parameters.Clear();

                command.CommandType = CommandType.StoredProcedure;

                SqlParameter sqlParameterProductionUnitTrackingHardgoodId = new SqlParameter("@ProductionUnitTrackingHardgoodId", SqlDbType.Int);
                sqlParameterProductionUnitTrackingHardgoodId.Value = ProductionUnitTrackingHardgoodId;
                sqlParameterProductionUnitTrackingHardgoodId.Direction = ParameterDirection.InputOutput;
                command.Parameters.Add(sqlParameterProductionUnitTrackingHardgoodId);

                SqlParameter returnVal = new SqlParameter("@return_value", SqlDbType.Int);
                returnVal.Direction = ParameterDirection.ReturnValue;
                command.Parameters.Add(returnVal);

                string[] HardgoodInfoArray = HardgoodInfo.Split('_');
                if (HardgoodInfoArray.Count() > 2)
                {
                    command.Parameters.Add(new SqlParameter("@ProductionUnitTrackingId", ProductionUnitTrackingId));
                    command.Parameters.Add(new SqlParameter("@HardgoodType", HardgoodInfoArray[0].ToString()));
                    command.Parameters.Add(new SqlParameter("@HardgoodId ", HardgoodInfoArray[1].ToString()));
                    command.Parameters.Add(new SqlParameter("@QuantityPerBunch", HardgoodInfoArray[2].ToString()));

                    command.CommandText = "SaveProductionUnitsTrackingHardgoods";

                    command.ExecuteNonQuery();

                }
            }
        }

        private void SaveProductionUnitsTrackingFlowers(
                                                                                       IDbCommand command,
                                                                                       int id,
                                                                                       int? flowerTypeId,
                                                                                       int? flowerGradeId,
                                                                                       int? flowerColorId,
                                                                                       int? flowerVarietyId,
                                                                                       int? stemsPerBunch,
                                                                                       DateTime dateTimeCreated,
                                                                                       string Composition,
                                                                                       string hardgoodsSleeves,
                                                                                       string hardgoodsNonSleeves,
                                                                                       string manufacturing, int? ClassificationFlowerGradeId)
        {
            command.CommandType = CommandType.Text;

            // Create the script:
            command.CommandText = ""
                                                + " INSERT INTO [dbo].[tblProductionUnitsTrackingFlowers] "
                                                + " ("
                                                + "  [ProductionUnitTrackingId], [FlowerTypeId], [FlowerGradeId], [FlowerColorId], [FlowerVarietyId], [StemsPerBunch], [IsPrimary], [DateCreated], [Composition], [hardgoodsSleeves], [hardgoodsNonSleeves], [manufacturing], [ClassificationFlowerGradeId]" + " )"
                                                + " VALUES" + " ("
                                                + ValueToSqlCommandText(id) + ","
                                                + ValueToSqlCommandText(flowerTypeId) + ","
                                                + ValueToSqlCommandText(flowerGradeId) + ","
                                                + ValueToSqlCommandText(flowerColorId) + ","
                                                + ValueToSqlCommandText(flowerVarietyId) + ","
                                                + ValueToSqlCommandText(stemsPerBunch) + ","
                                                + ValueToSqlCommandText(true) + "," + ValueToSqlCommandText(dateTimeCreated) + ","
                                                + ValueToSqlCommandText(Composition) + ","
                                                + ValueToSqlCommandText(hardgoodsSleeves) + ","
                                                + ValueToSqlCommandText(hardgoodsNonSleeves) + ","
                                                + ValueToSqlCommandText(manufacturing) + "," + ValueToSqlCommandText(ClassificationFlowerGradeId) 
                                                + ")";



            command.ExecuteNonQuery();

        }

        private void UpdatetblOrderLinesProducts(IDbCommand command,
                                                                int? QuantityProduced,
                                                                int? totalBunches, int? orderLineProductId)
        {
            command.CommandType = CommandType.Text;
            command.CommandText = "" +
                                            " UPDATE [dbo].[tblOrderLinesProducts] " +
                                            "  set QuantityProduced = " + ValueToSqlCommandText(QuantityProduced + totalBunches) +
                                            " Where OrderLineProductId = " + ValueToSqlCommandText(orderLineProductId);
            command.ExecuteNonQuery();
        }
    }
}

/*
 * Stores and loads farming data for one entity type on SQL Server. This covers land and planting
 * areas with their properties and selected values, planting samples and batches, flower properties
 * and disease monitoring. The constructor resolves the connection string and creates currentType,
 * whose runtime type lets Get, GetAll and the planting area save pick a handler. Save methods run
 * in a caller's Database and transaction and cascade to children. Before each child is saved, they
 * write the parent's key into it, new from an insert or parsed from the parent's Id. Many readers
 * return List<TEntity> through an `as` cast.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;
using System.Configuration;
using System.Data.Common;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary;
using JalriNo.Domain.Farming.Entities;
using System.Linq.Expressions;

namespace JalriNo.Infra.Data.Farming
{
    public partial class FarmingRepository<TEntity> : JalriNo.Domain.Farming.IFarmingRepository<TEntity> where TEntity : class
    {
        /// <summary>
        /// Name of the configured connection string; SaveDiseaseMonitoringRecord and
        /// SaveMonitoringCommentary look the entry up again by this name.
        /// </summary>
        protected string connectionStringName;
        /// <summary>
        /// Connection string resolved once in the constructor. It is used wherever a method creates
        /// its own Database or SqlConnection.
        /// </summary>
        protected string stringConnection;
        /// <summary>
        /// A TEntity instance kept only for its runtime type. Dispatching methods test it with
        /// checks such as `currentType is LandArea` without needing a value from the caller.
        /// </summary>
        protected TEntity currentType;

        /// <summary>
        /// ConfigurationManager returns null for an unknown name, so a missing connection string
        /// entry fails here with NullReferenceException. Activator.CreateInstance&lt;TEntity&gt;
        /// needs a public parameterless constructor. Because the class has no new() constraint, a
        /// type without one compiles but throws MissingMethodException at this point.
        /// </summary>
        public FarmingRepository(string ConnectionStringName)
        {
            connectionStringName = ConnectionStringName;
            stringConnection = ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString;
            currentType = System.Activator.CreateInstance<TEntity>();
        }

        /// <summary>
        /// Dispatches on the runtime type of item, not on currentType, and runs the matching saver
        /// inside the caller's Database and transaction. Only land areas, planting areas and
        /// planting batches report a key. The other savers return nothing, so result stays 0 for
        /// them. It also stays 0 for a type with no branch, which is skipped without any write.
        /// </summary>
        public int Save(TEntity item, Database db, DbTransaction transaction)
        {
            int result = 0;
            if (item is JalriNo.Domain.Farming.Entities.LandArea)
            {
                result = SaveLandArea(item, db, transaction);
            }
            else if (item is JalriNo.Domain.Farming.Entities.PlantingArea)
            {
                // SavePlantingArea also checks currentType, so a planting area passed to a
                // repository of another entity type throws NotImplementedException.
                result = SavePlantingArea(item, db, transaction);
            }
            else if (item is JalriNo.Domain.Farming.Entities.PlantingBatch)
            {
                result = SavePlantingBatchs(item, db, transaction);
            }
            else if (item is JalriNo.Domain.Farming.Entities.PlantingAreaSample)
            {
                SavePlantingAreasSamples(item, db, transaction);
            }
            else if (item is JalriNo.Domain.Farming.Entities.DiseaseMonitoringSite)
            {
                SaveDiseaseMonitoringSite(item, db, transaction);
            }
            else if (item is JalriNo.Domain.Farming.Entities.DiseaseMonitoringType)
            {
                SaveDiseaseMonitoringType(item, db, transaction);
            }
            else if (item is JalriNo.Domain.Farming.Entities.DiseaseMonitoring)
            {
                SaveDiseaseMonitoring(item, db, transaction);
            }
            return result;
        }

        /// <summary>
        /// Forwards to SaveFlowerProperties in the caller's transaction. item is cast with `as`, so
        /// anything other than FlowerProperties reaches that method as null.
        /// </summary>
        public void SaveFlowerProperty(TEntity item, Database db, DbTransaction transaction)
        {
            SaveFlowerProperties(item, db, transaction);
        }

        /// <summary>
        /// Forwards to RemovePilotBeds, which parses both ids as integers before anything runs.
        /// </summary>
        public void RemovePilot(string PlantingAreaId, string PlantingSampleId, Database db, DbTransaction transaction)
        {
            RemovePilotBeds(PlantingAreaId, PlantingSampleId, db, transaction);
        }

        /// <summary>
        /// Reads by an id whose meaning depends on currentType. It is a land area id for land areas
        /// and a planting area id for samples. For monitoring types it is a Direct flag, and for
        /// monitorings a monitoring type id. For records it is a land area id, and for flower
        /// diseases a flower type id. The tests are separate ifs, but the types are distinct, so at
        /// most one runs, and any other type returns an empty list. The sample branch opens its own
        /// Database instead of using db.
        /// </summary>
        public List<TEntity> Get(string id, Database db = null)
        {
            List<TEntity> result = new List<TEntity>();
            if (currentType is JalriNo.Domain.Farming.Entities.LandArea)
            {
                // int.Parse throws FormatException for non-numeric text and ArgumentNullException
                // for null. The Convert.ToInt32 calls below instead turn a null id into 0.
                result = GetLandAreasById(int.Parse(id), db);
            }
            if (currentType is JalriNo.Domain.Farming.Entities.PlantingAreaSample)
            {
                result = GetPlantingAreasSamples(int.Parse(id));
            }
            if (currentType is JalriNo.Domain.Farming.Entities.DiseaseMonitoringType)
            {
                // The id is passed as IsDirect: "0" loads the non-direct monitoring types, and any
                // other number, such as "1", loads the direct ones.
                result = GetDiseaseMonitoringType(Convert.ToInt32(id), db);
            }
            if (currentType is JalriNo.Domain.Farming.Entities.DiseaseMonitoring)
            {
                result = GetDiseaseMonitoring(Convert.ToInt32(id), db);
            }
            if (currentType is JalriNo.Domain.Farming.Entities.DiseaseMonitoringRecord)
            {
                // Record and flower disease ids go through as strings. For flower diseases a null
                // id loads every row.
                result = GetDiseaseMonitoringRecords(id, db);
            }
            if (currentType is JalriNo.Domain.Farming.Entities.FlowerTypesDisease)
            {
                result = GetFlowerTypesDiseases(id, db);
            }
            return result;
        }

        /// <summary>
        /// Lists every monitoring site or every disease, depending on currentType. Other entity
        /// types get an empty list; db is optional and is replaced by a new Database when null.
        /// </summary>
        public List<TEntity> GetAll(Database db = null)
        {
            List<TEntity> result = new List<TEntity>();
            if (currentType is JalriNo.Domain.Farming.Entities.DiseaseMonitoringSite)
            {
                result = GetAllSites(db);
            }
            if (currentType is JalriNo.Domain.Farming.Entities.Disease)
            {
                result = GetAllDiseases(db);
            }
            return result;
        }

        /// <summary>
        /// Inserts or updates one land area and then saves its properties in the same transaction.
        /// For an insert, SaveLandAreas returns the new key through ExecuteScalar. For an update,
        /// the key is the parsed Id. That key is written into each property's LandAreaId before the
        /// property is saved, so new properties attach to a land area created a moment earlier in
        /// the same transaction.
        /// </summary>
        protected int SaveLandArea(TEntity item, Microsoft.Practices.EnterpriseLibrary.Data.Database objDB, DbTransaction transaction)
        {
            JalriNo.Domain.Farming.Entities.LandArea entity = item as JalriNo.Domain.Farming.Entities.LandArea;
            int landAreaId = 0;

            // "-1" is the insert marker. Any other Id must parse as an integer, because the update
            // path calls Int32.Parse on it. LandId is parsed on both paths.
            if (entity.Id == "-1")
            {
                //Inserta en las tablas.
                using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SaveLandAreas"))
                {
                    //insert al principal
                    objDB.AddInParameter(CommandInsert, "LandId", DbType.Int32, Int32.Parse(entity.LandId));
                    objDB.AddInParameter(CommandInsert, "Code", DbType.String, entity.Code);
                    objDB.AddInParameter(CommandInsert, "FullCode", DbType.String, entity.FullCode);
                    objDB.AddInParameter(CommandInsert, "Name", DbType.String, entity.Name);
                    objDB.AddInParameter(CommandInsert, "FullName", DbType.String, entity.FullName);
                    objDB.AddInParameter(CommandInsert, "Area", DbType.Decimal, entity.Area);
                    // Empty optional values are sent as DBNull.Value so the parameter reaches the
                    // procedure as SQL NULL: BuildingDate, ModificationUser,
                    // ModificationUtcDateTime, _ParentId, _Deleted, GlobalId and
                    // GlobalModificationUtcDate.
                    objDB.AddInParameter(CommandInsert, "BuildingDate", DbType.Date, !entity.BuildingDate.HasValue ? DBNull.Value : (object)entity.BuildingDate);
                    objDB.AddInParameter(CommandInsert, "CreationUser", DbType.String, entity.CreationUser);
                    objDB.AddInParameter(CommandInsert, "CreationUtcDateTime", DbType.DateTime, entity.CreationUtcDateTime);
                    objDB.AddInParameter(CommandInsert, "ModificationUser", DbType.String, entity.ModificationUser == null ? DBNull.Value : (object)entity.ModificationUser);
                    objDB.AddInParameter(CommandInsert, "ModificationUtcDateTime", DbType.DateTime, !entity.ModificationUtcDateTime.HasValue ? DBNull.Value : (object)entity.ModificationUtcDateTime);
                    objDB.AddInParameter(CommandInsert, "Status", DbType.Int32, entity.Status);
                    objDB.AddInParameter(CommandInsert, "_ParentId", DbType.Int32, entity.ParentId == null ? DBNull.Value : (object)entity.ParentId);
                    objDB.AddInParameter(CommandInsert, "_Children", DbType.Int32, entity.Children);
                    objDB.AddInParameter(CommandInsert, "_Level", DbType.Int32, entity.Level);
                    objDB.AddInParameter(CommandInsert, "_BuiltIn", DbType.Byte, entity.BuiltIn);
                    objDB.AddInParameter(CommandInsert, "_Deleted", DbType.DateTime, !entity.Deleted.HasValue ? DBNull.Value : (object)entity.Deleted);
                    objDB.AddInParameter(CommandInsert, "GlobalId", DbType.Guid, !entity.GlobalId.HasValue ? DBNull.Value : (object)entity.GlobalId);
                    objDB.AddInParameter(CommandInsert, "GlobalModificationUtcDate", DbType.DateTime, !entity.GlobalModificationUtcDate.HasValue ? DBNull.Value : (object)entity.GlobalModificationUtcDate);
                    // Convert.ToInt32 turns the procedure's scalar into the new land area key.
                    landAreaId = Convert.ToInt32(objDB.ExecuteScalar(CommandInsert, transaction));

                }
            }
            else
            {
                // The update sends LandAreaId plus the same columns as the insert. Id is read
                // through the base Entity type here, as in the other savers.
                using (DbCommand CommandUpdate = objDB.GetStoredProcCommand("UpdateLandAreas"))
                {
                    objDB.AddInParameter(CommandUpdate, "LandAreaId", DbType.Int32, Int32.Parse(((Domain.Core.Entities.Entity)entity).Id));
                    objDB.AddInParameter(CommandUpdate, "LandId", DbType.Int32, Int32.Parse(entity.LandId));
                    objDB.AddInParameter(CommandUpdate, "Code", DbType.String, entity.Code);
                    objDB.AddInParameter(CommandUpdate, "FullCode", DbType.String, entity.FullCode);
                    objDB.AddInParameter(CommandUpdate, "Name", DbType.String, entity.Name);
                    objDB.AddInParameter(CommandUpdate, "FullName", DbType.String, entity.FullName);
                    objDB.AddInParameter(CommandUpdate, "Area", DbType.Decimal, entity.Area);
                    objDB.AddInParameter(CommandUpdate, "BuildingDate", DbType.Date, !entity.BuildingDate.HasValue ? DBNull.Value : (object)entity.BuildingDate);
                    objDB.AddInParameter(CommandUpdate, "CreationUser", DbType.String, entity.CreationUser);
                    objDB.AddInParameter(CommandUpdate, "CreationUtcDateTime", DbType.DateTime, entity.CreationUtcDateTime);
                    objDB.AddInParameter(CommandUpdate, "ModificationUser", DbType.String, entity.ModificationUser == null ? DBNull.Value : (object)entity.ModificationUser);
                    objDB.AddInParameter(CommandUpdate, "ModificationUtcDateTime", DbType.DateTime, !entity.ModificationUtcDateTime.HasValue ? DBNull.Value : (object)entity.ModificationUtcDateTime);
                    objDB.AddInParameter(CommandUpdate, "Status", DbType.Int32, entity.Status);
                    objDB.AddInParameter(CommandUpdate, "_ParentId", DbType.Int32, entity.ParentId == null ? DBNull.Value : (object)entity.ParentId);
                    objDB.AddInParameter(CommandUpdate, "_Children", DbType.Int32, entity.Children);
                    objDB.AddInParameter(CommandUpdate, "_Level", DbType.Int32, entity.Level);
                    objDB.AddInParameter(CommandUpdate, "_BuiltIn", DbType.Byte, entity.BuiltIn);
                    objDB.AddInParameter(CommandUpdate, "_Deleted", DbType.DateTime, !entity.Deleted.HasValue ? DBNull.Value : (object)entity.Deleted);
                    objDB.AddInParameter(CommandUpdate, "GlobalId", DbType.Guid, !entity.GlobalId.HasValue ? DBNull.Value : (object)entity.GlobalId);
                    objDB.AddInParameter(CommandUpdate, "GlobalModificationUtcDate", DbType.DateTime, !entity.GlobalModificationUtcDate.HasValue ? DBNull.Value : (object)entity.GlobalModificationUtcDate);
                    objDB.ExecuteNonQuery(CommandUpdate, transaction);
                    // On the update path the key is the entity's own Id, parsed again.
                    landAreaId = Int32.Parse(((Domain.Core.Entities.Entity)entity).Id);

                }
            }

            //Insert las propiedades de las areas de cosecha
            if (entity.LandAreasProperties != null)
            {
                // When the property list is null, no property is saved. Otherwise each property
                // gets the land area key before it is saved, whether that key was just generated
                // or already existed.
                foreach (JalriNo.Domain.Farming.Entities.LandAreaProperty propertyEntity in entity.LandAreasProperties)
                {
                    propertyEntity.LandAreaId = landAreaId.ToString();
                    saveLandAreaProperties(propertyEntity, objDB, transaction);
                }
            }

            return landAreaId;
        }

        /// <summary>
        /// Inserts, updates or deletes one land area property and then saves its selected values
        /// under the property's key. propertyId holds a GlobalId in string form. A separate query
        /// resolves it to the numeric SysPropertyId on its own connection, outside the caller's
        /// transaction. A deleted property returns 0, and its values are dropped instead of saved.
        /// </summary>
        protected int saveLandAreaProperties(LandAreaProperty property, Database objDB, DbTransaction transation)
        {
            int propertyId = 0;
            string sysPropertyId = "";

            if (((Domain.Core.Entities.Entity)property).Id == "-1")
            {
                // A new property uses the lookup that throws an exception naming the GlobalId when
                // that GlobalId is not defined.
                sysPropertyId = GetLandPropertyFromGlobalId(property.propertyId);
                using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SaveLandAreaProperties"))
                {
                    objDB.AddInParameter(CommandInsert, "LandAreaId", DbType.Int32, Int32.Parse(property.LandAreaId));
                    objDB.AddInParameter(CommandInsert, "SysPropertyId", DbType.Int32, Int32.Parse(sysPropertyId));
                    objDB.AddInParameter(CommandInsert, "Sequence", DbType.Int32, property.Sequence);
                    objDB.AddInParameter(CommandInsert, "linkedTo", DbType.String, property.linkedTo);
                    propertyId = Convert.ToInt32(objDB.ExecuteScalar(CommandInsert, transation));
                }
            }
            else
            {
                // An existing property uses GetPropertyFromGlobalId, which fails on Rows[0] when
                // the GlobalId is unknown. The lookup runs before the Deleted test, so even a
                // delete needs a resolvable GlobalId.
                sysPropertyId = GetPropertyFromGlobalId(property.propertyId);

                if (property.Deleted)
                {
                    using (DbCommand CommandDelete = objDB.GetStoredProcCommand("DeletedLandAreaProperties"))
                    {
                        objDB.AddInParameter(CommandDelete, "LandAreaPropertyId", DbType.Int32, Int32.Parse(((Domain.Core.Entities.Entity)property).Id));
                        objDB.ExecuteNonQuery(CommandDelete, transation);
                    }
                    // Clearing the values stops the loop below from writing values for a property
                    // that was just deleted.
                    property.LandAreaselectedValues = null;
                }
                else
                {
                    using (DbCommand CommandUpdate = objDB.GetStoredProcCommand("UpdateLandAreaProperties"))
                    {
                        objDB.AddInParameter(CommandUpdate, "LandAreaPropertyId", DbType.Int32, Int32.Parse(((Domain.Core.Entities.Entity)property).Id));
                        objDB.AddInParameter(CommandUpdate, "LandAreaId", DbType.Int32, Int32.Parse(property.LandAreaId));
                        objDB.AddInParameter(CommandUpdate, "SysPropertyId", DbType.Int32, Int32.Parse(sysPropertyId));
                        objDB.AddInParameter(CommandUpdate, "Sequence", DbType.Int32, property.Sequence);
                        objDB.AddInParameter(CommandUpdate, "linkedTo", DbType.String, property.linkedTo);
                        objDB.ExecuteNonQuery(CommandUpdate, transation);
                        propertyId = Int32.Parse(((Domain.Core.Entities.Entity)property).Id);
                    }
                }
            }

            //Save values.
            if (property.LandAreaselectedValues != null)
            {
                // Every value is pointed at propertyId. For a new property this is the key
                // returned by the insert, so the values follow their parent in the same
                // transaction.
                foreach (LandAreaselectedValues values in property.LandAreaselectedValues)
                {
                    values.LandAreaPropertyId = propertyId.ToString();
                    SaveLandAreaPropertyValues(values, objDB, transation);
                }
            }

            return propertyId;
        }

        /// <summary>
        /// Maps a property GlobalId to its SysPropertyId with plain ADO.NET on a new connection
        /// that is not part of any transaction the caller holds. SqlDataAdapter.Fill opens and
        /// closes the connection itself. The finally block still closes and disposes it when Fill
        /// throws. Only the first row is used, and an unknown GlobalId raises an exception whose
        /// message names it.
        /// </summary>
        protected string GetLandPropertyFromGlobalId(string GlobalId)
        {
            string result = "";
            DataTable data = new DataTable();
            SqlConnection sqcon = new SqlConnection(this.stringConnection);
            SqlCommand cmd = new SqlCommand();
            try
            {
                cmd.Connection = sqcon;
                // The timeout is 300 seconds, ten times the ADO.NET default of 30.
                cmd.CommandTimeout = 300;
                cmd.CommandText = "GetPropertyIdFromGlobalId";
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.Parameters.AddWithValue("@GlobalId", GlobalId);
                SqlDataAdapter adapter = new SqlDataAdapter(cmd);
                adapter.Fill(data);
            }
            finally
            {
                sqcon.Close();
                sqcon.Dispose();
            }

            if (data.Rows.Count > 0)
            {
                result = Convert.ToString(data.Rows[0]["SysPropertyId"]);
            }
            else
            {
                throw new Exception(string.Format("Property '{0}' is not defined in JalriNo.", GlobalId));
            }
            return result;
        }

        /// <summary>
        /// Inserts a land area property value when its Id is "-1" and otherwise updates it by id,
        /// in the caller's transaction. LandAreaPropertyId must already hold an integer string;
        /// saveLandAreaProperties sets it just before calling.
        /// </summary>
        protected void SaveLandAreaPropertyValues(LandAreaselectedValues propertyValue, Database objDB, DbTransaction transation)
        {
            if (((Domain.Core.Entities.Entity)propertyValue).Id == "-1")
            {
                using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SaveLandAreaPropertyValues"))
                {
                    objDB.AddInParameter(CommandInsert, "LandAreaPropertyId", DbType.Int32, Int32.Parse(propertyValue.LandAreaPropertyId));
                    objDB.AddInParameter(CommandInsert, "Sequence", DbType.Int32, propertyValue.Sequence);
                    objDB.AddInParameter(CommandInsert, "Value", DbType.String, propertyValue.OptionValue);
                    // A null LinkedValue becomes DBNull.Value, so the column is written as SQL
                    // NULL.
                    objDB.AddInParameter(CommandInsert, "LinkedValue", DbType.String, (propertyValue.LinkedValue != null ? (object)propertyValue.LinkedValue : DBNull.Value));
                    // A null or empty OptionId falls back to the option value. For example,
                    // OptionId null with OptionValue "12" sends "12" as both Value and OptionId.
                    // The update branch below applies the same rule.
                    if (string.IsNullOrEmpty(propertyValue.OptionId))
                    {
                        string OptionId = propertyValue.OptionValue;
                        objDB.AddInParameter(CommandInsert, "OptionId", DbType.String, OptionId);
                    }
                    else
                    {
                        objDB.AddInParameter(CommandInsert, "OptionId", DbType.String, propertyValue.OptionId);
                    }
                    objDB.ExecuteNonQuery(CommandInsert, transation);
                }
            }
            else
            {
                using (DbCommand CommandUpdate = objDB.GetStoredProcCommand("UpdateLandAreaPropertyValues"))
                {
                    objDB.AddInParameter(CommandUpdate, "LandAreaPropertyValueId", DbType.Int32, Int32.Parse(((Domain.Core.Entities.Entity)propertyValue).Id));
                    objDB.AddInParameter(CommandUpdate, "LandAreaPropertyId", DbType.Int32, Int32.Parse(propertyValue.LandAreaPropertyId));
                    objDB.AddInParameter(CommandUpdate, "Sequence", DbType.Int32, propertyValue.Sequence);
                    objDB.AddInParameter(CommandUpdate, "Value", DbType.String, propertyValue.OptionValue);
                    objDB.AddInParameter(CommandUpdate, "LinkedValue", DbType.String, (propertyValue.LinkedValue != null ? (object)propertyValue.LinkedValue : DBNull.Value));
                    if (string.IsNullOrEmpty(propertyValue.OptionId))
                    {
                        string OptionId = propertyValue.OptionValue;
                        objDB.AddInParameter(CommandUpdate, "OptionId", DbType.String, OptionId);
                    }
                    else
                    {
                        objDB.AddInParameter(CommandUpdate, "OptionId", DbType.String, propertyValue.OptionId);
                    }
                    objDB.ExecuteNonQuery(CommandUpdate, transation);
                }
            }
        }

        /// <summary>
        /// Reads every selected value of every property of one land area in a single query; the
        /// caller groups them by property afterwards. closeConexion tells the method whether it
        /// owns the connection. A caller that created the Database passes true, and a null objDB
        /// forces it to true.
        /// </summary>
        protected List<LandAreaselectedValues> GetLandAreaPropertyValuesByLandAreaId(string landAreaId, Database objDB, bool closeConexion)
        {
            List<LandAreaselectedValues> result = new List<LandAreaselectedValues>();
            if (objDB == null)
            {
                closeConexion = true;
                objDB = new SqlDatabase(this.stringConnection);
            }
            using (DbCommand Command = objDB.GetStoredProcCommand("GetLandAreaPropertyValuesByLandAreaId"))
            {
                objDB.AddInParameter(Command, "LandAreaId", DbType.String, landAreaId);
                IDataReader reader = objDB.ExecuteReader(Command);
                int colId = 0;
                int colPropertyId = 0;
                int colSequence = 0;
                int colValue = 0;
                int linkedValue = 0;
                int optionValue = 0;

                while (reader.Read())
                {
                    // Value and OptionId are read with GetString and no null check, so they must
                    // not be NULL; LinkedValue may be NULL and maps to null.
                    colId = reader.GetOrdinal("LandAreaPropertyValueId");
                    colPropertyId = reader.GetOrdinal("LandAreaPropertyId");
                    colSequence = reader.GetOrdinal("Sequence");
                    colValue = reader.GetOrdinal("Value");
                    linkedValue = reader.GetOrdinal("LinkedValue");
                    optionValue = reader.GetOrdinal("OptionId");
                    result.Add(new LandAreaselectedValues
                    {
                        Id = reader.GetInt32(colId).ToString(),
                        LandAreaPropertyId = reader.GetInt32(colPropertyId).ToString(),
                        Sequence = reader.GetInt32(colSequence),
                        OptionValue = reader.GetString(colValue),
                        LinkedValue = reader.IsDBNull(linkedValue) ? null : reader.GetString(linkedValue),
                        OptionId = reader.GetString(optionValue)
                    });
                }

                reader.Close();
                // The command's connection is also closed here when this method or its caller
                // created the Database.
                if (closeConexion)
                {
                    Command.Connection.Close(); Command.Dispose();
                }
            }

            return result;
        }

        /// <summary>
        /// Loads the properties of a land area and attaches their selected values. It runs two
        /// queries, one for the properties and one for all values of the land area, and joins them
        /// in memory instead of querying once per property. When it creates the Database itself, it
        /// passes closeConnection on, so the values query, the last use of the connection, does the
        /// closing.
        /// </summary>
        protected List<LandAreaProperty> GetLandAreaPropertiesByLandAreaId(string landAreaId, Database objDB)
        {
            List<LandAreaProperty> landAreaProperties = new List<LandAreaProperty>();
            bool closeConnection = false;
            if (objDB == null)
            {
                closeConnection = true;
                objDB = new SqlDatabase(this.stringConnection);
            }

            using (DbCommand Command = objDB.GetStoredProcCommand("GetLandAreaPropertiesByLandAreaId"))
            {
                objDB.AddInParameter(Command, "LandAreaId", DbType.String, landAreaId);
                IDataReader reader = objDB.ExecuteReader(Command);
                int colId = 0;
                int colLandAreaId = 0;
                int colPropertyId = 0;
                int colSequence = 0;
                int colLinkedValue = 0;
                while (reader.Read())
                {
                    colId = reader.GetOrdinal("LandAreaPropertyId");
                    colLandAreaId = reader.GetOrdinal("LandAreaId");
                    // The propertyId column is a Guid kept in its string form. The save methods
                    // turn it back into a SysPropertyId through the GlobalId lookups.
                    colPropertyId = reader.GetOrdinal("propertyId");
                    colSequence = reader.GetOrdinal("Sequence");
                    colLinkedValue = reader.GetOrdinal("linkedTo");
                    landAreaProperties.Add(new LandAreaProperty
                    {
                        Id = reader.GetInt32(colId).ToString(),
                        LandAreaId = reader.GetInt32(colLandAreaId).ToString(),
                        propertyId = reader.GetGuid(colPropertyId).ToString(),
                        Sequence = reader.GetInt32(colSequence),
                        linkedTo = reader.IsDBNull(colLinkedValue) ? null : reader.GetString(colLinkedValue)
                    });
                }
                // Only the reader is closed here; the connection stays open for the values query
                // below.
                reader.Close();
            }

            List<LandAreaselectedValues> allValues = new List<LandAreaselectedValues>();
            allValues = GetLandAreaPropertyValuesByLandAreaId(landAreaId, objDB, closeConnection);
            foreach (LandAreaProperty landAreaproperty in landAreaProperties)
            {
                // Values are matched by comparing each value's LandAreaPropertyId string with the
                // property's Id string. Property "7" receives every value whose LandAreaPropertyId
                // is "7", and a property with no match gets an empty list.
                landAreaproperty.LandAreaselectedValues = allValues.Where(l => l.LandAreaPropertyId == ((Domain.Core.Entities.Entity)landAreaproperty).Id).ToList();
            }

            return landAreaProperties;
        }

        /// <summary>
        /// Planting area version of SaveLandAreaPropertyValues. "-1" inserts and any other id
        /// updates, and a null linkedTo is sent as DBNull. An empty OptionId falls back to
        /// OptionValue. PlantingAreaPropertyId must already be an integer string, set by
        /// SavePlantingAreaProperties.
        /// </summary>
        protected void SavePlantingAreaPropertyValues(selectedValues propertyValue, Database objDB, DbTransaction transaction)
        {
            if (((Domain.Core.Entities.Entity)propertyValue).Id == "-1")
            {
                using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SavePlantingAreaPropertyValues"))
                {
                    objDB.AddInParameter(CommandInsert, "PlantingAreaPropertyId", DbType.Int32, Int32.Parse(propertyValue.PlantingAreaPropertyId));
                    objDB.AddInParameter(CommandInsert, "Sequence", DbType.Int32, Convert.ToInt32(propertyValue.Sequence));
                    objDB.AddInParameter(CommandInsert, "Value", DbType.String, propertyValue.OptionValue);
                    objDB.AddInParameter(CommandInsert, "LinkedValue", DbType.String, (propertyValue.linkedTo != null ? (object)propertyValue.linkedTo : DBNull.Value));
                    // Same fallback as for land area values: a null or empty OptionId is replaced
                    // by the OptionValue text. The update branch below does the same.
                    if (string.IsNullOrEmpty(propertyValue.OptionId))
                    {
                        string OptionId = propertyValue.OptionValue;
                        objDB.AddInParameter(CommandInsert, "OptionId", DbType.String, OptionId);
                    }
                    else
                    {
                        objDB.AddInParameter(CommandInsert, "OptionId", DbType.String, propertyValue.OptionId);
                    }
                    objDB.ExecuteNonQuery(CommandInsert, transaction);
                }
            }
            else
            {
                using (DbCommand CommandUpdate = objDB.GetStoredProcCommand("UpdatePlantingAreaPropertyValues"))
                {
                    objDB.AddInParameter(CommandUpdate, "PlantingAreaPropertyValueId", DbType.Int32, Int32.Parse(((Domain.Core.Entities.Entity)propertyValue).Id));
                    objDB.AddInParameter(CommandUpdate, "PlantingAreaPropertyId", DbType.Int32, Int32.Parse(propertyValue.PlantingAreaPropertyId));
                    objDB.AddInParameter(CommandUpdate, "Sequence", DbType.Int32, Convert.ToInt32(propertyValue.Sequence));
                    objDB.AddInParameter(CommandUpdate, "Value", DbType.String, propertyValue.OptionValue);
                    objDB.AddInParameter(CommandUpdate, "LinkedValue", DbType.String, (propertyValue.linkedTo != null ? (object)propertyValue.linkedTo : DBNull.Value));
                    if (string.IsNullOrEmpty(propertyValue.OptionId))
                    {
                        string OptionId = propertyValue.OptionValue;
                        objDB.AddInParameter(CommandUpdate, "OptionId", DbType.String, OptionId);
                    }
                    else
                    {
                        objDB.AddInParameter(CommandUpdate, "OptionId", DbType.String, propertyValue.OptionId);
                    }
                    objDB.ExecuteNonQuery(CommandUpdate, transaction);
                }
            }
        }

        /// <summary>
        /// Reads all selected values of one planting area's properties in one query. It has no
        /// ownership flag and always closes the command's connection when done, so it has to be the
        /// last use of that connection. A null objDB is replaced by a new Database.
        /// </summary>
        protected List<selectedValues> GetPlantingAreaPropertyValuesByPlantingAreaId(string plantingAreaId, Microsoft.Practices.EnterpriseLibrary.Data.Database objDB)
        {
            List<selectedValues> result = new List<selectedValues>();
            if (objDB == null)
            {
                objDB = new SqlDatabase(this.stringConnection);
            }
            using (DbCommand Command = objDB.GetStoredProcCommand("GetPlantingAreaPropertyValuesByPlantingAreaId"))
            {
                objDB.AddInParameter(Command, "PlantingAreaId", DbType.String, plantingAreaId);
                IDataReader reader = objDB.ExecuteReader(Command);
                int colId = 0;
                int colPropertyId = 0;
                int colSequence = 0;
                int colValue = 0;
                int linkedValue = 0;
                int optionValue = 0;

                while (reader.Read())
                {
                    colId = reader.GetOrdinal("PlantingAreaPropertyValueId");
                    colPropertyId = reader.GetOrdinal("PlantingAreaPropertyId");
                    colSequence = reader.GetOrdinal("Sequence");
                    colValue = reader.GetOrdinal("Value");
                    linkedValue = reader.GetOrdinal("LinkedValue");
                    optionValue = reader.GetOrdinal("OptionId");
                    // OptionValue and OptionId have no null check and must not be NULL;
                    // LinkedValue maps NULL to null.
                    result.Add(new selectedValues
                    {
                        Id = reader.GetInt32(colId).ToString(),
                        PlantingAreaPropertyId = reader.GetInt32(colPropertyId).ToString(),
                        Sequence = reader.GetInt32(colSequence),
                        OptionValue = reader.GetString(colValue),
                        linkedTo = reader.IsDBNull(linkedValue) ? null : reader.GetString(linkedValue),
                        OptionId = reader.GetString(optionValue)
                    });
                }

                Command.Connection.Close(); Command.Dispose();
            }

            return result;
        }
        /// <summary>
        /// Loads the properties of a planting area and then all their values with the Database
        /// created here. It joins them by property id in memory, as the land area version does. The
        /// values query closes the connection, which is why it runs last.
        /// </summary>
        protected List<PlantingAreaProperty> GetPlantingAreaPropertiesByPlantingAreaId(string plantingAreaId)
        {

            List<PlantingAreaProperty> plantingAreaProperties = new List<PlantingAreaProperty>();
            SqlDatabase objDB = new SqlDatabase(this.stringConnection);

            using (DbCommand Command = objDB.GetStoredProcCommand("GetPlantingAreaPropertiesByPlantingAreaId"))
            {
                objDB.AddInParameter(Command, "PlantingAreaId", DbType.String, plantingAreaId);
                IDataReader reader = objDB.ExecuteReader(Command);
                int colId = 0;
                int colPlantingId = 0;
                int colPropertyId = 0;
                int colSequence = 0;
                int colLinkedValue = 0;
                while (reader.Read())
                {
                    colId = reader.GetOrdinal("PlantingAreaPropertyId");
                    colPlantingId = reader.GetOrdinal("PlantingAreaId");
                    // The SysPropertyId column is read as a Guid. Its string form is what the save
                    // path resolves back into a numeric id.
                    colPropertyId = reader.GetOrdinal("SysPropertyId");
                    colSequence = reader.GetOrdinal("Sequence");
                    colLinkedValue = reader.GetOrdinal("linKedTo");
                    plantingAreaProperties.Add(new PlantingAreaProperty
                    {
                        Id = reader.GetInt32(colId).ToString(),
                        PlantingAreaId = reader.GetInt32(colPlantingId).ToString(),
                        propertyId = reader.GetGuid(colPropertyId).ToString(),
                        Sequence = reader.GetInt32(colSequence),
                        linkedTo = reader.IsDBNull(colLinkedValue) ? null : reader.GetString(colLinkedValue)
                    });
                }
                reader.Close();
            }

            List<selectedValues> allValues = new List<selectedValues>();
            allValues = GetPlantingAreaPropertyValuesByPlantingAreaId(plantingAreaId, objDB);
            foreach (PlantingAreaProperty plantingAreaproperty in plantingAreaProperties)
            {
                // Same in-memory join as for land areas: each property gets the values whose
                // PlantingAreaPropertyId string equals its Id, or an empty list.
                plantingAreaproperty.selectedValues = allValues.Where(l => l.PlantingAreaPropertyId == ((Domain.Core.Entities.Entity)plantingAreaproperty).Id).ToList();
            }

            return plantingAreaProperties;
        }
        /// <summary>
        /// Saves one planting area property and its selected values, following
        /// saveLandAreaProperties. The difference is that both branches use
        /// GetPropertyFromGlobalId, so an unknown GlobalId fails on Rows[0] instead of raising an
        /// exception that names it. A deleted property returns 0.
        /// </summary>
        protected int SavePlantingAreaProperties(PlantingAreaProperty property, Database objDB, DbTransaction transaction)
        {
            int propertyId = 0;
            string sysPropertyId = "";

            if (((Domain.Core.Entities.Entity)property).Id == "-1")
            {
                sysPropertyId = GetPropertyFromGlobalId(property.propertyId);
                using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SavePlantingAreaProperties"))
                {
                    //insert al principal
                    objDB.AddInParameter(CommandInsert, "PlantingAreaId", DbType.Int32, Int32.Parse(property.PlantingAreaId));
                    objDB.AddInParameter(CommandInsert, "SysPropertyId", DbType.Int32, Int32.Parse(sysPropertyId));
                    objDB.AddInParameter(CommandInsert, "Sequence", DbType.Int32, Convert.ToInt32(property.Sequence));
                    objDB.AddInParameter(CommandInsert, "linkedTo", DbType.String, property.linkedTo);
                    propertyId = Convert.ToInt32(objDB.ExecuteScalar(CommandInsert, transaction));
                }
            }
            else
            {
                // As in the land area version, the lookup runs before the Deleted test, so a
                // delete also needs a resolvable GlobalId.
                sysPropertyId = GetPropertyFromGlobalId(property.propertyId);

                if (property.Deleted)
                {
                    using (DbCommand CommandDelete = objDB.GetStoredProcCommand("DeletePlantingAreaProperties"))
                    {
                        objDB.AddInParameter(CommandDelete, "PlantingAreaPropertyId", DbType.Int32, Int32.Parse(((Domain.Core.Entities.Entity)property).Id));
                        objDB.ExecuteNonQuery(CommandDelete, transaction);
                    }
                    // Dropping the values keeps the loop below from writing children of the
                    // deleted property.
                    property.selectedValues = null;
                }
                else
                {
                    using (DbCommand CommandUpdate = objDB.GetStoredProcCommand("UpdatePlantingAreaProperties"))
                    {
                        objDB.AddInParameter(CommandUpdate, "PlantingAreaPropertyId", DbType.Int32, Int32.Parse(((Domain.Core.Entities.Entity)property).Id));
                        objDB.AddInParameter(CommandUpdate, "PlantingAreaId", DbType.Int32, Int32.Parse(property.PlantingAreaId));
                        objDB.AddInParameter(CommandUpdate, "SysPropertyId", DbType.Int32, Int32.Parse(sysPropertyId));
                        objDB.AddInParameter(CommandUpdate, "Sequence", DbType.Int32, Convert.ToInt32(property.Sequence));
                        objDB.AddInParameter(CommandUpdate, "linkedTo", DbType.String, property.linkedTo);
                        objDB.ExecuteNonQuery(CommandUpdate, transaction);
                        propertyId = Int32.Parse(((Domain.Core.Entities.Entity)property).Id);
                    }
                }
            }

            //Save values.
            if (property.selectedValues != null)
            {
                foreach (selectedValues values in property.selectedValues)
                {
                    // Each value is given the property key, which for a new property is the one
                    // the insert just returned.
                    values.PlantingAreaPropertyId = propertyId.ToString();
                    SavePlantingAreaPropertyValues(values, objDB, transaction);
                }
            }

            return propertyId;
        }

        /// <summary>
        /// Same GlobalId lookup as GetLandPropertyFromGlobalId, on its own connection outside any
        /// transaction, but with no empty-result check. Rows[0] on an empty table throws
        /// IndexOutOfRangeException.
        /// </summary>
        protected string GetPropertyFromGlobalId(string GlobalId)
        {
            DataTable data = new DataTable();
            SqlConnection sqcon = new SqlConnection(this.stringConnection);
            SqlCommand cmd = new SqlCommand();
            try
            {
                cmd.Connection = sqcon;
                cmd.CommandTimeout = 300;
                cmd.CommandText = "GetPropertyIdFromGlobalId";
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.Parameters.AddWithValue("@GlobalId", GlobalId);
                SqlDataAdapter adapter = new SqlDataAdapter(cmd);
                adapter.Fill(data);
            }
            finally
            {
                sqcon.Close();
                sqcon.Dispose();
            }

            return Convert.ToString(data.Rows[0]["SysPropertyId"]);
        }

        /// <summary>
        /// Handles one flower type property and its options according to the entity's numeric
        /// State. State 0 inserts the property and takes the new Guid key from the scalar. State 2
        /// reuses the key already on the entity. State 3 deletes the property and its options. The
        /// remaining options are then saved under that key by SaveFlowerPropertiesOption, which
        /// applies each option's own State.
        /// </summary>
        protected void SaveFlowerProperties(TEntity item, Database objDB, DbTransaction transaction)
        {
            FlowerProperties entity = item as FlowerProperties;
            Guid PlantingFlowerTypePropertyId = new Guid();
            // The insert command is created on every call but executed only for State 0.
            using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SaveFlowerProperties"))
            {
                if (entity.State == 0)
                {
                    objDB.AddInParameter(CommandInsert, "PlantingProcess", DbType.Int32, entity.PlantingType);
                    objDB.AddInParameter(CommandInsert, "FlowerTypeId", DbType.String, entity.FlowerTypeId);
                    objDB.AddInParameter(CommandInsert, "PropertyId", DbType.String, entity.PropertyId);
                    objDB.AddInParameter(CommandInsert, "CreationUtcDate", DbType.DateTime, entity.CreationUtcDate);
                    objDB.AddInParameter(CommandInsert, "CreationUser", DbType.String, entity.CreationUser);
                    // The scalar is turned into text and parsed, so the procedure must return a
                    // value whose text form is a Guid.
                    PlantingFlowerTypePropertyId = Guid.Parse(objDB.ExecuteScalar(CommandInsert, transaction).ToString());
                }
            }
            if (entity.State == 2)
            {
                PlantingFlowerTypePropertyId = Guid.Parse(entity.PlantingFlowerTypePropertyId.ToString());
            }
            using (DbCommand CommandDelete = objDB.GetStoredProcCommand("DeleteFlowerPropertiesAndOptions"))
            {
                if (entity.State == 3)
                {
                    // ValueOptions is set to null before the delete runs, so no option is written
                    // for a deleted property.
                    entity.ValueOptions = null;
                    objDB.AddInParameter(CommandDelete, "PlantingFlowerTypePropertyId", DbType.String, entity.PlantingFlowerTypePropertyId.ToString());
                    objDB.ExecuteNonQuery(CommandDelete, transaction);
                }
            }
            if (entity.ValueOptions != null)
            {
                foreach (FlowerPropertiesOptions option in entity.ValueOptions)
                {
                    SaveFlowerPropertiesOption(option, PlantingFlowerTypePropertyId, entity.CreationUtcDate, entity.CreationUser, objDB, transaction);
                }
            }
        }

        /// <summary>
        /// Inserts or deletes the link between a flower property and one option. LinkedProperty 1
        /// selects the procedures for linked options, and any other value selects the plain option
        /// procedures. Option State 0 inserts, State 3 deletes, and any other state writes nothing.
        /// The creation date and user come from the parent property, not from the option.
        /// </summary>
        protected void SaveFlowerPropertiesOption(FlowerPropertiesOptions propertiesOptions, Guid PlantingFlowerTypePropertyId, DateTime CreationUtcDate, string CreationUser, Database objDB, DbTransaction transaction)
        {
            if (propertiesOptions.LinkedProperty == 1)
            {
                using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SaveFlowerPropertiesWithLinkedOptions"))
                {
                    if (propertiesOptions.State == 0)
                    {
                        objDB.AddInParameter(CommandInsert, "PlantingFlowerTypePropertyId", DbType.String, PlantingFlowerTypePropertyId.ToString());
                        objDB.AddInParameter(CommandInsert, "PropertyValueOptionId", DbType.String, propertiesOptions.OptionId);
                        objDB.AddInParameter(CommandInsert, "CreationUtcDate", DbType.DateTime, CreationUtcDate);
                        objDB.AddInParameter(CommandInsert, "CreationUser", DbType.String, CreationUser);
                        objDB.ExecuteNonQuery(CommandInsert, transaction);
                    }
                }
                using (DbCommand CommandDelete = objDB.GetStoredProcCommand("DeleteFlowerPropertiesWithLinkedOptions"))
                {
                    if (propertiesOptions.State == 3)
                    {
                        objDB.AddInParameter(CommandDelete, "PlantingFlowerTypePropertyId", DbType.String, PlantingFlowerTypePropertyId.ToString());
                        objDB.AddInParameter(CommandDelete, "PropertyValueOptionId", DbType.String, propertiesOptions.OptionId);
                        objDB.ExecuteNonQuery(CommandDelete, transaction);
                    }
                }
            }
            else
            {
                using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SaveFlowerPropertiesOptions"))
                {
                    if (propertiesOptions.State == 0)
                    {
                        objDB.AddInParameter(CommandInsert, "PlantingFlowerTypePropertyId", DbType.String, PlantingFlowerTypePropertyId.ToString());
                        objDB.AddInParameter(CommandInsert, "PropertyValueOptionId", DbType.String, propertiesOptions.OptionId);
                        objDB.AddInParameter(CommandInsert, "CreationUtcDate", DbType.DateTime, CreationUtcDate);
                        objDB.AddInParameter(CommandInsert, "CreationUser", DbType.String, CreationUser);
                        objDB.ExecuteNonQuery(CommandInsert, transaction);
                    }
                }
                using (DbCommand CommandDelete = objDB.GetStoredProcCommand("DeleteFlowerPropertiesOptions"))
                {
                    if (propertiesOptions.State == 3)
                    {
                        objDB.AddInParameter(CommandDelete, "PlantingFlowerTypePropertyId", DbType.String, PlantingFlowerTypePropertyId.ToString());
                        objDB.AddInParameter(CommandDelete, "PropertyValueOptionId", DbType.String, propertiesOptions.OptionId);
                        objDB.ExecuteNonQuery(CommandDelete, transaction);
                    }
                }
            }
        }

        /// <summary>
        /// Sends a monitoring site together with its ObjectState to one procedure, so the kind of
        /// change is decided from the State parameter there, not by any branch here. The scalar
        /// result is not used.
        /// </summary>
        protected void SaveDiseaseMonitoringSite(TEntity item, Database objDB, DbTransaction transaction)
        {
            JalriNo.Domain.Farming.Entities.DiseaseMonitoringSite entity = item as JalriNo.Domain.Farming.Entities.DiseaseMonitoringSite;

            using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SaveDiseaseMonitoringSite"))
            {
                objDB.AddInParameter(CommandInsert, "State", DbType.Int32, entity.ObjectState);
                objDB.AddInParameter(CommandInsert, "DiseaseMonitoringTypeId", DbType.Int32, entity.DiseaseMonitoringTypeId);
                objDB.AddInParameter(CommandInsert, "Position", DbType.Int32, entity.Position);
                objDB.AddInParameter(CommandInsert, "WeekType", DbType.Int32, entity.WeekType);
                objDB.AddInParameter(CommandInsert, "CreationUtcDate", DbType.DateTime, entity.CreationUtcDate);
                objDB.AddInParameter(CommandInsert, "CreationUser", DbType.String, entity.CreationUser);
                objDB.ExecuteScalar(CommandInsert, transaction);
            }
        }

        /// <summary>
        /// Writes a monitoring type through one procedure that receives its Id along with every
        /// column; no branch on Id or state happens here. The scalar result is discarded.
        /// </summary>
        protected void SaveDiseaseMonitoringType(TEntity item, Database objDB, DbTransaction transaction)
        {
            JalriNo.Domain.Farming.Entities.DiseaseMonitoringType entity = item as JalriNo.Domain.Farming.Entities.DiseaseMonitoringType;

            using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SaveDiseaseMonitoringTypeEntity"))
            {
                objDB.AddInParameter(CommandInsert, "DiseaseMonitoringTypeId", DbType.Int32, entity.Id);
                objDB.AddInParameter(CommandInsert, "Code", DbType.String, entity.Code);
                objDB.AddInParameter(CommandInsert, "Name", DbType.String, entity.Name);
                objDB.AddInParameter(CommandInsert, "Direct", DbType.Boolean, entity.Direct);
                objDB.AddInParameter(CommandInsert, "DiseaseId", DbType.Int32, entity.DiseaseId);
                objDB.AddInParameter(CommandInsert, "ForceSpecificFlowers", DbType.Boolean, entity.ForceSpecificFlowers);
                objDB.AddInParameter(CommandInsert, "AllowSpecificFlowers", DbType.Boolean, entity.AllowSpecificFlowers);
                objDB.AddInParameter(CommandInsert, "FlowerSpecificationLevel", DbType.Int32, entity.FlowerSpecificationLevel);
                objDB.AddInParameter(CommandInsert, "DataVariableType", DbType.Int32, entity.DataVariableType);
                objDB.AddInParameter(CommandInsert, "TimeFrecuencyId", DbType.Int32, entity.TimeFrecuencyId);
                objDB.AddInParameter(CommandInsert, "SampleItem", DbType.Int32, entity.SampleItem);
                objDB.AddInParameter(CommandInsert, "SubSampleItem", DbType.Boolean, entity.SubSampleItem);
                objDB.AddInParameter(CommandInsert, "SampleDataMode", DbType.Int32, entity.SampleDataMode);
                objDB.AddInParameter(CommandInsert, "SampleSize", DbType.Decimal, entity.SampleSize);
                objDB.AddInParameter(CommandInsert, "SubSampleDataMode", DbType.Int32, entity.SubSampleDataMode);
                objDB.AddInParameter(CommandInsert, "SubSampleMinSize", DbType.Decimal, entity.SubSampleMinSize);
                objDB.AddInParameter(CommandInsert, "SubSampleMaxSize", DbType.Decimal, entity.SubSampleMaxSize);
                objDB.AddInParameter(CommandInsert, "CreationUser", DbType.String, entity.CreationUser);
                objDB.AddInParameter(CommandInsert, "CreationUtcDate", DbType.String, entity.CreationUtcDate);
                objDB.AddInParameter(CommandInsert, "ModificationUser", DbType.String, entity.ModificationUser);
                objDB.AddInParameter(CommandInsert, "ModificationUtcDate", DbType.String, entity.ModificationUtcDate);
                objDB.AddInParameter(CommandInsert, "Deleted", DbType.String, entity.Deleted);
                objDB.AddInParameter(CommandInsert, "DeletionUtcDate", DbType.String, entity.DeletionUtcDate);
                objDB.ExecuteScalar(CommandInsert, transaction);
            }


        }

        /// <summary>
        /// Writes one disease monitoring and then each of its grades in the same transaction. The
        /// grades are linked by the monitoring's own Id converted to int, not by a value returned
        /// from the procedure. DiseaseMonitoringGrades must not be null, because foreach over null
        /// throws.
        /// </summary>
        protected void SaveDiseaseMonitoring(TEntity item, Database objDB, DbTransaction transaction)
        {
            JalriNo.Domain.Farming.Entities.DiseaseMonitoring entity = item as JalriNo.Domain.Farming.Entities.DiseaseMonitoring;
            int? obtieneValorParent = null;

            int? P = null;

            int? D = null;
            D = obtieneValorParent;

            int? TimeFrecuencyId = new int?(0);
            int? RefactureId = new int?();

            using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SaveDiseaseMonitoring"))
            {
                objDB.AddInParameter(CommandInsert, "DiseaseMonitoringId", DbType.Int32, Convert.ToInt32(entity.Id));
                objDB.AddInParameter(CommandInsert, "DiseaseMonitoringTypeId", DbType.Int32, entity.DiseaseMonitoringTypeId);
                objDB.AddInParameter(CommandInsert, "DiseaseId", DbType.Int32, entity.DiseaseId);
                objDB.AddInParameter(CommandInsert, "_ParentId", DbType.Int32, !entity._ParentId.HasValue ? DBNull.Value : (object)entity._ParentId);
                objDB.AddInParameter(CommandInsert, "_Children", DbType.Int32, entity.Children);
                objDB.AddInParameter(CommandInsert, "FlowerTypeId", DbType.Int32, !entity.FlowerTypeId.HasValue ? DBNull.Value : (object)entity.FlowerTypeId);
                objDB.AddInParameter(CommandInsert, "CreationUtcDate", DbType.DateTime, entity.CreationUtcDate);
                objDB.AddInParameter(CommandInsert, "CreationUser", DbType.String, entity.CreationUser);
                objDB.AddInParameter(CommandInsert, "ModificationUtcDate", DbType.DateTime, entity.ModificationUtcDate);
                objDB.AddInParameter(CommandInsert, "ModificationUser", DbType.String, entity.ModificationUser);
                objDB.AddInParameter(CommandInsert, "_Deleted", DbType.DateTime, entity.Deleted);
                objDB.AddInParameter(CommandInsert, "DeletionUtcDate", DbType.DateTime, entity.DeletionUtcDate);
                objDB.AddInParameter(CommandInsert, "FlowerVarietyId", DbType.Int32, !entity.FlowerVarietyId.HasValue ? DBNull.Value : (object)entity.FlowerVarietyId);
                objDB.AddInParameter(CommandInsert, "UsesGrades", DbType.Boolean, entity.UsesGrades);
                objDB.ExecuteNonQuery(CommandInsert, transaction);

                // Grades are saved only after their monitoring, inside the same using block and
                // transaction.
                foreach(JalriNo.Domain.Farming.Entities.DiseaseMonitoringGrade diseaseMonitoringRecord in entity.DiseaseMonitoringGrades)
                {
                    // Convert.ToInt32 on the string Id gives 0 for a null Id and throws
                    // FormatException for non-numeric text.
                    SaveDiseaseMonitoringGrades(diseaseMonitoringRecord, Convert.ToInt32(entity.Id), objDB, transaction);
                }
            }
        }

        /// <summary>
        /// Writes one grade under the given monitoring id through a single procedure; the grade's
        /// own Id is sent as well. The returned scalar is ignored.
        /// </summary>
        protected void SaveDiseaseMonitoringGrades(JalriNo.Domain.Farming.Entities.DiseaseMonitoringGrade item, int DiseaseMonitoringId, Database objDB, DbTransaction transaction)
        {
            JalriNo.Domain.Farming.Entities.DiseaseMonitoringGrade entity = item as JalriNo.Domain.Farming.Entities.DiseaseMonitoringGrade;

            using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SaveDiseaseMonitoringGrades"))
            {   
                objDB.AddInParameter(CommandInsert, "DiseaseMonitoringGradeId", DbType.Int32, Convert.ToInt32(entity.Id));
                objDB.AddInParameter(CommandInsert, "DiseaseMonitoringId", DbType.Int32, DiseaseMonitoringId);
                objDB.AddInParameter(CommandInsert, "Sequence", DbType.Int32, entity.Sequence);
                objDB.AddInParameter(CommandInsert, "Weight", DbType.Decimal, entity.Weight);
                objDB.AddInParameter(CommandInsert, "Name", DbType.String, entity.Name);
                objDB.AddInParameter(CommandInsert, "CreationUser", DbType.String, entity.CreationUser);
                objDB.AddInParameter(CommandInsert, "CreationUtcDate", DbType.DateTime, entity.CreationUtcDate);
                objDB.AddInParameter(CommandInsert, "ModificationUser", DbType.String, entity.ModificationUser);
                objDB.AddInParameter(CommandInsert, "ModificationUtcDate", DbType.DateTime, entity.ModificationUtcDate);

                objDB.ExecuteScalar(CommandInsert, transaction);
            }
        }

        /// <summary>
        /// Lists monitoring sites by calling GetDiseaseMonitoringSites with a null type filter.
        /// Each site is returned with ObjectState set to Unchanged. A null objDB is replaced by a
        /// new Database.
        /// </summary>
        protected List<TEntity> GetAllSites(Database objDB)
        {
            List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringSite> result = new List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringSite>();
            if (objDB == null)
            {
                objDB = new SqlDatabase(this.stringConnection);
            }
            using (DbCommand Command = objDB.GetStoredProcCommand("GetDiseaseMonitoringSites"))
            {
                // A null filter value is sent, which GetSitesByMonitoringId replaces with a real
                // value.
                objDB.AddInParameter(Command, "DiseaseMonitoringTypeId", DbType.Int32, null);
                IDataReader reader = objDB.ExecuteReader(Command);

                int Id;
                int DiseaseMonitoringTypeId;
                int Position = 0;
                int WeekType = 0;

                while (reader.Read())
                {

                    // Columns are read by position, so the procedure must return id, type id,
                    // position and week type as its first four columns, all integers.
                    Id = reader.GetInt32(0);
                    DiseaseMonitoringTypeId = reader.GetInt32(1);
                    Position = reader.GetInt32(2);
                    WeekType = reader.GetInt32(3);

                    result.Add(new DiseaseMonitoringSite() { 
                        Id = Id.ToString(),
                        DiseaseMonitoringTypeId = DiseaseMonitoringTypeId,
                        Position = Position,
                        WeekType = WeekType,
                        ObjectState = (int)ObjectState.Unchanged
                    });
                }
                reader.Close();
            }
            return result as List<TEntity>;
        }

        /// <summary>
        /// Same procedure and mapping as GetAllSites, but with a filter value. The first two
        /// columns are read by position, while Position and WeekType are found by name.
        /// </summary>
        protected List<TEntity> GetSitesByMonitoringId( Guid DiseaseMonitoringId,  Database objDB  )
        {
            List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringSite> result = new List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringSite>();
            if (objDB == null)
            {
                objDB = new SqlDatabase(this.stringConnection);
            }
            using (DbCommand Command = objDB.GetStoredProcCommand("GetDiseaseMonitoringSites"))
            {
                objDB.AddInParameter(Command, "DiseaseMonitoringTypeId", DbType.Int32, DiseaseMonitoringId);
                IDataReader reader = objDB.ExecuteReader(Command);

                int Id;
                int DiseaseMonitoringTypeId;
                int Position = 0;
                int WeekType = 0;
                while (reader.Read())
                {
                    Id = reader.GetInt32(0);
                    DiseaseMonitoringTypeId = reader.GetInt32(1);
                    Position = reader.GetInt32(reader.GetOrdinal("Position"));
                    WeekType = reader.GetInt32(reader.GetOrdinal("WeekType"));

                    result.Add(new DiseaseMonitoringSite()
                    {
                        Id = Id.ToString(),
                        DiseaseMonitoringTypeId = DiseaseMonitoringTypeId,
                        Position = Position,
                        WeekType = WeekType,
                        ObjectState = (int)ObjectState.Unchanged
                    });
                }
                reader.Close();
            }
            return result as List<TEntity>;
        }

        /// <summary>
        /// Reads the whole tblDiseases table with SQL text and maps each row by column name through
        /// the reader's indexer. Code, Name, Description, Color and CreationUser come back as empty
        /// strings when NULL, because DBNull.ToString returns an empty string. Color is trimmed.
        /// GlobalId is parsed from its text, so a NULL GlobalId makes Guid.Parse throw
        /// FormatException.
        /// </summary>
        protected List<TEntity> GetAllDiseases(Database objDB)
        {
            List<JalriNo.Domain.Farming.Entities.Disease> result = new List<JalriNo.Domain.Farming.Entities.Disease>();
            if (objDB == null)
            {
                objDB = new SqlDatabase(this.stringConnection);
            }
            using (DbCommand Command = objDB.GetSqlStringCommand("SELECT * FROM tblDiseases "))
            {
                IDataReader reader = objDB.ExecuteReader(Command);

                Guid GlobalId;
                int Id;
                string Code = string.Empty;
                string Name = string.Empty;
                string Description = string.Empty;
                string Color = string.Empty;
                DateTime CreationUtcDate;
                string CreationUser = string.Empty;
                DateTime? ModificationUtcDate = null;
                string ModificationUser = string.Empty;
                DateTime? Deleted = null;
                DateTime? DeletionUtcDate = null;
                // Every disease is returned with ObjectState Unchanged.
                int state = (int)ObjectState.Unchanged;

                while (reader.Read())
                {

                    // The casts to int and DateTime throw InvalidCastException if DiseaseId or
                    // CreationUtcDate is NULL.
                    Id = (int)reader["DiseaseId"];
                    Code = reader["Code"].ToString();
                    Name = reader["Name"].ToString();
                    Description = reader["Description"].ToString();
                    Color = reader["Color"].ToString().Trim();
                    CreationUtcDate = (DateTime)reader["CreationUtcDate"];
                    CreationUser = reader["CreationUser"].ToString();
                    // These nullable locals are declared outside the loop and are only assigned
                    // when the column is not NULL. They are reset first, so a row with NULL does
                    // not keep the previous row's value.
                    ModificationUtcDate = null;
                    ModificationUser = string.Empty;
                    Deleted = null;
                    DeletionUtcDate = null;
                    if (reader["ModificationUtcDate"] != (object)DBNull.Value)
                        ModificationUtcDate = (DateTime)reader["ModificationUtcDate"];
                    if (reader["ModificationUser"] != (object)DBNull.Value)
                        ModificationUser = reader["ModificationUser"].ToString();
                    if (reader["_Deleted"] != (object)DBNull.Value)
                        Deleted = (DateTime)reader["_Deleted"];
                    if (reader["DeletionUtcDate"] != (object)DBNull.Value)
                        DeletionUtcDate = (DateTime)reader["DeletionUtcDate"];
                    GlobalId = Guid.Parse(reader["GlobalId"].ToString());
                    result.Add(new JalriNo.Domain.Farming.Entities.Disease
                    {
                        Id = Id.ToString(),
                        Code = Code,
                        Name = Name,
                        Description = Description,
                        Color = Color,
                        CreationUtcDate = CreationUtcDate,
                        CreationUser = CreationUser,
                        ModificationUtcDate = ModificationUtcDate,
                        ModificationUser = ModificationUser,
                        Deleted = Deleted,
                        DeletionUtcDate = DeletionUtcDate,
                        GlobalId = GlobalId,
                        ObjectState = state
                    });
                }
                reader.Close();
            }
            return result as List<TEntity>;
        }

        /// <summary>
        /// Returns the DiseaseId of the matching row, or 0 when no row matches. With a single
        /// matching row, the result is the id that was passed in.
        /// </summary>
        protected int GetDiseaseID(int DiseaseId, Database objDB)
        {
            int result = 0;
            if (objDB == null)
            {
                objDB = new SqlDatabase(this.stringConnection);
            }
            // Parameterized SQL text. If several rows matched, the last one read would win.
            using (DbCommand Command = objDB.GetSqlStringCommand("SELECT * FROM tblDiseases WHERE DiseaseId = @DiseaseId "))
            {
                objDB.AddInParameter(Command, "DiseaseId", DbType.Int32, DiseaseId);
                IDataReader reader = objDB.ExecuteReader(Command);
                while (reader.Read())
                {
                    result = (int)reader["DiseaseId"];
                }
            }
            return result;
        }

        /// <summary>
        /// Loads monitoring types filtered on the Direct column. IsDirect goes through
        /// Convert.ToBoolean, so 0 selects Direct = false and any other value, including -1,
        /// selects true. Non-nullable reads such as Direct, DataVariableType, TimeFrecuencyId,
        /// SampleItem, CreationUtcDate and GlobalId throw if the column is NULL. Every type comes
        /// back Unchanged.
        /// </summary>
        protected List<TEntity> GetDiseaseMonitoringType(int IsDirect, Database objDB)
        {
            List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringType> result = new List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringType>();
            if (objDB == null)
            {
                objDB = new SqlDatabase(this.stringConnection);
            }
            using (DbCommand Command = objDB.GetSqlStringCommand("SELECT * FROM tblDiseaseMonitoringTypes WHERE Direct = @Direct"))
            {
                objDB.AddInParameter(Command, "Direct", DbType.Boolean, Convert.ToBoolean(IsDirect));
                DataSet data = objDB.ExecuteDataSet(Command);

                if (data.Tables.Count > 0)
                {
                    DataTable SelectedData = new DataTable("data");
                    result = data.Tables[0].AsEnumerable().Select(
                        dr => new JalriNo.Domain.Farming.Entities.DiseaseMonitoringType
                        {
                            Id = dr.Field<int>("DiseaseMonitoringTypeId").ToString(),
                            Code = dr.Field<string>("Code"),
                            Name = dr.Field<string>("Name"),
                            Direct = dr.Field<bool>("Direct"),
                            DiseaseId = dr.Field<int?>("DiseaseId"),
                            MonitoringDeviceId = dr.Field<int?>("MonitoringDeviceId"),
                            ForceSpecificFlowers = dr.Field<bool>("ForceSpecificFlowers"),
                            AllowSpecificFlowers = dr.Field<bool>("AllowSpecificFlowers"),
                            FlowerSpecificationLevel = dr.Field<int?>("FlowerSpecificationLevel"),
                            DataVariableType = dr.Field<int>("DataVariableType"),
                            TimeFrecuencyId = dr.Field<int>("TimeFrecuencyId"),
                            SampleItem = dr.Field<int>("SampleItem"),
                            SubSampleItem = dr.Field<bool>("SubSampleItem"),
                            SampleDataMode = dr.Field<int?>("SampleDataMode"),
                            SampleSize = dr.Field<decimal?>("SampleSize"),
                            SubSampleDataMode = dr.Field<int?>("SubSampleDataMode"),
                            SubSampleMinSize = dr.Field<decimal?>("SubSampleMinSize"),
                            SubSampleMaxSize = dr.Field<decimal?>("SubSampleMaxSize"),
                            CreationUtcDate = dr.Field<DateTime>("CreationUtcDate"),
                            CreationUser = dr.Field<string>("CreationUser"),
                            ModificationUtcDate = dr.Field<DateTime?>("ModificationUtcDate"),
                            ModificationUser = dr.Field<string>("ModificationUser"),
                            Deleted = dr.Field<DateTime?>("_Deleted"),
                            DeletionUtcDate = dr.Field<DateTime?>("DeletionUtcDate"),
                            ObjectState = (int)ObjectState.Unchanged,
                            GlobalId = dr.Field<Guid>("GlobalId")
                        }).ToList();

                }


            }
            return result as List<TEntity>;
        }

        /// <summary>
        /// Checks whether a monitoring type id exists: with id 15 present it returns 15, otherwise
        /// -1. A full DataSet is filled, and only the first row's id is used.
        /// </summary>
        protected int GetDiseaseMonitoringTypeID(int DiseaseMonitoringTypeId, Database objDB)
        {
            int result = -1;
            if (objDB == null)
            {
                objDB = new SqlDatabase(this.stringConnection);
            }
            using (DbCommand Command = objDB.GetSqlStringCommand("SELECT * FROM tblDiseaseMonitoringTypes WHERE DiseaseMonitoringTypeId = @DiseaseMonitoringTypeId"))
            {
                objDB.AddInParameter(Command, "DiseaseMonitoringTypeId", DbType.Int32, DiseaseMonitoringTypeId);
                DataSet data = objDB.ExecuteDataSet(Command);

                if (data.Tables.Count > 0)
                {
                    DataTable SelectedData = new DataTable("data");
                    SelectedData = data.Tables[0];
                    if (SelectedData.Rows.Count > 0)
                    {
                        var listDiseasess = (from dr in SelectedData.AsEnumerable()
                                             select dr.Field<int>("DiseaseMonitoringTypeId")).ToList();
                        result = listDiseasess[0];
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Loads the monitorings of one type. While projecting each row, it calls
        /// GetDiseaseMonitoringGrades with the same Database, so n monitorings cost n + 1 queries.
        /// The grade queries run inside ToList, after the DataSet has been filled. DiseaseId and
        /// _Children are non-nullable reads.
        /// </summary>
        protected List<TEntity> GetDiseaseMonitoring(int DiseaseMonitoringTypeId, Database objDB)
        {
            List<JalriNo.Domain.Farming.Entities.DiseaseMonitoring> result = new List<JalriNo.Domain.Farming.Entities.DiseaseMonitoring>();

            if (objDB == null)
            {
                objDB = new SqlDatabase(this.stringConnection);
            }
            using (DbCommand Command = objDB.GetSqlStringCommand("SELECT * FROM tblDiseaseMonitoring WHERE DiseaseMonitoringTypeId = @DiseaseMonitoringTypeId"))
            {
                objDB.AddInParameter(Command, "DiseaseMonitoringTypeId", DbType.Int32, DiseaseMonitoringTypeId);
                DataSet data = objDB.ExecuteDataSet(Command);

                if (data.Tables.Count > 0)
                {
                    DataTable SelectedData = new DataTable("data");
                    result = data.Tables[0].AsEnumerable().Select(
                        dr => new JalriNo.Domain.Farming.Entities.DiseaseMonitoring
                        {
                            Id = dr.Field<int>("DiseaseMonitoringId").ToString(),
                            DiseaseMonitoringTypeId = dr.Field<int>("DiseaseMonitoringTypeId"),
                            DiseaseId = dr.Field<int>("DiseaseId"),
                            _ParentId = dr.Field<int?>("_ParentId"),
                            Children = dr.Field<int>("_Children"),
                            FlowerTypeId = dr.Field<int?>("FlowerTypeId"),
                            FlowerVarietyId = dr.Field<int?>("FlowerVarietyId"),
                            CreationUser = dr.Field<string>("CreationUser"),
                            CreationUtcDate = dr.Field<DateTime>("CreationUtcDate"),
                            ModificationUtcDate = dr.Field<DateTime?>("ModificationUtcDate"),
                            ModificationUser = dr.Field<string>("ModificationUser"),
                            Deleted = dr.Field<DateTime?>("_Deleted"),
                            DeletionUtcDate = dr.Field<DateTime?>("DeletionUtcDate"),
                            UsesGrades = dr.Field<bool>("UsesGrades"),
                            TimeFrecuencyId = dr.Field<int?>("TimeFrecuencyId"),
                            SampleDataMode = dr.Field<int?>("SampleDataMode"),
                            SampleSize = dr.Field<decimal?>("SampleSize"),
                            DiseaseMonitoringGrades = GetDiseaseMonitoringGrades(dr.Field<int>("DiseaseMonitoringId"), objDB),
                            ObjectState = (int)ObjectState.Unchanged,
                            GlobalId = dr.Field<Guid>("GlobalId")
                        }).ToList();
                }
            }
            return result as List<TEntity>;
        }

        /// <summary>
        /// Saves one record and all its sub-records in a single call to
        /// SaveDiseaseMonitoringRecords, passing each set as a table-valued parameter. The
        /// DataTable columns are built by reflection from the entity properties, skipping Id and
        /// the sub-record list. The tables therefore change shape whenever the entity classes
        /// change. It returns true on success and throws on any failure; it never returns false.
        /// </summary>
        public bool SaveDiseaseMonitoringRecord(JalriNo.Domain.Farming.Entities.DiseaseMonitoringRecord diseaseMonitoringRecord)
        {
            bool result = true;
            var propertiesmain = typeof(JalriNo.Domain.Farming.Entities.DiseaseMonitoringRecord).GetProperties();
            var mainDataTable = new DataTable();

            // DataColumn does not accept Nullable<T> types, so each nullable property is unwrapped
            // to its underlying type, for example int? to int; the column still accepts DBNull.
            // Columns appear in GetProperties order, and a structured parameter is matched to its
            // table type by position, so the property order must line up with the database type.
            foreach (var pInfo in propertiesmain)
            {
                if (pInfo.Name != "DiseaseMonitoringSubRecords" && pInfo.Name != "Id")
                    mainDataTable.Columns.Add(new DataColumn(pInfo.Name, Nullable.GetUnderlyingType(pInfo.PropertyType) ?? pInfo.PropertyType));
            }

            // Each nullable date or id is turned into either DBNull.Value or its plain value
            // before it goes into the row.
            object RecordedUtcDate = DBNull.Value;
            if(diseaseMonitoringRecord.RecordedUtcDate.HasValue)
            {
                RecordedUtcDate = diseaseMonitoringRecord.RecordedUtcDate.Value;
            }

            object ModificationUtcDate = DBNull.Value;
            if(diseaseMonitoringRecord.ModificationUtcDate.HasValue)
            {
                ModificationUtcDate = diseaseMonitoringRecord.ModificationUtcDate.Value;
            }

            object DeletionUtcDate = DBNull.Value;
            if(diseaseMonitoringRecord.DeletionUtcDate.HasValue)
            {
                DeletionUtcDate = diseaseMonitoringRecord.DeletionUtcDate.Value;
            }

            object MonitoringDeviceItemId = DBNull.Value;
            if (diseaseMonitoringRecord.MonitoringDeviceItemId.HasValue)
            {
                MonitoringDeviceItemId = diseaseMonitoringRecord.MonitoringDeviceItemId.Value;
            }

            object DiseaseId = DBNull.Value;
            if (diseaseMonitoringRecord.DiseaseId.HasValue)
            {
                DiseaseId = diseaseMonitoringRecord.DiseaseId.Value;
            }

            // Every name assigned below must be a property of DiseaseMonitoringRecord, since
            // DataRow throws ArgumentException for a column that does not exist. Columns that are
            // not assigned keep their DBNull default.
            DataRow dataRow = mainDataTable.NewRow();
            dataRow["DiseaseMonitoringTypeId"] = diseaseMonitoringRecord.DiseaseMonitoringTypeId;
            dataRow["DiseaseMonitoringId"] = DBNull.Value;
            if(diseaseMonitoringRecord.DiseaseMonitoringId.HasValue)
            {
                dataRow["DiseaseMonitoringId"] = diseaseMonitoringRecord.DiseaseMonitoringId;
            }
            dataRow["Sequence"] = diseaseMonitoringRecord.Sequence;
            dataRow["RecordedUtcDate"] = RecordedUtcDate;
            dataRow["CreationUtcDate"] = diseaseMonitoringRecord.CreationUtcDate;
            dataRow["DiseaseId"] = DiseaseId;
            dataRow["DiseaseMonitoringGradeId"] = DBNull.Value;
            if (diseaseMonitoringRecord.DiseaseMonitoringGradeId.HasValue)
            {
                dataRow["DiseaseMonitoringGradeId"] = diseaseMonitoringRecord.DiseaseMonitoringGradeId;
            }
            dataRow["LandAreaId"] = diseaseMonitoringRecord.LandAreaId;
            dataRow["FlowerTypeId"] = diseaseMonitoringRecord.FlowerTypeId;
            dataRow["FlowerVarietyId"] = diseaseMonitoringRecord.FlowerVarietyId;
            dataRow["MonitoringDeviceItemId"] = MonitoringDeviceItemId;
            dataRow["Qty"] = diseaseMonitoringRecord.Qty;
            dataRow["Closed"] = DBNull.Value;
            if(diseaseMonitoringRecord.Closed.HasValue)
            {
                dataRow["Closed"] = diseaseMonitoringRecord.Closed;
            }
            dataRow["Clean"] = diseaseMonitoringRecord.Clean;
            dataRow["ModificationUtcDate"] = ModificationUtcDate;
            dataRow["DeletionUtcDate"] = DeletionUtcDate;
            // The two Guid values are written in their string form.
            dataRow["ApplicationInstanceId"] = diseaseMonitoringRecord.ApplicationInstanceId.ToString();
            dataRow["Identifier"] = diseaseMonitoringRecord.Identifier.ToString();

            // The main table always holds exactly one row.
            mainDataTable.Rows.Add(dataRow);

            // Sub-record columns are built by reflection in the same way, skipping only Id.
            var propertiesSub = typeof(JalriNo.Domain.Farming.Entities.DiseaseMonitoringSubRecord).GetProperties();
            DataTable subDataTable = new DataTable();

            foreach(var pInfo in propertiesSub)
            {
                if(pInfo.Name != "Id")
                {
                    subDataTable.Columns.Add(new DataColumn(pInfo.Name, Nullable.GetUnderlyingType(pInfo.PropertyType) ?? pInfo.PropertyType));
                }
            }

            // DiseaseMonitoringSubRecords must not be null. An empty list sends an empty
            // sub-record table alongside the record.
            foreach(JalriNo.Domain.Farming.Entities.DiseaseMonitoringSubRecord diseaseMonitoringSubRecord in diseaseMonitoringRecord.DiseaseMonitoringSubRecords)
            {
                object subRecordedUtcDate = DBNull.Value;
                if(diseaseMonitoringSubRecord.RecordedUtcDate.HasValue)
                {
                    subRecordedUtcDate = diseaseMonitoringSubRecord.RecordedUtcDate.Value;
                }
                object subModificationUtcDate = DBNull.Value;
                if(diseaseMonitoringSubRecord.ModificationUtcDate.HasValue)
                {
                    subModificationUtcDate = diseaseMonitoringSubRecord.ModificationUtcDate.Value;
                }
                object subDeletionUtcDate = DBNull.Value;
                if(diseaseMonitoringSubRecord.DeletionUtcDate.HasValue)
                {
                    subDeletionUtcDate = diseaseMonitoringSubRecord.DeletionUtcDate.Value;
                }

                DataRow subDataRow = subDataTable.NewRow();
                // Each sub-row carries its own DiseaseMonitoringRecordId and RecordIdentifier
                // values, taken from the sub-record rather than from the parent row above.
                subDataRow["DiseaseMonitoringRecordId"] = diseaseMonitoringSubRecord.DiseaseMonitoringRecordId;
                subDataRow["Sequence"] = diseaseMonitoringSubRecord.Sequence;
                subDataRow["SubItem"] = diseaseMonitoringSubRecord.SubItem;
                subDataRow["RecordedUtcDate"] = subRecordedUtcDate;
                subDataRow["CreationUtcDate"] = diseaseMonitoringSubRecord.CreationUtcDate;
                if(diseaseMonitoringSubRecord.DiseaseId.HasValue)
                {
                    subDataRow["DiseaseId"] = diseaseMonitoringSubRecord.DiseaseId;
                }
                else
                {
                    subDataRow["DiseaseId"] = DBNull.Value;
                }
                if(diseaseMonitoringSubRecord.DiseaseMonitoringGradeId.HasValue)
                {
                    subDataRow["DiseaseMonitoringGradeId"] = diseaseMonitoringSubRecord.DiseaseMonitoringGradeId;
                }
                else
                {
                    subDataRow["DiseaseMonitoringGradeId"] = DBNull.Value;
                }
                
                subDataRow["Qty"] = diseaseMonitoringSubRecord.Qty;
                subDataRow["Closed"] = diseaseMonitoringSubRecord.Closed;
                subDataRow["Clean"] = diseaseMonitoringSubRecord.Clean;
                subDataRow["ModificationUtcDate"] = subModificationUtcDate;
                subDataRow["DeletionUtcDate"] = subDeletionUtcDate;
                subDataRow["Identifier"] = diseaseMonitoringSubRecord.Identifier.ToString();
                subDataRow["RecordIdentifier"] = diseaseMonitoringSubRecord.RecordIdentifier.ToString();

                subDataTable.Rows.Add(subDataRow);
            }

            // The connection string is read again from configuration by name. It is the same entry
            // the constructor resolved into stringConnection.
            SqlConnection sqcon = new SqlConnection(ConfigurationManager.ConnectionStrings[connectionStringName].ConnectionString);
            SqlCommand cmd = new SqlCommand("SaveDiseaseMonitoringRecords", sqcon);
            cmd.CommandType = CommandType.StoredProcedure;

            // SqlDbType.Structured sends a DataTable as a table-valued parameter, so the record
            // and all its sub-records reach the procedure in one round trip.
            SqlParameter parametro = cmd.Parameters.Add(new SqlParameter("@diseaseMonitoringRecords", mainDataTable));
            parametro.SqlDbType = SqlDbType.Structured;
            parametro = cmd.Parameters.Add(new SqlParameter("@diseaseMonitoringSubRecords", subDataTable));
            parametro.SqlDbType = SqlDbType.Structured;
            try
            {
                sqcon.Open();
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                // The messages of the exception and each inner exception are joined with line
                // breaks. An outer "A" wrapping "B" becomes "A", newline, "B", newline. Only the
                // text is kept, not the exception types.
                string _result = "";
                for (Exception t = ex; t != null; t = t.InnerException)
                    _result = _result + t.Message + Environment.NewLine;

                sqcon.Close();
                sqcon.Dispose();
                throw new Exception(_result);
            }
            finally
            {
                sqcon.Close();
                sqcon.Dispose();
            }

            return result;
        }

        /// <summary>
        /// Stores a commentary for a user, week and block through one procedure on its own
        /// connection. On failure it sets result to false and then throws the joined messages, so
        /// callers only ever see true or an exception.
        /// </summary>
        public bool SaveMonitoringCommentary(JalriNo.Domain.Farming.Entities.MonitoringCommentary commentary)
        {
            bool result = true;

            SqlConnection sqcon = new SqlConnection(ConfigurationManager.ConnectionStrings[connectionStringName].ConnectionString);
            SqlCommand cmd = new SqlCommand("SaveMonitoringCommentary", sqcon);
            cmd.CommandType = CommandType.StoredProcedure;

            // Each parameter's SqlDbType is set after creation, replacing the type inferred from
            // the value.
            cmd.Parameters.Add(new SqlParameter("@UserId", commentary.UserId)).SqlDbType = SqlDbType.Int;
            cmd.Parameters.Add(new SqlParameter("@WeekId", commentary.WeekId)).SqlDbType = SqlDbType.Int;
            cmd.Parameters.Add(new SqlParameter("@BlockId", commentary.BlockId)).SqlDbType = SqlDbType.Int;
            cmd.Parameters.Add(new SqlParameter("@Commentaries", commentary.Commentaries)).SqlDbType = SqlDbType.VarChar;

            try
            {
                sqcon.Open();
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                string _result = "";
                for (Exception t = ex; t != null; t = t.InnerException)
                    _result = _result + t.Message + Environment.NewLine;

                sqcon.Close();
                sqcon.Dispose();
                result = false;
                throw new Exception(_result);
            }
            finally
            {
                sqcon.Close();
                sqcon.Dispose();
            }

            return result;
        }

        /// <summary>
        /// Loads the grades of one monitoring as a typed list and marks each Unchanged. Sequence,
        /// Weight, CreationUtcDate and GlobalId are non-nullable reads that throw on NULL.
        /// </summary>
        protected List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringGrade> GetDiseaseMonitoringGrades(int DiseaseMonitoringId, Database objDB)
        {
            List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringGrade> listDiseaseMonitoringGrades = new List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringGrade>();
            if (objDB == null)
            {
                objDB = new SqlDatabase(this.stringConnection);
            }
            // Only grades whose _Deleted is NULL are loaded, so grades marked deleted never reach
            // the entity.
            using (DbCommand Command = objDB.GetSqlStringCommand("SELECT * FROM TblDiseaseMonitoringGrades WHERE DiseaseMonitoringId = @DiseaseMonitoringId AND _Deleted is NULL"))
            {
                objDB.AddInParameter(Command, "DiseaseMonitoringId", DbType.Int32, DiseaseMonitoringId);
                DataSet data = objDB.ExecuteDataSet(Command);

                if (data.Tables.Count > 0)
                {
                    DataTable SelectedData = new DataTable("data");
                    listDiseaseMonitoringGrades = data.Tables[0].AsEnumerable().Select(
                        dr => new JalriNo.Domain.Farming.Entities.DiseaseMonitoringGrade
                        {
                            Id = dr.Field<int>("DiseaseMonitoringGradeId").ToString(),
                            DiseaseMonitoringId = dr.Field<int>("DiseaseMonitoringId"),
                            Sequence = dr.Field<int>("Sequence"),
                            Weight = dr.Field<decimal>("Weight"),
                            Name = dr.Field<string>("Name"),
                            CreationUser = dr.Field<string>("CreationUser"),
                            CreationUtcDate = dr.Field<DateTime>("CreationUtcDate"),
                            ModificationUtcDate = dr.Field<DateTime?>("ModificationUtcDate"),
                            ModificationUser = dr.Field<string>("ModificationUser"),
                            Deleted = dr.Field<DateTime?>("_Deleted"),
                            DeletionUtcDate = dr.Field<DateTime?>("DeletionUtcDate"),
                            ObjectState = (int)ObjectState.Unchanged,
                            GlobalId = dr.Field<Guid>("GlobalId")
                        }).ToList();

                }
            }


            return listDiseaseMonitoringGrades;
        }

        /// <summary>
        /// Loads the disease monitoring records of a land area, sending the id as a string
        /// parameter. It then loads their sub-records with one extra query per record, reusing the
        /// same Database.
        /// </summary>
        protected List<TEntity> GetDiseaseMonitoringRecords(String landAreaId, Database objDB)
        {
            List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringRecord> result = new List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringRecord>();

            if (objDB == null)
            {
                objDB = new SqlDatabase(this.stringConnection);
            }
            using (DbCommand Command = objDB.GetSqlStringCommand("SELECT * FROM tblDiseaseMonitoringRecords where LandAreaId = @LandAreaId"))
            {
                objDB.AddInParameter(Command, "LandAreaId", DbType.String, landAreaId);
                DataSet data = objDB.ExecuteDataSet(Command);

                if (data.Tables.Count > 0)
                {
                    DataTable SelectedData = new DataTable("data");
                    result = data.Tables[0].AsEnumerable().Select(
                        dr => new JalriNo.Domain.Farming.Entities.DiseaseMonitoringRecord
                        {
                            Id = dr.Field<int>("DiseaseMonitoringRecordId").ToString(),
                            DiseaseMonitoringId = dr.Field<int?>("DiseaseMonitoringId"),
                            Sequence = dr.Field<int?>("Sequence"),
                            RecordedUtcDate = dr.Field<DateTime?>("RecordedUtcDate"),
                            CreationUtcDate = dr.Field<DateTime>("CreationUtcDate"),
                            DiseaseId = dr.Field<int?>("DiseaseId"),
                            DiseaseMonitoringGradeId = dr.Field<int?>("DiseaseMonitoringGradeId"),
                            LandAreaId = dr.Field<int?>("LandAreaId"),
                            FlowerTypeId = dr.Field<int?>("FlowerTypeId"),
                            FlowerVarietyId = dr.Field<int?>("FlowerVarietyId"),
                            MonitoringDeviceItemId = dr.Field<int?>("MonitoringDeviceItemId"),
                            Qty = dr.Field<decimal>("Qty"),
                            Closed = dr.Field<DateTime?>("Closed"),
                            Clean = dr.Field<bool>("Clean"),
                            ModificationUtcDate = dr.Field<DateTime?>("ModificationUtcDate"),
                            DeletionUtcDate = dr.Field<DateTime?>("DeletionUtcDate"),
                            ApplicationInstanceId = dr.Field<Guid>("ApplicationInstanceId"),
                            Identifier = dr.Field<Guid>("Identifier"),
                            DiseaseMonitoringSubRecords = new List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringSubRecord>()
                        }).ToList();

                }

                // result.ToList() walks a copy of the list, but the records themselves are shared,
                // so assigning their sub-records changes the returned items.
                if(result.Count > 0)
                {
                    foreach(JalriNo.Domain.Farming.Entities.DiseaseMonitoringRecord diseaseMonitoringRecords in result.ToList())
                    {
                        diseaseMonitoringRecords.DiseaseMonitoringSubRecords = new List<Domain.Farming.Entities.DiseaseMonitoringSubRecord>();
                        diseaseMonitoringRecords.DiseaseMonitoringSubRecords = GetDiseaseMonitoringSubRecords(diseaseMonitoringRecords.Id, objDB);
                    }
                }

            }
            return result as List<TEntity>;
        }

        /// <summary>
        /// Loads the sub-records of one record. RecordedUtcDate is read as a non-nullable DateTime
        /// and then wrapped, so a NULL in that column throws InvalidCastException even though the
        /// property is nullable.
        /// </summary>
        protected List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringSubRecord> GetDiseaseMonitoringSubRecords(String recordId, Database objDB)
        {
            List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringSubRecord> result = new List<JalriNo.Domain.Farming.Entities.DiseaseMonitoringSubRecord>();

            if (objDB == null)
            {
                objDB = new SqlDatabase(this.stringConnection);
            }
            using(DbCommand Command = objDB.GetSqlStringCommand("SELECT * FROM tblDiseaseMonitoringSubRecords Where DiseaseMonitoringRecordId = @DiseaseMonitoringRecordId"))
            {
                objDB.AddInParameter(Command, "DiseaseMonitoringRecordId", DbType.String, recordId);
                DataSet data = objDB.ExecuteDataSet(Command);

                if(data.Tables.Count > 0)
                {
                    DataTable SelectedData = new DataTable("data");
                    result = data.Tables[0].AsEnumerable().Select(
                        dr => new JalriNo.Domain.Farming.Entities.DiseaseMonitoringSubRecord
                        {
                            Id = dr.Field<int>("DiseaseMonitoringSubRecordId").ToString(),
                            DiseaseMonitoringRecordId = dr.Field<int>("DiseaseMonitoringRecordId"),
                            Sequence = dr.Field<int?>("Sequence"),
                            SubItem = dr.Field<string>("SubItem"),
                            RecordedUtcDate = new DateTime?(dr.Field<DateTime>("RecordedUtcDate")),
                            CreationUtcDate = dr.Field<DateTime>("CreationUtcDate"),
                            DiseaseId = dr.Field<int?>("DiseaseId"),
                            DiseaseMonitoringGradeId = dr.Field<int?>("DiseaseMonitoringGradeId"),
                            Qty = dr.Field<decimal>("Qty"),
                            Closed = dr.Field<DateTime?>("Closed"),
                            Clean = dr.Field<bool>("Clean"),
                            ModificationUtcDate = dr.Field<DateTime?>("ModificationUtcDate"),
                            DeletionUtcDate = dr.Field<DateTime?>("DeletionUtcDate"),
                            Identifier = dr.Field<Guid>("Identifier"),
                            RecordIdentifier = dr.Field<Guid>("RecordIdentifier")
                        }).ToList();
                       
                }
            }

                return result;
        }

        /// <summary>
        /// A null flowerTypeId loads every flower type disease; any other value filters on
        /// FlowerTypeId. FlowerTypeId and DiseaseId are non-nullable reads.
        /// </summary>
        protected List<TEntity> GetFlowerTypesDiseases(String flowerTypeId, Database objDB)
        {
            List<JalriNo.Domain.Farming.Entities.FlowerTypesDisease> result = new List<JalriNo.Domain.Farming.Entities.FlowerTypesDisease>();

            if (objDB == null)
            {
                objDB = new SqlDatabase(this.stringConnection);
            }

            DbCommand Command = null;

            // The command is built before the using block, so both branches share one disposal,
            // and the list is returned from inside it.
            if(flowerTypeId == null)
            {
                Command = objDB.GetSqlStringCommand("SELECT * FROM TblFlowerTypesDiseases");
            }
            else
            {
                Command = objDB.GetSqlStringCommand("SELECT * FROM TblFlowerTypesDiseases Where FlowerTypeId = @FlowerTypeId");
                objDB.AddInParameter(Command, "FlowerTypeId", DbType.String, flowerTypeId);
            }

            using (Command)
            {
                DataSet data = objDB.ExecuteDataSet(Command);

                if (data.Tables.Count > 0)
                {
                    DataTable SelectedData = new DataTable("data");
                    result = data.Tables[0].AsEnumerable().Select(
                        dr => new JalriNo.Domain.Farming.Entities.FlowerTypesDisease
                        {
                            Id = dr.Field<int>("FlowerTypeDiseaseId").ToString(),
                            FlowerTypeId = dr.Field<int>("FlowerTypeId"),
                            DiseaseId = dr.Field<int>("DiseaseId"),
                            CreationUtcDate = dr.Field<DateTime>("CreationUtcDate"),
                            CreationUser = dr.Field<string>("CreationUser"),
                            ModificationUtcDate = dr.Field<DateTime?>("ModificationUtcDate"),
                            ModificationUser = dr.Field<string>("ModificationUser"),
                            Deleted = dr.Field<DateTime?>("_Deleted"),
                            DeletionUtcDate = dr.Field<DateTime?>("DeletionUtcDate"),
                            GlobalId = dr.Field<Guid?>("GlobalId"),
                            GlobalModificationUtcDate = dr.Field<DateTime?>("GlobalModificationUtcDate"),
                        }).ToList();

                }
                return result as List<TEntity>;
            }
        }

        /// <summary>
        /// Computes the next key for a table as MAX(key) + 1, or 1 for an empty table; a largest
        /// key of 41 gives 42. The table and key names are joined into the SQL text, so they must
        /// be existing identifiers. The method returns -1 only if no row comes back.
        /// </summary>
        private int GetMaxIdEntity(String entity, string PrimaryKey, Database objDB)
        {
            int result = -1;
            if (objDB == null)
            {
                objDB = new SqlDatabase(this.stringConnection);
            }
            using (DbCommand Command = objDB.GetSqlStringCommand("SELECT CASE WHEN MAX(" + PrimaryKey + ") IS NULL THEN 1 ELSE MAX(" + PrimaryKey + ") +1 END MaxId FROM " + entity))
            {

                IDataReader reader = objDB.ExecuteReader(Command);
                while (reader.Read())
                {
                    result = reader.GetInt32(0);
                }
                reader.Close();
            }
            return result;
        }

        /// <summary>
        /// Salva las Areas de Cosecha Muestro
        /// </summary>
        /// <param name="item"></param>
        /// <param name="objDB"></param>
        /// <param name="transaction"></param>
        protected void SavePlantingAreasSamples(TEntity item, Database objDB, DbTransaction transaction)
        {
            // Inserts or updates a sample and then saves each population under the sample's key,
            // all in the caller's transaction. ColorId and Code are sent as DBNull when null, and
            // a non-null ColorId must parse as an integer. The update sends no SysColorId,
            // CreationUser or CreationUtcDateTime, only the ids, sequence, code, dates and
            // _Deleted.
            int plantingAreaSampleId = 0;
            JalriNo.Domain.Farming.Entities.PlantingAreaSample entity = item as JalriNo.Domain.Farming.Entities.PlantingAreaSample;
            if (entity.Id == "-1")
            {
                //Inserta en las tablas.
                using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SavePlantingAreasSamples"))
                {
                    //insert al principal
                    objDB.AddInParameter(CommandInsert, "PlantingAreaId", DbType.Int32, Int32.Parse(entity.PlantingAreaId));
                    objDB.AddInParameter(CommandInsert, "SysColorId", DbType.Int32, entity.ColorId == null ? DBNull.Value : (object)Int32.Parse(entity.ColorId));
                    objDB.AddInParameter(CommandInsert, "Sequence", DbType.Int32, entity.Sequence);
                    objDB.AddInParameter(CommandInsert, "Code", DbType.String, (entity.Code != null ? (object)entity.Code : DBNull.Value));
                    objDB.AddInParameter(CommandInsert, "CreationUser", DbType.String, entity.CreationUser);
                    objDB.AddInParameter(CommandInsert, "CreationUtcDateTime", DbType.DateTime, entity.CreationUtcDateTime);
                    objDB.AddInParameter(CommandInsert, "StartDate", DbType.Date, entity.StartDate);
                    objDB.AddInParameter(CommandInsert, "EndDate", DbType.Date, !entity.EndDate.HasValue ? DBNull.Value : (object)entity.EndDate);
                    objDB.AddInParameter(CommandInsert, "_Deleted", DbType.DateTime, !entity.Deleted.HasValue ? DBNull.Value : (object)entity.Deleted);
                    plantingAreaSampleId = Convert.ToInt32(objDB.ExecuteScalar(CommandInsert, transaction));
                }
            }
            else
            {
                using (DbCommand CommandUpdate = objDB.GetStoredProcCommand("UpdatePlantingAreasSamples"))
                {
                    objDB.AddInParameter(CommandUpdate, "PlantingAreaSampleId", DbType.Int32, Int32.Parse(((Domain.Core.Entities.Entity)entity).Id));
                    objDB.AddInParameter(CommandUpdate, "PlantingAreaId", DbType.Int32, Int32.Parse(entity.PlantingAreaId));
                    objDB.AddInParameter(CommandUpdate, "Sequence", DbType.Int32, entity.Sequence);
                    objDB.AddInParameter(CommandUpdate, "Code", DbType.String, (entity.Code != null ? (object)entity.Code : DBNull.Value));
                    objDB.AddInParameter(CommandUpdate, "StartDate", DbType.Date, entity.StartDate);
                    objDB.AddInParameter(CommandUpdate, "EndDate", DbType.Date, !entity.EndDate.HasValue ? DBNull.Value : (object)entity.EndDate);
                    objDB.AddInParameter(CommandUpdate, "_Deleted", DbType.DateTime, !entity.Deleted.HasValue ? DBNull.Value : (object)entity.Deleted);
                    objDB.ExecuteNonQuery(CommandUpdate, transaction);
                    plantingAreaSampleId = Int32.Parse(((Domain.Core.Entities.Entity)entity).Id);
                }
            }

            //Insert las poblaciones de las areas de cosecha muestreos
            if (entity.PlantingAreaSamplePopulations != null)
            {
                // Each population is pointed at the sample key, which for a new sample is the one
                // the insert just returned.
                foreach (JalriNo.Domain.Farming.Entities.PlantingAreaSamplePopulation plantingAreaSamplePopulation in entity.PlantingAreaSamplePopulations)
                {
                    plantingAreaSamplePopulation.PlantingAreaSampleId = plantingAreaSampleId.ToString();
                    SavePlantingAreasSamplePopulation(plantingAreaSamplePopulation, objDB, transaction);
                }
            }

        }

        /// <summary>
        /// Salva las Areas de Poblaciones 
        /// </summary>
        /// <param name="plantingAreaSamplePopulation"></param>
        /// <param name="objDB"></param>
        /// <param name="transaction"></param>
        protected void SavePlantingAreasSamplePopulation(JalriNo.Domain.Farming.Entities.PlantingAreaSamplePopulation plantingAreaSamplePopulation, Database objDB, DbTransaction transaction)
        {
            // "-1" inserts and any other Id updates by the parsed Id; nothing is returned.
            // PlantingAreaSampleId must hold an integer string, which SavePlantingAreasSamples
            // sets first. PlantingAreaId is handed to the Int32 parameter as given.
            if (((Domain.Core.Entities.Entity)plantingAreaSamplePopulation).Id == "-1")
            {
                //Inserta en las tablas.
                using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SavePlantingAreasSamplePopulation"))
                {
                    //insert al principal
                    objDB.AddInParameter(CommandInsert, "PlantingAreaSampleId", DbType.Int32, Int32.Parse(plantingAreaSamplePopulation.PlantingAreaSampleId));
                    objDB.AddInParameter(CommandInsert, "PlantingAreaId", DbType.Int32, plantingAreaSamplePopulation.PlantingAreaId);
                    objDB.AddInParameter(CommandInsert, "CreationUser", DbType.String, plantingAreaSamplePopulation.CreationUser);
                    objDB.AddInParameter(CommandInsert, "CreationUtcDateTime", DbType.DateTime, plantingAreaSamplePopulation.CreationUtcDateTime);
                    objDB.AddInParameter(CommandInsert, "StartDate", DbType.Date, plantingAreaSamplePopulation.StartDate);
                    objDB.AddInParameter(CommandInsert, "EndDate", DbType.Date, !plantingAreaSamplePopulation.EndDate.HasValue ? DBNull.Value : (object)plantingAreaSamplePopulation.EndDate);
                    objDB.AddInParameter(CommandInsert, "_Deleted", DbType.DateTime, !plantingAreaSamplePopulation.Deleted.HasValue ? DBNull.Value : (object)plantingAreaSamplePopulation.Deleted);
                    objDB.ExecuteNonQuery(CommandInsert, transaction);
                }
            }
            else
            {
                using (DbCommand CommandUpdate = objDB.GetStoredProcCommand("UpdatePlantingAreasSamplePopulation"))
                {
                    objDB.AddInParameter(CommandUpdate, "PlantingAreaSamplePopulationId", DbType.Int32, Int32.Parse(((Domain.Core.Entities.Entity)plantingAreaSamplePopulation).Id));
                    objDB.AddInParameter(CommandUpdate, "PlantingAreaSampleId", DbType.Int32, Int32.Parse(plantingAreaSamplePopulation.PlantingAreaSampleId));
                    objDB.AddInParameter(CommandUpdate, "PlantingAreaId", DbType.Int32, plantingAreaSamplePopulation.PlantingAreaId);
                    objDB.AddInParameter(CommandUpdate, "StartDate", DbType.Date, plantingAreaSamplePopulation.StartDate);
                    objDB.AddInParameter(CommandUpdate, "EndDate", DbType.Date, !plantingAreaSamplePopulation.EndDate.HasValue ? DBNull.Value : (object)plantingAreaSamplePopulation.EndDate);
                    objDB.AddInParameter(CommandUpdate, "_Deleted", DbType.DateTime, !plantingAreaSamplePopulation.Deleted.HasValue ? DBNull.Value : (object)plantingAreaSamplePopulation.Deleted);
                    objDB.ExecuteNonQuery(CommandUpdate, transaction);
                }
            }

        }

        /// <summary>
        /// Runs RemovePlantingAreasSamples for one planting area and one sample inside the caller's
        /// transaction. Both string ids are parsed first, so a non-numeric id throws before
        /// anything runs.
        /// </summary>
        protected void RemovePilotBeds(string PlantingAreaId, string PlantingSampleId, Database objDB, DbTransaction transaction)
        {
            using (DbCommand Command = objDB.GetStoredProcCommand("RemovePlantingAreasSamples"))
            {
                objDB.AddInParameter(Command, "PlantingAreaId", DbType.Int32, Int32.Parse(PlantingAreaId));
                objDB.AddInParameter(Command, "PlantingSampleId", DbType.Int32, Int32.Parse(PlantingSampleId));
                objDB.ExecuteNonQuery(Command, transaction);
            }
        }

        /// <summary>
        /// Uses a HomogeneousBed as a filter and returns the matching beds from GetHomogeneousBeds.
        /// Each row's integer ids become strings. Active, an integer column, becomes true for any
        /// non-zero value. The method creates its own Database and closes the connection after the
        /// last row.
        /// </summary>
        public List<JalriNo.Domain.Farming.Entities.HomogeneousBed> GetHomogeneousBeds(JalriNo.Domain.Farming.Entities.HomogeneousBed homogeneousBed)
        {
            List<JalriNo.Domain.Farming.Entities.HomogeneousBed> result = new List<JalriNo.Domain.Farming.Entities.HomogeneousBed>();
            SqlDatabase objDB = new SqlDatabase(this.stringConnection);

            using (DbCommand Command = objDB.GetStoredProcCommand("GetHomogeneousBeds"))
            {
                // Int32.Parse throws for a null or non-numeric filter value before any query runs;
                // BlockId is sent as text instead.
                objDB.AddInParameter(Command, "FlowerVarietyId", DbType.Int32, Int32.Parse(homogeneousBed.FlowerVarietyId));
                objDB.AddInParameter(Command, "PlantingCalendarWeekId", DbType.Int32, Int32.Parse(homogeneousBed.PlantingCalendarWeekId));
                objDB.AddInParameter(Command, "BlockId", DbType.String, homogeneousBed.BlockId);
                objDB.AddInParameter(Command, "PlantingAreaIdPilot", DbType.Int32, Int32.Parse(homogeneousBed.PlantingAreaId));
                IDataReader reader = objDB.ExecuteReader(Command);

                int colLandAreaId = 0;
                int colPlantingParentId = 0;
                int colPlantingAreaId = 0;
                int colPopulationId = 0;
                int colFullCode = 0;
                int colActive = 0;

                while (reader.Read())
                {
                    colLandAreaId = reader.GetOrdinal("LandAreaId");
                    colPlantingParentId = reader.GetOrdinal("PlantingParentId");
                    colPlantingAreaId = reader.GetOrdinal("PlantingAreaId");
                    colPopulationId = reader.GetOrdinal("PlantingAreaSamplePopulationId");
                    colFullCode = reader.GetOrdinal("FullCode");
                    colActive = reader.GetOrdinal("Active");

                    result.Add(new JalriNo.Domain.Farming.Entities.HomogeneousBed
                    {
                        LandAreaId = reader.GetInt32(colLandAreaId).ToString(),
                        PlantingParentId = reader.GetInt32(colPlantingParentId).ToString(),
                        PlantingAreaId = reader.GetInt32(colPlantingAreaId).ToString(),
                        PlantingAreaSamplePopulationId = reader.GetInt32(colPopulationId).ToString(),
                        FullCode = reader.GetString(colFullCode),
                        Active = Convert.ToBoolean(reader.GetInt32(colActive))
                    });
                }

                Command.Connection.Close(); Command.Dispose();
            }

            return result;
        }

        /// <summary>
        /// Obtiene las Poblaciones de un Area de Cosecha Muestreo
        /// </summary>
        /// <param name="plantingAreaSampleId"></param>
        /// <param name="objDB"></param>
        /// <returns></returns>
        protected List<JalriNo.Domain.Farming.Entities.PlantingAreaSamplePopulation> GetPlantingAreasSamplePopulationByPlantingAreaSampleId(int plantingAreaSampleId, Database objDB)
        {
            // objDB has no null check, so callers must pass a Database; GetPlantingAreasSamples
            // passes the one it created. The reader is closed here, but the connection is left to
            // the caller. CreationUser, FullCode and StartDate must not be NULL.
            List<JalriNo.Domain.Farming.Entities.PlantingAreaSamplePopulation> result = new List<JalriNo.Domain.Farming.Entities.PlantingAreaSamplePopulation>();

            using (DbCommand Command = objDB.GetStoredProcCommand("GetPlantingAreasSamplePopulationByPlantingAreaSampleId"))
            {
                objDB.AddInParameter(Command, "PlantingAreaSampleId", DbType.Int32, plantingAreaSampleId);
                IDataReader reader = objDB.ExecuteReader(Command);

                int colId = 0;
                int colParent = 0;
                int colArea = 0;
                int colCreationUser = 0;
                int colCreationUtcDateTime = 0;
                int colStartDate = 0;
                int colEndDate = 0;
                int colDeleted = 0;
                int colFullCode = 0;

                while (reader.Read())
                {
                    colId = reader.GetOrdinal("PlantingAreaSamplePopulationId");
                    colParent = reader.GetOrdinal("PlantingAreaSampleId");
                    colArea = reader.GetOrdinal("PlantingAreaId");
                    colCreationUser = reader.GetOrdinal("CreationUser");
                    colCreationUtcDateTime = reader.GetOrdinal("CreationUtcDateTime");
                    colStartDate = reader.GetOrdinal("StartDate");
                    colEndDate = reader.GetOrdinal("EndDate");
                    colDeleted = reader.GetOrdinal("_Deleted");
                    colFullCode = reader.GetOrdinal("FullCode");

                    result.Add(new JalriNo.Domain.Farming.Entities.PlantingAreaSamplePopulation
                    {
                        Id = reader.GetInt32(colId).ToString(),
                        PlantingAreaSampleId = reader.GetInt32(colParent).ToString(),
                        PlantingAreaId = reader.GetInt32(colArea).ToString(),
                        CreationUser = reader.GetString(colCreationUser),
                        CreationUtcDateTime = reader.GetDateTime(colCreationUtcDateTime),
                        StartDate = reader.GetDateTime(colStartDate),
                        EndDate = reader.IsDBNull(colEndDate) ? (DateTime?)null : reader.GetDateTime(colEndDate),
                        Deleted = reader.IsDBNull(colDeleted) ? (DateTime?)null : reader.GetDateTime(colDeleted),
                        FullCode = reader.GetString(colFullCode)
                    });
                }
                reader.Close();
            }

            return result;
        }

        /// <summary>
        /// Obtiene los Area de Cosecha Muestreador
        /// </summary>
        /// <param name="plantingAreaId"></param>
        /// <returns></returns>
        protected List<TEntity> GetPlantingAreasSamples(int plantingAreaId)
        {

            // Loads the samples of one planting area. For each row it loads that sample's
            // populations with a further query on the same Database while this reader is still
            // open, so n samples cost n + 1 queries. The connection is closed after the last row.
            List<JalriNo.Domain.Farming.Entities.PlantingAreaSample> result = new List<JalriNo.Domain.Farming.Entities.PlantingAreaSample>();

            SqlDatabase objDB = new SqlDatabase(this.stringConnection);

            using (DbCommand Command = objDB.GetStoredProcCommand("GetPlantingAreasSamples"))
            {
                objDB.AddInParameter(Command, "PlantingAreaId", DbType.Int32, plantingAreaId);
                IDataReader reader = objDB.ExecuteReader(Command);

                int colId = 0;
                int colPlantingId = 0;
                int colSequence = 0;
                int colCode = 0;
                int colCreationUser = 0;
                int colCreationUtcDateTime = 0;
                int colStartDate = 0;
                int colEndDate = 0;
                int colDeleted = 0;

                while (reader.Read())
                {

                    colId = reader.GetOrdinal("PlantingAreaSampleId");
                    colPlantingId = reader.GetOrdinal("PlantingAreaId");
                    colSequence = reader.GetOrdinal("Sequence");
                    colCode = reader.GetOrdinal("Code");
                    colCreationUser = reader.GetOrdinal("CreationUser");
                    colCreationUtcDateTime = reader.GetOrdinal("CreationUtcDateTime");
                    colStartDate = reader.GetOrdinal("StartDate");
                    colEndDate = reader.GetOrdinal("EndDate");
                    colDeleted = reader.GetOrdinal("_Deleted");
                    // Populations for this sample are fetched before the next sample row is read;
                    // Code may be NULL, while CreationUser and StartDate may not.
                    result.Add(new JalriNo.Domain.Farming.Entities.PlantingAreaSample
                    {
                        Id = reader.GetInt32(colId).ToString(),
                        PlantingAreaId = reader.GetInt32(colPlantingId).ToString(),
                        Sequence = reader.GetInt32(colSequence),
                        Code = reader.IsDBNull(colCode) ? null : reader.GetString(colCode),
                        CreationUser = reader.GetString(colCreationUser),
                        CreationUtcDateTime = reader.GetDateTime(colCreationUtcDateTime),
                        StartDate = reader.GetDateTime(colStartDate),
                        EndDate = reader.IsDBNull(colEndDate) ? (DateTime?)null : reader.GetDateTime(colEndDate),
                        Deleted = reader.IsDBNull(colDeleted) ? (DateTime?)null : reader.GetDateTime(colDeleted),
                        PlantingAreaSamplePopulations = GetPlantingAreasSamplePopulationByPlantingAreaSampleId(reader.GetInt32(colId), objDB)
                    });
                }

                Command.Connection.Close(); Command.Dispose();
            }

            return result as List<TEntity>;
        }

        /// <summary>
        /// Obtiene el maximo color usado Area de Cosecha Muestreador
        /// </summary>
        /// <param name="objDB"></param>
        /// <param name="blockId"></param>
        /// <returns></returns>
        public int GetPlantingAreasSamplesColorMax(Database objDB, int blockId)
        {
            // Returns the PlantingAreasSamplesMaxColor value of the last row for a block, or 0
            // when no row comes back. objDB must not be null, and a NULL value makes GetInt32
            // throw.
            int result = 0;

            using (DbCommand Command = objDB.GetStoredProcCommand("GetPlantingAreasSamplesColorMax"))
            {
                objDB.AddInParameter(Command, "BlockId", DbType.Int32, blockId);
                IDataReader reader = objDB.ExecuteReader(Command);

                int Column = 0;

                while (reader.Read())
                {
                    Column = reader.GetOrdinal("PlantingAreasSamplesMaxColor");
                    result = reader.GetInt32(Column);
                }
                reader.Close();
            }

            return result;
        }

        /// <summary>
        /// Obtiene el ID de Color posterior al usado en el Bloque en curso
        /// </summary>
        /// <param name="objDB"></param>
        /// <param name="sequence"></param>
        /// <returns></returns>
        public int? GetColorIdNext(Database objDB, int sequence)
        {
            // Returns SysColorIdNext for the given sequence, or null when the procedure returns no
            // row or returns NULL. objDB must not be null.
            int? result = null;

            using (DbCommand Command = objDB.GetStoredProcCommand("GetColorIdNext"))
            {
                objDB.AddInParameter(Command, "Sequence", DbType.Int32, sequence);
                IDataReader reader = objDB.ExecuteReader(Command);

                int Column = 0;

                while (reader.Read())
                {
                    Column = reader.GetOrdinal("SysColorIdNext");
                    result = reader.IsDBNull(Column) ? (int?)null : reader.GetInt32(Column);
                }
                reader.Close();
            }

            return result;
        }

        /// <summary>
        /// Always inserts a batch, with no check on Id, and returns the key from ExecuteScalar;
        /// only Sequence and PlantingDate are sent.
        /// </summary>
        protected int SavePlantingBatchs(TEntity item, Database objDB, DbTransaction transaction)
        {
            int plantingBatchId = 0;
            JalriNo.Domain.Farming.Entities.PlantingBatch entity = item as JalriNo.Domain.Farming.Entities.PlantingBatch;

            using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SavePlantingBatchs"))
            {
                objDB.AddInParameter(CommandInsert, "Sequence", DbType.Int32, entity.Sequence);
                objDB.AddInParameter(CommandInsert, "PlantingDate", DbType.Date, entity.PlantingDate);
                plantingBatchId = Convert.ToInt32(objDB.ExecuteScalar(CommandInsert, transaction));
            }

            return plantingBatchId;
        }

        /// <summary>
        /// Returns the Sequence of the last row the procedure returns, or 0 when there is none.
        /// objDB must not be null, and a NULL Sequence throws in GetInt32.
        /// </summary>
        public int GetPlantingBatchsMaxSequence(Database objDB)
        {
            int result = 0;

            using (DbCommand Command = objDB.GetStoredProcCommand("GetPlantingBatchsMaxSequence"))
            {
                IDataReader reader = objDB.ExecuteReader(Command);

                int Column = 0;

                while (reader.Read())
                {
                    Column = reader.GetOrdinal("Sequence");
                    result = reader.GetInt32(Column);
                }
                reader.Close();
            }

            return result;
        }

        #region Save PlantingArea

        /// <summary>
        /// Salva el Area de Cosecha
        /// </summary>
        /// <param name="item"></param>
        /// <param name="objDB"></param>
        /// <param name="transaction"></param>
        protected int SavePlantingArea(TEntity item, Database objDB, DbTransaction transaction)
        {
            // Accepts a planting area only when the repository itself was created for
            // PlantingArea. Otherwise it throws NotImplementedException naming TEntity, even when
            // item is a PlantingArea.
            int result = 0;
            if (currentType is JalriNo.Domain.Farming.Entities.PlantingArea)
            {
                // The argument's static type is PlantingArea, and there is no implicit conversion
                // from it to TEntity. This call therefore binds to the PlantingArea overload below
                // rather than back to this method.
                result = SavePlantingArea(item as JalriNo.Domain.Farming.Entities.PlantingArea, objDB, transaction);

            }
            else { throw new NotImplementedException("Method not Implemented for entity: " + System.Activator.CreateInstance<TEntity>().GetType().Name); }

            return result;
        }

        /// <summary>
        /// Salva el Area de Cosecha
        /// </summary>
        /// <param name="item"></param>
        /// <param name="objDB"></param>
        /// <param name="transaction"></param>
        protected int SavePlantingArea(JalriNo.Domain.Farming.Entities.PlantingArea item, Database objDB, DbTransaction transaction)
        {
            // Inserts or updates one planting area and then saves its properties under the
            // resulting key in the same transaction. The update sends the same columns as the
            // insert except CreationUser, plus PlantingAreaId.
            int plantingAreaId = 0;

            JalriNo.Domain.Farming.Entities.PlantingArea entity = item;
            if (entity.Id == "-1")
            {
                //Inserta en las tablas.
                using (DbCommand CommandInsert = objDB.GetStoredProcCommand("SavePlantingAreas"))
                {
                    //insert al principal
                    objDB.AddInParameter(CommandInsert, "LandAreaId", DbType.Int32, Int32.Parse(entity.LandAreaId));
                    // String ids are parsed only when non-null. For example, a null SeasonId is
                    // sent as DBNull, "12" as 12, and non-numeric text throws FormatException
                    // before the procedure runs. LandAreaId has no null guard and must always
                    // parse.
                    objDB.AddInParameter(CommandInsert, "FlowerVarietyId", DbType.Int32, entity.FlowerVarietyId == null ? DBNull.Value : (object)Int32.Parse(entity.FlowerVarietyId));
                    objDB.AddInParameter(CommandInsert, "Generation", DbType.Int32, !entity.Generation.HasValue ? DBNull.Value : (object)entity.Generation);
                    objDB.AddInParameter(CommandInsert, "PlantingBatchId", DbType.Int32, entity.PlantingBatchId == null ? DBNull.Value : (object)Int32.Parse(entity.PlantingBatchId));
                    objDB.AddInParameter(CommandInsert, "QuantityPlanted", DbType.Decimal, entity.QuantityPlanted);
                    objDB.AddInParameter(CommandInsert, "QuantityRemoved", DbType.Decimal, entity.QuantityRemoved);
                    objDB.AddInParameter(CommandInsert, "PlantingDate", DbType.Date, !entity.PlantingDate.HasValue ? DBNull.Value : (object)entity.PlantingDate);
                    objDB.AddInParameter(CommandInsert, "RemovingDate", DbType.Date, !entity.RemovingDate.HasValue ? DBNull.Value : (object)entity.RemovingDate);
                    objDB.AddInParameter(CommandInsert, "SeasonId", DbType.Int32, entity.SeasonId == null ? DBNull.Value : (object)Int32.Parse(entity.SeasonId));
                    objDB.AddInParameter(CommandInsert, "RemovingCauseId", DbType.Int32, entity.RemovingCauseId == null ? DBNull.Value : (object)Int32.Parse(entity.RemovingCauseId));
                    objDB.AddInParameter(CommandInsert, "CreationUser", DbType.String, entity.CreationUser);
                    objDB.AddInParameter(CommandInsert, "OwnerEmployeeId", DbType.Int32, entity.OwnerEmployeeId == null ? DBNull.Value : (object)Int32.Parse(entity.OwnerEmployeeId));
                    objDB.AddInParameter(CommandInsert, "OriginVendorId", DbType.Int32, entity.OriginVendorId == null ? DBNull.Value : (object)Int32.Parse(entity.OriginVendorId));
                    objDB.AddInParameter(CommandInsert, "IsPartial", DbType.Byte, entity.IsPartial);
                    objDB.AddInParameter(CommandInsert, "Notes", DbType.String, entity.Notes);
                    objDB.AddInParameter(CommandInsert, "_ParentId", DbType.Int32, entity.ParentId == null ? DBNull.Value : (object)Int32.Parse(entity.ParentId));
                    objDB.AddInParameter(CommandInsert, "_Children", DbType.Int32, entity.Children);
                    objDB.AddInParameter(CommandInsert, "_Level", DbType.Int32, entity.Level);
                    objDB.AddInParameter(CommandInsert, "_Deleted", DbType.DateTime, !entity.Deleted.HasValue ? DBNull.Value : (object)entity.Deleted);
                    objDB.AddInParameter(CommandInsert, "GlobalId", DbType.Guid, !entity.GlobalId.HasValue ? DBNull.Value : (object)entity.GlobalId);
                    objDB.AddInParameter(CommandInsert, "GlobalModificationUtcDate", DbType.DateTime, !entity.GlobalModificationUtcDate.HasValue ? DBNull.Value : (object)entity.GlobalModificationUtcDate);
                    objDB.AddInParameter(CommandInsert, "FlowerTypeId", DbType.Int32, entity.TypeId == null ? DBNull.Value : (object)Int32.Parse(entity.TypeId));
                    objDB.AddInParameter(CommandInsert, "PlantingTypeId", DbType.Int32, entity.PlantingTypeId == null ? DBNull.Value : (object)Int32.Parse(entity.PlantingTypeId));
                    objDB.AddInParameter(CommandInsert, "SeasonYear", DbType.Int32, entity.SeasonYear == null ? DBNull.Value : (object)Int32.Parse(entity.SeasonYear));
                    // The scalar returned by the insert is the new key that the properties below
                    // are attached to.
                    plantingAreaId = Convert.ToInt32(objDB.ExecuteScalar(CommandInsert, transaction));

                }
            }
            else
            {
                using (DbCommand CommandUpdate = objDB.GetStoredProcCommand("UpdatePlantingAreas"))
                {
                    objDB.AddInParameter(CommandUpdate, "PlantingAreaId", DbType.Int32, Int32.Parse(((Domain.Core.Entities.Entity)entity).Id));
                    objDB.AddInParameter(CommandUpdate, "LandAreaId", DbType.Int32, Int32.Parse(entity.LandAreaId));
                    objDB.AddInParameter(CommandUpdate, "FlowerVarietyId", DbType.Int32, entity.FlowerVarietyId == null ? DBNull.Value : (object)Int32.Parse(entity.FlowerVarietyId));
                    objDB.AddInParameter(CommandUpdate, "Generation", DbType.Int32, !entity.Generation.HasValue ? DBNull.Value : (object)entity.Generation);
                    objDB.AddInParameter(CommandUpdate, "PlantingBatchId", DbType.Int32, entity.PlantingBatchId == null ? DBNull.Value : (object)Int32.Parse(entity.PlantingBatchId));
                    objDB.AddInParameter(CommandUpdate, "QuantityPlanted", DbType.Decimal, entity.QuantityPlanted);
                    objDB.AddInParameter(CommandUpdate, "QuantityRemoved", DbType.Decimal, entity.QuantityRemoved);
                    objDB.AddInParameter(CommandUpdate, "PlantingDate", DbType.Date, !entity.PlantingDate.HasValue ? DBNull.Value : (object)entity.PlantingDate);
                    objDB.AddInParameter(CommandUpdate, "RemovingDate", DbType.Date, !entity.RemovingDate.HasValue ? DBNull.Value : (object)entity.RemovingDate);
                    objDB.AddInParameter(CommandUpdate, "SeasonId", DbType.Int32, entity.SeasonId == null ? DBNull.Value : (object)Int32.Parse(entity.SeasonId));
                    objDB.AddInParameter(CommandUpdate, "RemovingCauseId", DbType.Int32, entity.RemovingCauseId == null ? DBNull.Value : (object)Int32.Parse(entity.RemovingCauseId));
                    objDB.AddInParameter(CommandUpdate, "OwnerEmployeeId", DbType.Int32, entity.OwnerEmployeeId == null ? DBNull.Value : (object)Int32.Parse(entity.OwnerEmployeeId));
                    objDB.AddInParameter(CommandUpdate, "OriginVendorId", DbType.Int32, entity.OriginVendorId == null ? DBNull.Value : (object)Int32.Parse(entity.OriginVendorId));
                    objDB.AddInParameter(CommandUpdate, "IsPartial", DbType.Byte, entity.IsPartial);
                    objDB.AddInParameter(CommandUpdate, "Notes", DbType.String, entity.Notes);
                    objDB.AddInParameter(CommandUpdate, "_ParentId", DbType.Int32, entity.ParentId == null ? DBNull.Value : (object)Int32.Parse(entity.ParentId));
                    objDB.AddInParameter(CommandUpdate, "_Children", DbType.Int32, entity.Children);
                    objDB.AddInParameter(CommandUpdate, "_Level", DbType.Int32, entity.Level);
                    objDB.AddInParameter(CommandUpdate, "_Deleted", DbType.DateTime, !entity.Deleted.HasValue ? DBNull.Value : (object)entity.Deleted);
                    objDB.AddInParameter(CommandUpdate, "GlobalId", DbType.Guid, !entity.GlobalId.HasValue ? DBNull.Value : (object)entity.GlobalId);
                    objDB.AddInParameter(CommandUpdate, "GlobalModificationUtcDate", DbType.DateTime, !entity.GlobalModificationUtcDate.HasValue ? DBNull.Value : (object)entity.GlobalModificationUtcDate);
                    objDB.AddInParameter(CommandUpdate, "FlowerTypeId", DbType.Int32, entity.TypeId == null ? DBNull.Value : (object)Int32.Parse(entity.TypeId));
                    objDB.AddInParameter(CommandUpdate, "PlantingTypeId", DbType.Int32, entity.PlantingTypeId == null ? DBNull.Value : (object)Int32.Parse(entity.PlantingTypeId));
                    objDB.AddInParameter(CommandUpdate, "SeasonYear", DbType.Int32, entity.SeasonYear == null ? DBNull.Value : (object)Int32.Parse(entity.SeasonYear));
                    objDB.ExecuteNonQuery(CommandUpdate, transaction);
                    plantingAreaId = Int32.Parse(((Domain.Core.Entities.Entity)entity).Id);

                }
            }


            //Insert las propiedades de las areas de cosecha
            if (entity.PlantingAreaProperties != null)
            {
                // Each property's PlantingAreaId is overwritten with the key before the property
                // is saved, so new properties follow a planting area inserted in this call.
                foreach (JalriNo.Domain.Farming.Entities.PlantingAreaProperty propertyEntity in entity.PlantingAreaProperties)
                {
                    propertyEntity.PlantingAreaId = plantingAreaId.ToString();
                    SavePlantingAreaProperties(propertyEntity, objDB, transaction);
                }
            }

            return plantingAreaId;
        }

        #endregion

        /// <summary>
        /// Obtienes las Area de Cosecha de acuerdo a mi LandAreaId
        /// </summary>
        /// <param name="landAreaId"></param>
        /// <returns></returns>
        public List<JalriNo.Domain.Farming.Entities.PlantingArea> GetPlantingAreaByLandAreaId(String landAreaId)
        {
            // Reads tblPlantingAreas directly with SQL text, so only table columns are filled and
            // none of the display names that the procedure-based reader adds. Nullable ids are
            // checked with IsNull before Field<int> and become null strings. LandAreaId is read as
            // int?, and its ToString gives an empty string for NULL.
            List<JalriNo.Domain.Farming.Entities.PlantingArea> listPlantingAreas = new List<JalriNo.Domain.Farming.Entities.PlantingArea>();
            var objDB = new SqlDatabase(this.stringConnection);

            using (DbCommand Command = objDB.GetSqlStringCommand("Select * from tblPlantingAreas Where LandAreaId = @LandAreaId"))
            {
                objDB.AddInParameter(Command, "LandAreaId", DbType.String, landAreaId);
                DataSet data = objDB.ExecuteDataSet(Command);

                if (data.Tables.Count > 0)
                {
                    DataTable SelectedData = new DataTable("data");
                    listPlantingAreas = data.Tables[0].AsEnumerable().Select(
                        dr => new JalriNo.Domain.Farming.Entities.PlantingArea
                        {
                            Id = dr.Field<int>("PlantingAreaId").ToString(),
                            LandAreaId = dr.Field<int?>("LandAreaId").ToString(),
                            FlowerVarietyId = dr.IsNull("FlowerVarietyId") ? null : dr.Field<int>("FlowerVarietyId").ToString(),
                            Generation = dr.Field<int?>("Generation"),
                            PlantingBatchId = dr.IsNull("PlantingBatchId") ? null : dr.Field<int>("PlantingBatchId").ToString(),
                            QuantityPlanted = dr.Field<decimal>("QuantityPlanted"),
                            QuantityRemoved = dr.Field<decimal>("QuantityRemoved"),
                            QuantityRemaining = dr.Field<decimal?>("QuantityRemaining"),
                            PlantingDate = dr.Field<DateTime?>("PlantingDate"),
                            PlantingCalendarWeekId =  dr.IsNull("PlantingCalendarWeekId") ? null : dr.Field<int>("PlantingCalendarWeekId").ToString(),
                            RemovingDate = dr.Field<DateTime?>("RemovingDate"),
                            RemovingCalendarWeekId = dr.IsNull("RemovingCalendarWeekId") ? null : dr.Field<int>("RemovingCalendarWeekId").ToString(),
                            SeasonId = dr.IsNull("SeasonId") ? null : dr.Field<int>("SeasonId").ToString(),
                            RemovingCauseId = dr.IsNull("RemovingCauseId") ? null : dr.Field<int>("RemovingCauseId").ToString(),
                            CreationUser = dr.Field<string>("CreationUser"),
                            CreationUtcDateTime = dr.Field<DateTime>("CreationUtcDateTime"),
                            OwnerEmployeeId = dr.IsNull("OwnerEmployeeId") ? null : dr.Field<int>("OwnerEmployeeId").ToString(),
                            OriginVendorId = dr.IsNull("OriginVendorId") ? null : dr.Field<int>("OriginVendorId").ToString(),
                            IsPartial = dr.Field<bool>("IsPartial"),
                            Notes = dr.Field<string>("Notes"),
                            ParentId = dr.IsNull("_ParentId") ? null : dr.Field<int>("_ParentId").ToString(),
                            Children = dr.Field<int>("_Children"),
                            Level = dr.Field<int>("_Level"),                  
                            Deleted = dr.Field<DateTime?>("_Deleted"),
                            GlobalId = dr.Field<Guid?>("GlobalId"),
                            GlobalModificationUtcDate = dr.Field<DateTime?>("GlobalModificationUtcDate"),
                            TypeId = dr.IsNull("FlowerTypeId") ? null : dr.Field<int>("FlowerTypeId").ToString(),
                            PlantingTypeId = dr.IsNull("PlantingTypeId") ? null : dr.Field<int>("PlantingTypeId").ToString(),
                            SeasonYear = dr.IsNull("SeasonYear") ? null : dr.Field<int>("SeasonYear").ToString()
                           
                        }).ToList();

                }
                // Returning inside the using block still disposes the command.
                return listPlantingAreas;
            }

        }

        /// <summary>
        /// Loads the planting areas of a land area through a procedure that adds display columns
        /// such as LandArea, Type, Variety, Season, Employee and week numbers. Every loaded area
        /// gets SaveServer = true. The PlantingAreaSample and PlantingAreasSamplePopulation integer
        /// columns become booleans, where non-zero means true.
        /// </summary>
        public List<JalriNo.Domain.Farming.Entities.PlantingArea> GetPlantingAreasByLandAreaId(String landAreaId)
        {
            List<JalriNo.Domain.Farming.Entities.PlantingArea> listPlantingAreas = new List<JalriNo.Domain.Farming.Entities.PlantingArea>();
            SqlDatabase objDB = new SqlDatabase(this.stringConnection);

            using (DbCommand Command = objDB.GetStoredProcCommand("GetPlantingAreasByLandAreaId"))
            {
                objDB.AddInParameter(Command, "LandAreaId", DbType.String, landAreaId);
                IDataReader reader = objDB.ExecuteReader(Command);

                while (reader.Read())
                {
                    int colId = reader.GetOrdinal("PlantingAreaId");
                    int colLandAreaId = reader.GetOrdinal("LandAreaId");
                    int colLandArea = reader.GetOrdinal("LandArea");
                    int colTypeId = reader.GetOrdinal("TypeId");
                    int colType = reader.GetOrdinal("Type");
                    int colFlowerVarietyId = reader.GetOrdinal("FlowerVarietyId");
                    int colVariety = reader.GetOrdinal("Variety");
                    int colGeneration = reader.GetOrdinal("Generation");
                    int colPlantingBatchId = reader.GetOrdinal("PlantingBatchId");
                    int colQuantityPlanted = reader.GetOrdinal("QuantityPlanted");
                    int colQuantityRemoved = reader.GetOrdinal("QuantityRemoved");
                    int colQuantityRemaining = reader.GetOrdinal("QuantityRemaining");
                    int colPlantingDate = reader.GetOrdinal("PlantingDate");
                    int colPlantingCalendarWeekId = reader.GetOrdinal("PlantingCalendarWeekId");
                    int colPlantingWeek = reader.GetOrdinal("PlantingWeek");
                    int colRemovingDate = reader.GetOrdinal("RemovingDate");
                    int colRemovingCalendarWeekId = reader.GetOrdinal("RemovingCalendarWeekId");
                    int colRemovingWeek = reader.GetOrdinal("RemovingWeek");
                    int colSeasonId = reader.GetOrdinal("SeasonId");
                    int colSeason = reader.GetOrdinal("Season");
                    int colRemovingCauseId = reader.GetOrdinal("RemovingCauseId");
                    int colRemovingCause = reader.GetOrdinal("RemovingCause");
                    int colCreationUser = reader.GetOrdinal("CreationUser");
                    int colCreationUtcDateTime = reader.GetOrdinal("CreationUtcDateTime");
                    // OwnerEmployeeId is later read with GetInt16, so the procedure must return it
                    // as smallint; the other ids are read as Int32.
                    int colOwnerEmployeeId = reader.GetOrdinal("OwnerEmployeeId");
                    int colEmployee = reader.GetOrdinal("Employee");
                    int colEmployeeCode = reader.GetOrdinal("EmployeeCode");
                    int colOriginVendorId = reader.GetOrdinal("OriginVendorId");
                    int colIsPartial = reader.GetOrdinal("IsPartial");
                    int colNotes = reader.GetOrdinal("Notes");
                    int colParentId = reader.GetOrdinal("ParentId");
                    int colChildren = reader.GetOrdinal("Children");
                    int colLevel = reader.GetOrdinal("Level");
                    int colDeleted = reader.GetOrdinal("Deleted");
                    int colGlobalId = reader.GetOrdinal("GlobalId");
                    int colGlobalModificationUtcDate = reader.GetOrdinal("GlobalModificationUtcDate");
                    int colPlantingAreaSample = reader.GetOrdinal("PlantingAreaSample");
                    int colPlantingAreasSamplePopulation = reader.GetOrdinal("PlantingAreasSamplePopulation");
                    int colColor = reader.GetOrdinal("Color");
                    int colPlantingTypeId = reader.GetOrdinal("PlantingTypeId");
                    int colSeasonYear = reader.GetOrdinal("SeasonYear");

                    // LandArea, QuantityPlanted, QuantityRemoved, CreationUser,
                    // CreationUtcDateTime, IsPartial, Children and Level are read without a null
                    // check and must not be NULL.
                    listPlantingAreas.Add(new JalriNo.Domain.Farming.Entities.PlantingArea
                    {
                        Id = reader.GetInt32(colId).ToString(),
                        LandAreaId = reader.GetInt32(colLandAreaId).ToString(),
                        LandArea = reader.GetString(colLandArea),
                        TypeId = reader.IsDBNull(colTypeId) ? null : reader.GetInt32(colTypeId).ToString(),
                        Type = reader.IsDBNull(colType) ? null : reader.GetString(colType),
                        FlowerVarietyId = reader.IsDBNull(colFlowerVarietyId) ? null : reader.GetInt32(colFlowerVarietyId).ToString(),
                        Variety = reader.IsDBNull(colVariety) ? null : reader.GetString(colVariety),
                        Generation = reader.IsDBNull(colGeneration) ? (int?)null : reader.GetInt32(colGeneration),
                        PlantingBatchId = reader.IsDBNull(colPlantingBatchId) ? null : reader.GetInt32(colPlantingBatchId).ToString(),
                        QuantityPlanted = reader.GetDecimal(colQuantityPlanted),
                        QuantityRemoved = reader.GetDecimal(colQuantityRemoved),
                        QuantityRemaining = reader.IsDBNull(colQuantityRemaining) ? (decimal?)null : reader.GetDecimal(colQuantityRemaining),
                        PlantingDate = reader.IsDBNull(colPlantingDate) ? (DateTime?)null : reader.GetDateTime(colPlantingDate),
                        PlantingCalendarWeekId = reader.IsDBNull(colPlantingCalendarWeekId) ? null : reader.GetInt32(colPlantingCalendarWeekId).ToString(),
                        PlantingWeek = reader.IsDBNull(colPlantingWeek) ? (int?)null : reader.GetInt32(colPlantingWeek),
                        RemovingDate = reader.IsDBNull(colRemovingDate) ? (DateTime?)null : reader.GetDateTime(colRemovingDate),
                        RemovingCalendarWeekId = reader.IsDBNull(colRemovingCalendarWeekId) ? null : reader.GetInt32(colRemovingCalendarWeekId).ToString(),
                        RemovingWeek = reader.IsDBNull(colRemovingWeek) ? (int?)null : reader.GetInt32(colRemovingWeek),
                        SeasonId = reader.IsDBNull(colSeasonId) ? null : reader.GetInt32(colSeasonId).ToString(),
                        Season = reader.IsDBNull(colSeason) ? null : reader.GetString(colSeason),
                        RemovingCauseId = reader.IsDBNull(colRemovingCauseId) ? null : reader.GetInt32(colRemovingCauseId).ToString(),
                        RemovingCause = reader.IsDBNull(colRemovingCause) ? null : reader.GetString(colRemovingCause),
                        CreationUser = reader.GetString(colCreationUser),
                        CreationUtcDateTime = reader.GetDateTime(colCreationUtcDateTime),
                        OwnerEmployeeId = reader.IsDBNull(colOwnerEmployeeId) ? null : reader.GetInt16(colOwnerEmployeeId).ToString(),
                        Employee = reader.IsDBNull(colEmployee) ? null : reader.GetString(colEmployee),
                        EmployeeCode = reader.IsDBNull(colEmployeeCode) ? null : reader.GetString(colEmployeeCode),
                        OriginVendorId = reader.IsDBNull(colOriginVendorId) ? null : reader.GetInt32(colOriginVendorId).ToString(),
                        IsPartial = reader.GetBoolean(colIsPartial),
                        Notes = reader.IsDBNull(colNotes) ? null : reader.GetString(colNotes),
                        ParentId = reader.IsDBNull(colParentId) ? null : reader.GetInt32(colParentId).ToString(),
                        Children = reader.GetInt32(colChildren),
                        Level = reader.GetInt32(colLevel),
                        Deleted = reader.IsDBNull(colDeleted) ? (DateTime?)null : reader.GetDateTime(colDeleted),
                        GlobalId = reader.IsDBNull(colGlobalId) ? (Guid?)null : reader.GetGuid(colGlobalId),
                        GlobalModificationUtcDate = reader.IsDBNull(colGlobalModificationUtcDate) ? (DateTime?)null : reader.GetDateTime(colGlobalModificationUtcDate),
                        SaveServer = true,
                        PlantingAreaSample = Convert.ToBoolean(reader.GetInt32(colPlantingAreaSample)),
                        PlantingAreasSamplePopulation = Convert.ToBoolean(reader.GetInt32(colPlantingAreasSamplePopulation)),
                        Color = reader.IsDBNull(colColor) ? null : reader.GetString(colColor),
                        PlantingTypeId = reader.IsDBNull(colPlantingTypeId) ? null : reader.GetInt32(colPlantingTypeId).ToString(),
                        SeasonYear = reader.IsDBNull(colSeasonYear) ? null : reader.GetInt32(colSeasonYear).ToString()
                    });
                }

                // The connection is closed only after every row has been mapped.
                Command.Connection.Close(); Command.Dispose();
            }

            return listPlantingAreas;
        }

        /// <summary>
        /// Variant of GetPlantingAreasByLandAreaId that also sends a DateFrom value as text and
        /// returns MipePlantingArea items. It opens its own Database and closes the connection
        /// after the last row.
        /// </summary>
        public List<JalriNo.Domain.Farming.Entities.MipePlantingArea> GetPlantingAreasByLandAreaIdHistory(String landAreaId, String dateItem)
        {
            List<JalriNo.Domain.Farming.Entities.MipePlantingArea> listPlantingAreas = new List<JalriNo.Domain.Farming.Entities.MipePlantingArea>();
            SqlDatabase objDB = new SqlDatabase(this.stringConnection);

            using (DbCommand Command = objDB.GetStoredProcCommand("GetPlantingAreasByLandAreaIdHistory"))
            {
                objDB.AddInParameter(Command, "DateFrom", DbType.String, dateItem);
                objDB.AddInParameter(Command, "LandAreaId", DbType.String, landAreaId);
                IDataReader reader = objDB.ExecuteReader(Command);

                while (reader.Read())
                {
                    int colId = reader.GetOrdinal("PlantingAreaId");
                    int colLandAreaId = reader.GetOrdinal("LandAreaId");
                    int colLandArea = reader.GetOrdinal("LandArea");
                    int colTypeId = reader.GetOrdinal("TypeId");
                    int colType = reader.GetOrdinal("Type");
                    int colFlowerVarietyId = reader.GetOrdinal("FlowerVarietyId");
                    int colVariety = reader.GetOrdinal("Variety");
                    int colFamilyId = reader.GetOrdinal("FamilyId");
                    int colFamilyValue = reader.GetOrdinal("FamilyValue");
                    int colGeneration = reader.GetOrdinal("Generation");
                    int colPlantingBatchId = reader.GetOrdinal("PlantingBatchId");
                    int colQuantityPlanted = reader.GetOrdinal("QuantityPlanted");
                    int colQuantityRemoved = reader.GetOrdinal("QuantityRemoved");
                    int colQuantityRemaining = reader.GetOrdinal("QuantityRemaining");
                    int colPlantingDate = reader.GetOrdinal("PlantingDate");
                    int colPlantingCalendarWeekId = reader.GetOrdinal("PlantingCalendarWeekId");
                    int colPlantingWeek = reader.GetOrdinal("PlantingWeek");
                    int colRemovingDate = reader.GetOrdinal("RemovingDate");
                    int colRemovingCalendarWeekId = reader.GetOrdinal("RemovingCalendarWeekId");
                    int colRemovingWeek = reader.GetOrdinal("RemovingWeek");
                    int colSeasonId = reader.GetOrdinal("SeasonId");
                    int colSeason = reader.GetOrdinal("Season");
                    int colRemovingCauseId = reader.GetOrdinal("RemovingCauseId");
                    int colRemovingCause = reader.GetOrdinal("RemovingCause");
                    int colCreationUser = reader.GetOrdinal("CreationUser");
                    int colCreationUtcDateTime = reader.GetOrdinal("CreationUtcDateTime");
                    int colOwnerEmployeeId = reader.GetOrdinal("OwnerEmployeeId");
                    int colEmployee = reader.GetOrdinal("Employee");
                    int colEmployeeCode = reader.GetOrdinal("EmployeeCode");
                    int colOriginVendorId = reader.GetOrdinal("OriginVendorId");
                    int colIsPartial = reader.GetOrdinal("IsPartial");
                    int colNotes = reader.GetOrdinal("Notes");
                    int colParentId = reader.GetOrdinal("ParentId");
                    int colChildren = reader.GetOrdinal("Children");
                    int colLevel = reader.GetOrdinal("Level");
                    int colDeleted = reader.GetOrdinal("Deleted");
                    int colGlobalId = reader.GetOrdinal("GlobalId");
                    int colGlobalModificationUtcDate = reader.GetOrdinal("GlobalModificationUtcDate");
                    int colPlantingAreaSample = reader.GetOrdinal("PlantingAreaSample");
                    int colPlantingAreasSamplePopulation = reader.GetOrdinal("PlantingAreasSamplePopulation");
                    int colColor = reader.GetOrdinal("Color");
                    int colPlantingTypeId = reader.GetOrdinal("PlantingTypeId");
                    int colSeasonYear = reader.GetOrdinal("SeasonYear");

                    // Apart from FamilyId and FamilyValue, both read as nullable strings, every
                    // field is mapped exactly as in GetPlantingAreasByLandAreaId, including
                    // SaveServer = true and OwnerEmployeeId read as smallint.
                    listPlantingAreas.Add(new JalriNo.Domain.Farming.Entities.MipePlantingArea
                    {
                        Id = reader.GetInt32(colId).ToString(),
                        LandAreaId = reader.GetInt32(colLandAreaId).ToString(),
                        LandArea = reader.GetString(colLandArea),
                        TypeId = reader.IsDBNull(colTypeId) ? null : reader.GetInt32(colTypeId).ToString(),
                        Type = reader.IsDBNull(colType) ? null : reader.GetString(colType),
                        FlowerVarietyId = reader.IsDBNull(colFlowerVarietyId) ? null : reader.GetInt32(colFlowerVarietyId).ToString(),
                        Variety = reader.IsDBNull(colVariety) ? null : reader.GetString(colVariety),
                        FamilyId = reader.IsDBNull(colFamilyId) ? null : reader.GetString(colFamilyId),
                        FamilyValue = reader.IsDBNull(colFamilyValue) ? null : reader.GetString(colFamilyValue),
                        Generation = reader.IsDBNull(colGeneration) ? (int?)null : reader.GetInt32(colGeneration),
                        PlantingBatchId = reader.IsDBNull(colPlantingBatchId) ? null : reader.GetInt32(colPlantingBatchId).ToString(),
                        QuantityPlanted = reader.GetDecimal(colQuantityPlanted),
                        QuantityRemoved = reader.GetDecimal(colQuantityRemoved),
                        QuantityRemaining = reader.IsDBNull(colQuantityRemaining) ? (decimal?)null : reader.GetDecimal(colQuantityRemaining),
                        PlantingDate = reader.IsDBNull(colPlantingDate) ? (DateTime?)null : reader.GetDateTime(colPlantingDate),
                        PlantingCalendarWeekId = reader.IsDBNull(colPlantingCalendarWeekId) ? null : reader.GetInt32(colPlantingCalendarWeekId).ToString(),
                        PlantingWeek = reader.IsDBNull(colPlantingWeek) ? (int?)null : reader.GetInt32(colPlantingWeek),
                        RemovingDate = reader.IsDBNull(colRemovingDate) ? (DateTime?)null : reader.GetDateTime(colRemovingDate),
                        RemovingCalendarWeekId = reader.IsDBNull(colRemovingCalendarWeekId) ? null : reader.GetInt32(colRemovingCalendarWeekId).ToString(),
                        RemovingWeek = reader.IsDBNull(colRemovingWeek) ? (int?)null : reader.GetInt32(colRemovingWeek),
                        SeasonId = reader.IsDBNull(colSeasonId) ? null : reader.GetInt32(colSeasonId).ToString(),
                        Season = reader.IsDBNull(colSeason) ? null : reader.GetString(colSeason),
                        RemovingCauseId = reader.IsDBNull(colRemovingCauseId) ? null : reader.GetInt32(colRemovingCauseId).ToString(),
                        RemovingCause = reader.IsDBNull(colRemovingCause) ? null : reader.GetString(colRemovingCause),
                        CreationUser = reader.GetString(colCreationUser),
                        CreationUtcDateTime = reader.GetDateTime(colCreationUtcDateTime),
                        OwnerEmployeeId = reader.IsDBNull(colOwnerEmployeeId) ? null : reader.GetInt16(colOwnerEmployeeId).ToString(),
                        Employee = reader.IsDBNull(colEmployee) ? null : reader.GetString(colEmployee),
                        EmployeeCode = reader.IsDBNull(colEmployeeCode) ? null : reader.GetString(colEmployeeCode),
                        OriginVendorId = reader.IsDBNull(colOriginVendorId) ? null : reader.GetInt32(colOriginVendorId).ToString(),
                        IsPartial = reader.GetBoolean(colIsPartial),
                        Notes = reader.IsDBNull(colNotes) ? null : reader.GetString(colNotes),
                        ParentId = reader.IsDBNull(colParentId) ? null : reader.GetInt32(colParentId).ToString(),
                        Children = reader.GetInt32(colChildren),
                        Level = reader.GetInt32(colLevel),
                        Deleted = reader.IsDBNull(colDeleted) ? (DateTime?)null : reader.GetDateTime(colDeleted),
                        GlobalId = reader.IsDBNull(colGlobalId) ? (Guid?)null : reader.GetGuid(colGlobalId),
                        GlobalModificationUtcDate = reader.IsDBNull(colGlobalModificationUtcDate) ? (DateTime?)null : reader.GetDateTime(colGlobalModificationUtcDate),
                        SaveServer = true,
                        PlantingAreaSample = Convert.ToBoolean(reader.GetInt32(colPlantingAreaSample)),
                        PlantingAreasSamplePopulation = Convert.ToBoolean(reader.GetInt32(colPlantingAreasSamplePopulation)),
                        Color = reader.IsDBNull(colColor) ? null : reader.GetString(colColor),
                        PlantingTypeId = reader.IsDBNull(colPlantingTypeId) ? null : reader.GetInt32(colPlantingTypeId).ToString(),
                        SeasonYear = reader.IsDBNull(colSeasonYear) ? null : reader.GetInt32(colSeasonYear).ToString()
                    });
                }

                Command.Connection.Close(); Command.Dispose();
            }

            return listPlantingAreas;
        }
    }
}

/*
 * Reads system metadata (property definitions, property values for one business unit structure,
 * and time frequencies) from a SQL database through Enterprise Library Data and maps each result
 * row into a domain entity. The constructor resolves a connection string and creates a sample
 * instance of TEntity, and GetAll and GetSpecific test that instance's runtime type to pick a
 * loader. Each loader accepts an optional Database, falling back to one built from the stored
 * connection string, runs a query, projects the first result table with LINQ, and casts the typed
 * list to List<TEntity>.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;

using System.Linq;
using JalriNo.Domain.Core;
using JalriNo.Domain.Core.Entities;
using JalriNo.Domain.Sys;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using JalriNo.Domain.Sys.Entities;



namespace JalriNo.Infra.Data.System
{
    /// <summary>
    /// Repository whose behaviour depends on which entity type it is built for; types that no
    /// loader handles get empty lists.
    /// </summary>
    public class SystemRepository<TEntity> : ISystemRepository<TEntity>
    where TEntity : class
    {
        protected string connectionStringName;
        protected string stringConnection;
        /// <summary>
        /// Sample instance used only for the runtime type checks in GetAll and GetSpecific.
        /// </summary>
        protected TEntity currentType;
        /// <summary>
        /// Tracking states stored as their int values in each loaded entity's ObjectState; loaded
        /// rows are marked Unchanged (1).
        /// </summary>
        public enum ObjectState
        {
            Added = 0,
            Unchanged = 1,
            Modified = 2,
            Deleted = 3
        }

        /// <summary>
        /// Loads every row of sysproperties as Property entities. The final cast yields the list
        /// only when TEntity is exactly Property and null otherwise.
        /// </summary>
        protected List<TEntity> GetSysProperties(Database objDB)
        {
            List<Property> list = new List<Property>();

            // A null database lets callers omit one; a new SqlDatabase is then built from the
            // connection string captured in the constructor.
            if (objDB == null)
                objDB = new SqlDatabase(stringConnection);

            using (DbCommand objCommand = objDB.GetSqlStringCommand("SELECT * FROM sysproperties"))
            {
                DataSet dtsQuery = objDB.ExecuteDataSet(objCommand);


                // With no result table the empty list is returned.
                if (dtsQuery.Tables.Count > 0)
                {
                    DataTable dtData = new DataTable("data");
                    dtData = dtsQuery.Tables[0];

                    list = (from dr in dtData.AsEnumerable()
                            select new Property
                                {
                                    // The integer key becomes the string Id, so 42 gives "42".
                                    // Non-nullable Field<int> and Field<Boolean> reads throw on a
                                    // database null, while the int? columns accept it.
                                    Id = dr.Field<int>("SysPropertyId").ToString(),
                                    Code = dr.Field<string>("Code"),
                                    Name = dr.Field<string>("Name"),
                                    Description = dr.Field<string>("Description"),
                                    Sequence = dr.Field<int>("Sequence"),
                                    SysPropertyCategoryId = dr.Field<int?>("SysPropertyCategoryId"),
                                    PropertyType = dr.Field<int>("PropertyType"),
                                    PropertyDataTypeId = dr.Field<int?>("PropertyDataTypeId"),
                                    LinkedSysPropertyId = dr.Field<int?>("LinkedSysPropertyId"),
                                    MultiValue = dr.Field<Boolean>("MultiValue"),
                                    AllowNullValue = dr.Field<Boolean>("AllowNullValue"),
                                    OptionValue = dr.Field<Boolean>("OptionValue"),
                                    ObjectState = (int)SystemRepository<TEntity>.ObjectState.Unchanged,
                                    GlobalId = dr.Field<Guid>("GlobalId")
                                }).ToList();
                }

                return list as List<TEntity>;
            }
        }

        /// <summary>
        /// Runs the stored procedure GetBusinessUnitStructurePropertyValues for one structure id
        /// and maps its first table to PropertyValue entities.
        /// </summary>
        protected List<TEntity> GetSysPropertiesValues(Database objDB, int BusinessUnitStructureId)
        {
            List<PropertyValue> list = new List<PropertyValue>();

            if (objDB == null)
                objDB = new SqlDatabase(stringConnection);

            using (DbCommand objCommand = objDB.GetStoredProcCommand("GetBusinessUnitStructurePropertyValues"))
            {
                // The parameter name must match the stored procedure's parameter.
                objDB.AddInParameter(objCommand, "BusinessUnitStructureId", DbType.Int32, BusinessUnitStructureId);

                DataSet dtsQuery = objDB.ExecuteDataSet(objCommand);


                if (dtsQuery.Tables.Count > 0)
                {
                    DataTable dtData = new DataTable("data");
                    dtData = dtsQuery.Tables[0];

                    list = (from dr in dtData.AsEnumerable()
                            select new PropertyValue
                                {
                                    BusinessUnitStructureId =dr.Field<int>("BusinessUnitStructureId"),
                                   sysPropertyId= dr.Field<int>("sysPropertyId"),
                                    Value = dr.Field<string>("Value"),
                                    ObjectState = (int)SystemRepository<TEntity>.ObjectState.Unchanged,
                                    GlobalId = dr.Field<Guid>("GlobalId"),
                                    OptionId= dr.Field<string>("OptionId")
                                }).ToList();
                }

                return list as List<TEntity>;
            }
        }

        /// <summary>
        /// Loads every row of tblTimeFrequencies as TimeFrequency entities, with the same
        /// null-database and empty-result handling as the property loader.
        /// </summary>
        protected List<TEntity> GetTimeFrequencies(Database objDB)
        {
            List<TimeFrequency> list = new List<TimeFrequency>();

            if (objDB == null)
                objDB = new SqlDatabase(stringConnection);

            using (DbCommand objCommand = objDB.GetSqlStringCommand("SELECT * FROM tblTimeFrequencies"))
            {
                DataSet dtsQuery = objDB.ExecuteDataSet(objCommand);


                if (dtsQuery.Tables.Count > 0)
                {
                    DataTable dtData = new DataTable("data");
                    dtData = dtsQuery.Tables[0];


                    list = (from dr in dtData.AsEnumerable()
                            select new TimeFrequency
                                {
                                    Id = dr.Field<int>("TimeFrequencyId").ToString(),
                                    Code = dr.Field<string>("Code"),
                                    Name = dr.Field<string>("Name"),
                                    TimeUnit = dr.Field<int?>("TimeUnit"),
                                    Frecuency = dr.Field<decimal?>("Frecuency"),
                                    CreationUtcDate = dr.Field<DateTime>("CreationUtcDate"),
                                    ModificationUtcDate = dr.Field<DateTime?>("ModificationUtcDate"),
                                    ModificationUser = dr.Field<string>("ModificationUser"),
                                    Deleted = dr.Field<DateTime?>("_Deleted"),
                                    DeletionUtcDate = dr.Field<DateTime?>("DeletionUtcDate"),
                                    ObjectState = (int)SystemRepository<TEntity>.ObjectState.Unchanged,
                                    GlobalId = dr.Field<Guid>("GlobalId")
                                }).ToList();
                }

                return list as List<TEntity>;
            }
        }
        /// <summary>
        /// Needs a connectionStrings entry with this name: an unknown name makes the indexer return
        /// null and reading ConnectionString then throws. Activator.CreateInstance requires TEntity
        /// to have a public parameterless constructor.
        /// </summary>
        public SystemRepository(string ConnectionStringName)
        {
            this.connectionStringName = ConnectionStringName;
            this.stringConnection = ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString;
            this.currentType = Activator.CreateInstance<TEntity>();
        }


        /// <summary>
        /// Dispatches on currentType: TimeFrequency and Property have loaders, any other type
        /// returns an empty list. The database defaults to null, so the loader builds its own.
        /// </summary>
        public List<TEntity> GetAll(Database db = null)
        {
            List<TEntity> listSystem = new List<TEntity>();

            if (currentType is TimeFrequency)
            {
                listSystem = GetTimeFrequencies(db);
            }

            if (currentType is Property)
            {
                listSystem = GetSysProperties(db);
            }

            return listSystem;
        }

        /// <summary>
        /// Only PropertyValue repositories load anything; other types return an empty list
        /// regardless of BusinessUnitStructureId.
        /// </summary>
        public List<TEntity> GetSpecific(Database db, int BusinessUnitStructureId)
        {
            List<TEntity> listValues = new List<TEntity>();

            if (currentType is PropertyValue)
            {
                listValues = GetSysPropertiesValues(db, BusinessUnitStructureId);
            }

            return listValues;
        }
    }
}

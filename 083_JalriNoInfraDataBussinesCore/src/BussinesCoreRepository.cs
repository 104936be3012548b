/*
 * Reads and writes business unit structure nodes and their custom property values through the
 * Enterprise Library Database abstraction. The write path picks a stored procedure from the
 * runtime type of the item. The read path picks a query from a sample instance of TEntity made in
 * the constructor. Writes run on the caller's Database and transaction. Reads fall back to a new
 * SqlDatabase built from the configured connection string when no Database is passed. Loaded nodes
 * come back marked Unchanged, so passing them straight back to Save sends nothing to the database.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using JalriNo.Domain.Core;
using JalriNo.Domain.BussinesCore.Entities;
using System.Configuration;
using JalriNo.Domain.BussinesCore;

namespace JalriNo.Infra.Data.BussinesCore
{
    public class BussinesCoreRepository<TEntity> : IBussinesCoreRepository<TEntity> where TEntity : class
    {
        protected String connectionStringName;
        protected String stringConnection;
        protected TEntity currentType;

        public BussinesCoreRepository(String ConnectionStringName)
        {
            connectionStringName = ConnectionStringName;
            // Looks up the named entry in the application's connection strings; a name that is not
            // configured gives a null entry and this line throws.
            stringConnection = System.Configuration.ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString;
            // This instance serves only as a type probe for Get and GetAll. It needs a public
            // parameterless constructor on TEntity, or Activator throws here.
            currentType = (TEntity)Activator.CreateInstance(typeof(TEntity));
        }
        public void Save(TEntity item, Database db, System.Data.Common.DbTransaction transaction)
        {
            // These are two separate type checks, so an item of neither type is ignored without
            // error.
            if (item is BussinesUnitStructure) SaveBusinessUnitStructureNode(item, db, transaction);
            if (item is BusinessUnitStructurePropertyValues) SaveBusinesUnitStructureCustomPropertyValues(item, db, transaction);
        }

        /// <summary>
        /// These values are compared with the node's plain int ObjectState field, so the numbers
        /// must match what callers store there.
        /// </summary>
        public enum ObjectState
        {
            Added = 0,
            Unchanged = 1,
            Modified = 2,
            Deleted = 3
        }
        protected void SaveBusinessUnitStructureNode(TEntity item, Database objDB,DbTransaction transaction)
        {
            BussinesUnitStructure newbussinessNode = item as BussinesUnitStructure;
            // Only Added and Deleted issue a command; Unchanged, Modified and any other value fall
            // to default and write nothing.
            switch (newbussinessNode.ObjectState)
            {
                case (int)ObjectState.Added:
                    using (DbCommand oCommand = objDB.GetStoredProcCommand("AddBusinessUnitStructureNode"))
                    {
                        objDB.AddInParameter(oCommand, "State", DbType.Int32, newbussinessNode.ObjectState);
                        objDB.AddInParameter(oCommand, "BusinessUnitStructureId", DbType.Int32, newbussinessNode.Id);
                        objDB.AddInParameter(oCommand, "Code", DbType.String, newbussinessNode.Code);
                        objDB.AddInParameter(oCommand, "Name", DbType.String, newbussinessNode.Name);
                        objDB.AddInParameter(oCommand, "_ParentId", DbType.Int32, newbussinessNode.ParentId);
                        objDB.AddInParameter(oCommand, "_Children", DbType.Int32, newbussinessNode.Children);
                        objDB.AddInParameter(oCommand, "_Level", DbType.Int32, newbussinessNode.Level);
                        objDB.AddInParameter(oCommand, "IsBuiltIn", DbType.Boolean, newbussinessNode.IsBuiltIn);
                        objDB.AddInParameter(oCommand, "AllowEditChildren", DbType.Boolean, newbussinessNode.AllowEditChildren);
                        // The scalar result is discarded; the call only enlists the procedure in
                        // the caller's transaction.
                        objDB.ExecuteScalar(oCommand, transaction);
                    }
                    break;
                case (int)ObjectState.Deleted:
                    using (DbCommand oCommand = objDB.GetStoredProcCommand("DeleteBusinessUnitStructureNode"))
                    {
                        objDB.AddInParameter(oCommand, "BusinessUnitStructureId", DbType.Int32, newbussinessNode.Id);
                        objDB.ExecuteScalar(oCommand, transaction);
                    }
                    break;
                default:
                    break;
            }
        }

        protected void SaveBusinesUnitStructureCustomPropertyValues(TEntity item, Database objDB, DbTransaction transaction)
        {
            BusinessUnitStructurePropertyValues businessUnitStructureValues = item as BusinessUnitStructurePropertyValues;
            using (DbCommand oCommand = objDB.GetStoredProcCommand("SaveBusinesUnitStructureCustomPropertyValues"))
            {
                objDB.AddInParameter(oCommand, "BusinessUnitStructureId", DbType.Int32, businessUnitStructureValues.BusinessUnitStructureId);
                objDB.AddInParameter(oCommand, "SysPropertyId", DbType.Int32, businessUnitStructureValues.SysPropertyId);
                objDB.AddInParameter(oCommand, "Value", DbType.String, businessUnitStructureValues.Value);
                objDB.AddInParameter(oCommand, "OptionId", DbType.String, businessUnitStructureValues.OptionId);
                // State is added only when both Value and OptionId are null, and then it carries
                // -1. In every other case the procedure gets no State parameter at all.
                if (businessUnitStructureValues.OptionId == null && businessUnitStructureValues.Value == null)
                {
                    objDB.AddInParameter(oCommand, "State", DbType.Int32, -1);
                }
                objDB.ExecuteScalar(oCommand, transaction);
            }

        }
        /// <summary>
        /// For any TEntity other than BussinesUnitStructure, this returns an empty list.
        /// </summary>
        public List<TEntity> Get(string id, Database db = null)
        {
            List<TEntity> BussineUnitStructures = new List<TEntity>();
            if (currentType is BussinesUnitStructure) BussineUnitStructures = GetBussinesUnitStructure(id, db);
            return BussineUnitStructures;

        }
        /// <summary>
        /// An empty or null id selects root nodes, those whose _ParentId IS NULL. Otherwise it
        /// selects the direct children of that id; for example, "5" returns the rows with _ParentId
        /// = 5. A non-numeric id makes Convert.ToInt32 throw a FormatException. The query runs
        /// without a transaction, even when the caller passes a Database.
        /// </summary>
        protected List<TEntity> GetBussinesUnitStructure(string BussinesUnitStructureId, Database objDB)
        {

            List<BussinesUnitStructure> BussineUnitStructures = new List<BussinesUnitStructure>();
            if(objDB == null) objDB = new SqlDatabase(stringConnection);
            string query;
            if (!string.IsNullOrEmpty(BussinesUnitStructureId))
            {
                query = @"SELECT * FROM tblBusinessUnitStructure WHERE _ParentId = @BussinesUnitStructureId";
            }
            else
            {
                query = @"SELECT * FROM tblBusinessUnitStructure WHERE _ParentId IS NULL";
            }
            using (var oCommand = objDB.GetSqlStringCommand(query))
            {
                if (!string.IsNullOrEmpty(BussinesUnitStructureId))
                {
                    // The parameter is added only on the child path, because the root query has no
                    // placeholder.
                    objDB.AddInParameter(oCommand, "BussinesUnitStructureId", DbType.Int32, Convert.ToInt32(BussinesUnitStructureId));
                }
                DataSet objDataSet = objDB.ExecuteDataSet(oCommand);

                if (objDataSet.Tables.Count > 0)
                {
                    BussineUnitStructures = objDataSet.Tables[0].AsEnumerable().Select(drRow =>
                    {
                        BussinesUnitStructure bu = new BussinesUnitStructure();
                        // The integer key is stored as its string form, which matches the string
                        // id that Get accepts.
                        bu.Id = drRow.Field<int>("BusinessUnitStructureId").ToString();
                        bu.Code = drRow.Field<string>("Code");
                        bu.Name = drRow.Field<string>("Name");
                        // The parent is read as nullable because root rows hold NULL here. The
                        // non-nullable Field reads below throw if their columns are NULL.
                        bu.ParentId = drRow.Field<int?>("_ParentId");
                        bu.Children = drRow.Field<int>("_Children");
                        bu.Level = drRow.Field<int>("_Level");
                        bu.IsBuiltIn = drRow.Field<bool>("IsBuiltIn");
                        bu.AllowEditChildren = drRow.Field<bool>("AllowEditChildren");
                        // Loaded rows are marked Unchanged so that saving them again issues no
                        // command.
                        bu.ObjectState = (int)ObjectState.Unchanged;
                        return bu;
                    }).ToList<BussinesUnitStructure>();
                }

                // The list is typed as List<BussinesUnitStructure>. The cast yields it only when
                // TEntity is exactly that type; otherwise it yields null.
                return (BussineUnitStructures as List<TEntity>);
            }
        }

        public List<TEntity> GetItems(List<string> ids)
        {
            throw new NotImplementedException();
        }

        public List<TEntity> GetAll(Database db = null)
        {
            List<TEntity> BussineUnitStructures = new List<TEntity>(); ;
            // Passing an empty id means this returns only the top-level nodes, not the whole tree.
            if (currentType is BussinesUnitStructure) BussineUnitStructures = GetBussinesUnitStructure(string.Empty, db);
            return BussineUnitStructures;
        }

        int IRepository<TEntity>.Save(TEntity item)
        {
            throw new NotImplementedException();
        }

        TEntity IRepository<TEntity>.Get(string id)
        {
            throw new NotImplementedException();
        }

        List<TEntity> IRepository<TEntity>.GetItems(List<string> ids)
        {
            throw new NotImplementedException();
        }
    }
}

/*
 * Saves business unit structure nodes and their custom property values through two generic
 * repositories, and reads nodes by parent id. Both repositories use the service's connection
 * string name. Each save method opens its own connection and transaction, passes every list item
 * to the repository's Save with that database and transaction, and commits only after the loop.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using JalriNo.Domain.BussinesCore.Entities;
using JalriNo.Infra.Data.BussinesCore;
using JalriNo.Application.Core;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace JalriNo.Application.BussinesCore
{
    public class BussinesCoreService : Service, IBussinesCoreService
    {
        protected BussinesCoreRepository<BussinesUnitStructure> BussinesCoreRepository;
        protected BussinesCoreRepository<BusinessUnitStructurePropertyValues> BusinessUnitStructurePropertyValuesRespository;
        

        /// <summary>
        /// The name goes to the base constructor first, then Initialize builds both repositories
        /// from it, so they are set once construction ends.
        /// </summary>
        public BussinesCoreService(String ConnectionStringName) : base(ConnectionStringName) 
        {            
            Initialize();
        }

        /// <summary>
        /// Declared with new, so it hides rather than overrides the base member: a call through a
        /// Service reference runs only the base version and leaves these repositories unset.
        /// </summary>
        public new void Initialize()
        {
            base.Initialize();

            BussinesCoreRepository = new BussinesCoreRepository<BussinesUnitStructure>(this.ConnectionStringName);           
            BusinessUnitStructurePropertyValuesRespository = new BussinesCoreRepository<BusinessUnitStructurePropertyValues>(this.ConnectionStringName);
            
        }

        public void SaveBusinessUnitStructureNode(List<BussinesUnitStructure> ListBussinesUnitStructure)
        {
            
            SqlDatabase database = new SqlDatabase(ConfigurationManager.ConnectionStrings[this.ConnectionStringName].ConnectionString);

            using (DbConnection conn = database.CreateConnection())
            {
                conn.Open();
                // One transaction spans the whole list: with items A, B and C, a failure on C also
                // rolls back A and B. An empty list commits with nothing written.
                DbTransaction tran = conn.BeginTransaction();

                try {

                    foreach (var item in ListBussinesUnitStructure)
                    {
                       
                        BussinesCoreRepository.Save(item,database,tran);
                    }

                    tran.Commit();
                    conn.Close();
                    conn.Dispose();

                }
                catch (Exception)
                {
                    tran.Rollback();
                    conn.Close();
                    conn.Dispose();
                    // After the rollback, the original exception is rethrown with its type and
                    // stack trace.
                    throw;
                }
            
            }
        }


        public void SaveBusinesUnitStructureCustomPropertyValues(List<BusinessUnitStructurePropertyValues> ListBusinessUnitStructurePropertyValues)
        {

            SqlDatabase database = new SqlDatabase(ConfigurationManager.ConnectionStrings[this.ConnectionStringName].ConnectionString);

            using (DbConnection conn = database.CreateConnection())
            {
                conn.Open();
                DbTransaction tran = conn.BeginTransaction();

                try
                {

                    foreach (var item in ListBusinessUnitStructurePropertyValues)
                    {

                        BusinessUnitStructurePropertyValuesRespository.Save(item, database, tran);
                    }

                    tran.Commit();
                    conn.Close();
                    conn.Dispose();

                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    conn.Close();
                    conn.Dispose();
                    // Unlike the node save, the caller here receives a plain Exception carrying
                    // only the original message.
                    throw new Exception(ex.Message);
                }

            }
        }


        
        public List<BussinesUnitStructure> GetBussinesUnitStructure(String _ParentId)
        {
           
            SqlDatabase database = new SqlDatabase(ConfigurationManager.ConnectionStrings[this.ConnectionStringName].ConnectionString);

            List<BussinesUnitStructure> ListBussinesUnitStructure = new List<BussinesUnitStructure>();

            using (var conn = database.CreateConnection())
            {
                conn.Open();


               // The opened conn is not passed to Get; the repository receives only the database
               // object and the id.
               ListBussinesUnitStructure= BussinesCoreRepository.Get(_ParentId, database);

            }

            return ListBussinesUnitStructure;
        }
    }
}

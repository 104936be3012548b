/*
 * Reads land areas and land-area monitor schedules from SQL Server stored procedures and maps each
 * result row onto domain entities. It also saves monitor schedules and their assignments in one
 * transaction. Every read method builds a typed list and returns it through an `as` cast to
 * List<TEntity>, so the caller gets the data only when the repository was created for that exact
 * entity type, and null otherwise. Integer keys are turned into strings, and nullable columns
 * become null properties; columns read without a null check must never hold NULL. GetLandAreasById
 * can reuse a caller's Database; the other readers open their own from the class's connection
 * string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;
using System.Data.Common;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary;
using JalriNo.Domain.Farming.Entities;
using System.Linq.Expressions;

namespace JalriNo.Infra.Data.Farming
{
    public partial class FarmingRepository<TEntity> where TEntity : class
    {
        /// <summary>
        /// Loads the rows that GetLandAreaIdFullById returns for one land area id. It fills a whole
        /// DataSet first and then projects the first table with LINQ. Passing a Database lets the
        /// call share the caller's setup. Passing null makes the method create its own Database and
        /// close that connection itself before returning.
        /// </summary>
        public List<TEntity> GetLandAreasById(int landAreaId, Microsoft.Practices.EnterpriseLibrary.Data.Database objDB)
        {
            List<JalriNo.Domain.Farming.Entities.LandArea> listAreas = new List<JalriNo.Domain.Farming.Entities.LandArea>();
            // Set to true only on the path where this method creates the Database, so a connection
            // that belongs to the caller is never closed here.
            bool closeConnection = false;
            if (objDB == null)
            {
                closeConnection = true;
                objDB = new SqlDatabase(this.stringConnection);
            }
            using (DbCommand Command = objDB.GetStoredProcCommand("GetLandAreaIdFullById"))
            {
                objDB.AddInParameter(Command, "LandAreaId", DbType.Int32, landAreaId);
                DataSet data = objDB.ExecuteDataSet(Command);

                // A procedure that returns no result set leaves the list empty instead of failing
                // on Tables[0].
                if (data.Tables.Count > 0)
                {
                    // Field<T> with a non-nullable T throws InvalidCastException on a NULL cell.
                    // So LandAreaId, LandId, Area, CreationUtcDateTime, Status, _Children, _Level,
                    // _BuiltIn and HasPlanting must always have values. _ParentId is first tested
                    // as int? and only then read as int: 12 becomes "12" and NULL becomes null.
                    // This mapping fills HasPlanting, which the reader-based methods below leave
                    // unset.
                    listAreas = data.Tables[0].AsEnumerable().Select(
                        dr => new JalriNo.Domain.Farming.Entities.LandArea
                        {
                            Id = dr.Field<int>("LandAreaId").ToString(),
                            LandId = dr.Field<int>("LandId").ToString(),
                            Code = dr.Field<string>("Code"),
                            FullCode = dr.Field<string>("FullCode"),
                            Name = dr.Field<string>("Name"),
                            FullName = dr.Field<string>("FullName"),
                            Area = dr.Field<decimal>("Area"),
                            BuildingDate = dr.Field<DateTime?>("BuildingDate"),
                            CreationUser = dr.Field<string>("CreationUser"),
                            CreationUtcDateTime = dr.Field<DateTime>("CreationUtcDateTime"),
                            ModificationUser = dr.Field<string>("ModificationUser"),
                            ModificationUtcDateTime = dr.Field<DateTime?>("ModificationUtcDateTime"),
                            Status = dr.Field<int>("Status"),
                            ParentId = dr.Field<int?>("_ParentId") != null ? dr.Field<int>("_ParentId").ToString() : null,
                            Children = dr.Field<int>("_Children"),
                            Level = dr.Field<int>("_Level"),
                            BuiltIn = dr.Field<bool>("_BuiltIn"),
                            Deleted = dr.Field<DateTime?>("_Deleted"),
                            GlobalId = dr.Field<Guid?>("GlobalId"),
                            GlobalModificationUtcDate = dr.Field<DateTime?>("GlobalModificationUtcDate"),
                            Plate = dr.Field<string>("Plate"),
                            HasPlanting = dr.Field<int>("HasPlanting"),
                        }).ToList();
                }
                // Closing only on the self-created path keeps a caller-supplied Database usable
                // for the caller's later commands.
                if (closeConnection)
                {
                    Command.Connection.Close(); Command.Connection.Dispose();
                }
            }
            // List<T> is invariant, so this `as` cast succeeds only when TEntity is exactly
            // LandArea. For any other entity type the caller receives null, not an empty list.
            return listAreas as List<TEntity>;

        }
        
        /// <summary>
        /// Routes a child lookup by the repository's entity type, held in currentType. Planting
        /// areas, land area properties and planting area properties are each found by the parent id
        /// passed in. Only the LandAreaProperty branch hands objDB on; the other two branches open
        /// their own Database. Any other entity type throws NotImplementedException naming TEntity.
        /// </summary>
        public List<TEntity> GetEntitiesByParentId(String parentId, int? landId, Database objDB = null)
        {
            if (currentType is PlantingArea)
                return this.GetPlantingAreasByLandAreaId(parentId) as List<TEntity>;
            else if (currentType is LandAreaProperty)
                return this.GetLandAreaPropertiesByLandAreaId(parentId, objDB) as List<TEntity>;
            else if (currentType is PlantingAreaProperty)
                return this.GetPlantingAreaPropertiesByPlantingAreaId(parentId) as List<TEntity>;
            else
                throw new NotImplementedException("Method not implemented for entity: " + System.Activator.CreateInstance<TEntity>().GetType().Name);
        }

        /// <summary>
        /// Streams the land areas of one land through a data reader instead of a DataSet, adding
        /// one LandArea per row. It always creates its own Database, so it always closes the
        /// command's connection after the last row.
        /// </summary>
        public List<TEntity> GetLandAreasByLandId(int landId)
        {
            List<JalriNo.Domain.Farming.Entities.LandArea> listAreas = new List<JalriNo.Domain.Farming.Entities.LandArea>();
            SqlDatabase objDB = new SqlDatabase(this.stringConnection);
            using (DbCommand Command = objDB.GetStoredProcCommand("GetLandAreasByLandId"))
            {
                objDB.AddInParameter(Command, "LandId", DbType.Int32, landId);
                IDataReader colum = objDB.ExecuteReader(Command);

                // These starting values are never used for a read, because every ordinal is looked
                // up again inside the loop before the row is mapped.
                int colLandAreaId = 0;
                int colLandId = 0;
                int colCode = 0;
                int colFullCode = 0;
                int colName = 0;
                int colFullName = 0;
                int colArea = 0;
                int colBuildingDate = 0;
                int colCreationUser = 0;
                int colCreationUtcDateTime = 0;
                int colModificationUser = 0;
                int colModificationUtcDateTime = 0;
                int colStatus = 0;
                int colParentId = 0;
                int colChildren = 0;
                int colLevel = 0;
                int colBuiltIn = 0;
                int colDeleted = 0;
                int colGlobalId = 0;
                int colGlobalModificationUtcDate = 0;
                int colPlate = 0;

                while (colum.Read())
                {
                    colLandAreaId = colum.GetOrdinal("LandAreaId");
                    colLandId = colum.GetOrdinal("LandId");
                    colCode = colum.GetOrdinal("Code");
                    colFullCode = colum.GetOrdinal("FullCode");
                    colName = colum.GetOrdinal("Name");
                    colFullName = colum.GetOrdinal("FullName");
                    colArea = colum.GetOrdinal("Area");
                    colBuildingDate = colum.GetOrdinal("BuildingDate");
                    colCreationUser = colum.GetOrdinal("CreationUser");
                    colCreationUtcDateTime = colum.GetOrdinal("CreationUtcDateTime");
                    colModificationUser = colum.GetOrdinal("ModificationUser");
                    colModificationUtcDateTime = colum.GetOrdinal("ModificationUtcDateTime");
                    colStatus = colum.GetOrdinal("Status");
                    colParentId = colum.GetOrdinal("_ParentId");
                    colChildren = colum.GetOrdinal("_Children");
                    colLevel = colum.GetOrdinal("_Level");
                    colBuiltIn = colum.GetOrdinal("_BuiltIn");
                    colDeleted = colum.GetOrdinal("_Deleted");
                    colGlobalId = colum.GetOrdinal("GlobalId");
                    colGlobalModificationUtcDate = colum.GetOrdinal("GlobalModificationUtcDate");
                    colPlate = colum.GetOrdinal("Plate");

                    // Code, FullCode, Name, FullName and CreationUser are read with GetString and
                    // no IsDBNull check, so a NULL in any of them throws. The optional columns go
                    // through IsDBNull first and map NULL to null. This mapping fills Plate, which
                    // GetLandAreasById also reads and GetAllLandAreas does not.
                    listAreas.Add(new JalriNo.Domain.Farming.Entities.LandArea
                    {
                        Id = colum.GetInt32(colLandAreaId).ToString(),
                        LandId = colum.GetInt32(colLandId).ToString(),
                        Code = colum.GetString(colCode),
                        FullCode = colum.GetString(colFullCode),
                        Name = colum.GetString(colName),
                        FullName = colum.GetString(colFullName),
                        Area = colum.GetDecimal(colArea),
                        BuildingDate = colum.IsDBNull(colBuildingDate) ? (DateTime?)null : colum.GetDateTime(colBuildingDate),
                        CreationUser = colum.GetString(colCreationUser),
                        CreationUtcDateTime = colum.GetDateTime(colCreationUtcDateTime),
                        ModificationUser = colum.IsDBNull(colModificationUser) ? null : colum.GetString(colModificationUser),
                        ModificationUtcDateTime = colum.IsDBNull(colModificationUtcDateTime) ? (DateTime?)null : colum.GetDateTime(colModificationUtcDateTime),
                        Status = colum.GetInt32(colStatus),
                        ParentId = colum.IsDBNull(colParentId) ? null : colum.GetInt32(colParentId).ToString(),
                        Children = colum.GetInt32(colChildren),
                        Level = colum.GetInt32(colLevel),
                        BuiltIn = colum.GetBoolean(colBuiltIn),
                        Deleted = colum.IsDBNull(colDeleted) ? (DateTime?)null : colum.GetDateTime(colDeleted),
                        GlobalId = colum.IsDBNull(colGlobalId) ? (Guid?)null : colum.GetGuid(colGlobalId),
                        GlobalModificationUtcDate = colum.IsDBNull(colGlobalModificationUtcDate) ? (DateTime?)null : colum.GetDateTime(colGlobalModificationUtcDate),
                        Plate = colum.IsDBNull(colPlate) ? null : colum.GetString(colPlate)
                    });
                }

                // The Database was created at the top of this method, so this method is the owner
                // of the connection and closes and disposes it here.
                Command.Connection.Close(); Command.Connection.Dispose();
            }
            return listAreas as List<TEntity>;
        }

        /// <summary>
        /// Returns every land area from the GetAllLandAreas procedure, which takes no parameters.
        /// It uses the same reader mapping as GetLandAreasByLandId, but it never reads Plate, so
        /// Plate keeps its default on these entities.
        /// </summary>
        public List<TEntity> GetAllLandAreas()
        {
            List<JalriNo.Domain.Farming.Entities.LandArea> listAreas = new List<JalriNo.Domain.Farming.Entities.LandArea>();
            SqlDatabase objDB = new SqlDatabase(this.stringConnection);
            using (DbCommand Command = objDB.GetStoredProcCommand("GetAllLandAreas"))
            {
                IDataReader colum = objDB.ExecuteReader(Command);

                int colLandAreaId = 0;
                int colLandId = 0;
                int colCode = 0;
                int colFullCode = 0;
                int colName = 0;
                int colFullName = 0;
                int colArea = 0;
                int colBuildingDate = 0;
                int colCreationUser = 0;
                int colCreationUtcDateTime = 0;
                int colModificationUser = 0;
                int colModificationUtcDateTime = 0;
                int colStatus = 0;
                int colParentId = 0;
                int colChildren = 0;
                int colLevel = 0;
                int colBuiltIn = 0;
                int colDeleted = 0;
                int colGlobalId = 0;
                int colGlobalModificationUtcDate = 0;

                while (colum.Read())
                {
                    colLandAreaId = colum.GetOrdinal("LandAreaId");
                    colLandId = colum.GetOrdinal("LandId");
                    colCode = colum.GetOrdinal("Code");
                    colFullCode = colum.GetOrdinal("FullCode");
                    colName = colum.GetOrdinal("Name");
                    colFullName = colum.GetOrdinal("FullName");
                    colArea = colum.GetOrdinal("Area");
                    colBuildingDate = colum.GetOrdinal("BuildingDate");
                    colCreationUser = colum.GetOrdinal("CreationUser");
                    colCreationUtcDateTime = colum.GetOrdinal("CreationUtcDateTime");
                    colModificationUser = colum.GetOrdinal("ModificationUser");
                    colModificationUtcDateTime = colum.GetOrdinal("ModificationUtcDateTime");
                    colStatus = colum.GetOrdinal("Status");
                    colParentId = colum.GetOrdinal("_ParentId");
                    colChildren = colum.GetOrdinal("_Children");
                    colLevel = colum.GetOrdinal("_Level");
                    colBuiltIn = colum.GetOrdinal("_BuiltIn");
                    colDeleted = colum.GetOrdinal("_Deleted");
                    colGlobalId = colum.GetOrdinal("GlobalId");
                    colGlobalModificationUtcDate = colum.GetOrdinal("GlobalModificationUtcDate");

                    // GlobalId is built as an explicit Guid? here; the result is the same as the
                    // conditional form in GetLandAreasByLandId: NULL gives null, anything else the
                    // stored Guid.
                    listAreas.Add(new JalriNo.Domain.Farming.Entities.LandArea
                    {
                        Id = colum.GetInt32(colLandAreaId).ToString(),
                        LandId = colum.GetInt32(colLandId).ToString(),
                        Code = colum.GetString(colCode),
                        FullCode = colum.GetString(colFullCode),
                        Name = colum.GetString(colName),
                        FullName = colum.GetString(colFullName),
                        Area = colum.GetDecimal(colArea),
                        BuildingDate = colum.IsDBNull(colBuildingDate) ? (DateTime?)null : colum.GetDateTime(colBuildingDate),
                        CreationUser = colum.GetString(colCreationUser),
                        CreationUtcDateTime = colum.GetDateTime(colCreationUtcDateTime),
                        ModificationUser = colum.IsDBNull(colModificationUser) ? null : colum.GetString(colModificationUser),
                        ModificationUtcDateTime = colum.IsDBNull(colModificationUtcDateTime) ? (DateTime?)null : colum.GetDateTime(colModificationUtcDateTime),
                        Status = colum.GetInt32(colStatus),
                        ParentId = colum.IsDBNull(colParentId) ? null : colum.GetInt32(colParentId).ToString(),
                        Children = colum.GetInt32(colChildren),
                        Level = colum.GetInt32(colLevel),
                        BuiltIn = colum.GetBoolean(colBuiltIn),
                        Deleted = colum.IsDBNull(colDeleted) ? (DateTime?)null : colum.GetDateTime(colDeleted),
                        GlobalId = (Guid?)(colum.IsDBNull(colGlobalId) ? null : new Guid?(colum.GetGuid(colGlobalId))),
                        GlobalModificationUtcDate = colum.IsDBNull(colGlobalModificationUtcDate) ? (DateTime?)null : colum.GetDateTime(colGlobalModificationUtcDate),
                    });
                }

                Command.Connection.Close(); Command.Connection.Dispose();
            }
            return listAreas as List<TEntity>;
        }

        /// <summary>
        /// Loads monitor rows for the From, To and Id filter and folds them into one schedule per
        /// pair of employee and week. Each schedule holds its land area assignments. A row either
        /// starts a new schedule or adds another assignment to a schedule already built, so the
        /// procedure's rows need not be sorted.
        /// </summary>
        public List<TEntity> GetAllLandAreasMonitorSchedules( int from, int to, int id )
        {
            List<JalriNo.Domain.Farming.Entities.LandAreasMonitorSchedule> listLandAreasMonitorSchedules = new List<JalriNo.Domain.Farming.Entities.LandAreasMonitorSchedule>();
            SqlDatabase objDB = new SqlDatabase(this.stringConnection);
            using (DbCommand Command = objDB.GetStoredProcCommand("GetLandAreasMonitor"))
            {

                // Se agregan los parámetros 
                objDB.AddInParameter(Command, "From", DbType.Int32, from);
                objDB.AddInParameter(Command, "To", DbType.Int32, to);
                objDB.AddInParameter(Command, "Id", DbType.Int32, id);


                IDataReader dr = objDB.ExecuteReader(Command);

                int LandAreasMonitorScheduleId = 0;
                int EmployeeCode = 0;
                int colEmployeeId = 0;
                int colWeekId = 0;
                int LandAreasMonitorAssignmentId = 0;
                int LandAreaId = 0;
                int LandAreaLevel = 0;
                int DateCreated = 0;
                int CreatedBy = 0;

                while (dr.Read())
                {

                    LandAreasMonitorScheduleId = dr.GetOrdinal("LandAreasMonitorScheduleId");
                    EmployeeCode = dr.GetOrdinal("EmployeeCode");
                    colEmployeeId = dr.GetOrdinal("EmployeeId");
                    colWeekId = dr.GetOrdinal("WeekId");
                    LandAreasMonitorAssignmentId = dr.GetOrdinal("LandAreasMonitorAssignmentId");
                    LandAreaId = dr.GetOrdinal("LandAreaId");
                    LandAreaLevel = dr.GetOrdinal("LandAreaLevel");
                    DateCreated = dr.GetOrdinal("DateCreated");
                    CreatedBy = dr.GetOrdinal("CreatedBy");

                    // Exists and then Find both scan the whole list on every row, so the work
                    // grows with rows times schedules. EmployeeId comes from a smallint column
                    // read with GetInt16 and widened for the comparison. Example: rows (employee
                    // 5, week 20, area 101), (5, 20, 102) and (5, 21, 101) give two schedules, the
                    // first with two assignments.
                    if (listLandAreasMonitorSchedules.Exists(p => p.EmployeeId == dr.GetInt16(colEmployeeId) && p.WeekId == dr.GetInt32(colWeekId)))
                    {
                        listLandAreasMonitorSchedules.Find(p => p.EmployeeId == dr.GetInt16(colEmployeeId) && p.WeekId == dr.GetInt32(colWeekId)).LandAreasMonitorAssignments.Add(
                                                                        new Domain.Farming.Entities.LandAreasMonitorAssignment
                                                                        {
                                                                            Id = dr.GetInt32(LandAreasMonitorAssignmentId).ToString(),
                                                                            LandAreaId = dr.GetInt32(LandAreaId),
                                                                            LandAreaLevel = dr.GetInt32(LandAreaLevel),
                                                                            CreatedBy = dr.GetString(CreatedBy),
                                                                            LandAreasMonitorScheduleId = dr.GetInt32(LandAreasMonitorScheduleId),
                                                                        });
                    }
                    else
                    {
                        // The schedule's Id, EmployeeCode, DateCreated and CreatedBy come from the
                        // first row seen for its employee and week. Later rows for the same pair
                        // only add assignments.
                        listLandAreasMonitorSchedules.Add(new Domain.Farming.Entities.LandAreasMonitorSchedule
                        {
                            Id = dr.GetInt32(LandAreasMonitorScheduleId).ToString(),
                            EmployeeCode = dr.GetString(EmployeeCode).ToString(),
                            EmployeeId = Convert.ToInt32(dr.GetInt16(colEmployeeId)),
                            WeekId = dr.GetInt32(colWeekId),
                            DateCreated = dr.GetDateTime(DateCreated),
                            CreatedBy = dr.GetString(CreatedBy),
                            LandAreasMonitorAssignments = new List<Domain.Farming.Entities.LandAreasMonitorAssignment>() {
                                                                        new Domain.Farming.Entities.LandAreasMonitorAssignment
                                                                        {
                                                                            Id = dr.GetInt32(LandAreasMonitorAssignmentId).ToString(),
                                                                            LandAreaId = dr.GetInt32(LandAreaId),
                                                                            LandAreaLevel = dr.GetInt32(LandAreaLevel),
                                                                            DateCreated = dr.GetDateTime(DateCreated),
                                                                            CreatedBy = dr.GetString(CreatedBy),
                                                                            LandAreasMonitorScheduleId = dr.GetInt32(LandAreasMonitorScheduleId),
                                                                        }
                            }
                        });
                    }
                }

                Command.Connection.Close(); Command.Connection.Dispose();
            }
            return listLandAreasMonitorSchedules as List<TEntity>;
        }

        /// <summary>
        /// Writes a batch of schedules and their assignments on one connection and one transaction.
        /// Deleted schedules are removed and added ones are inserted. For every schedule that is
        /// not deleted, its assignments are inserted or deleted according to their own State. The
        /// list is cast back to List&lt;LandAreasMonitorSchedule&gt;, so it must be exactly that
        /// type. Any failure rolls back every statement and rethrows.
        /// </summary>
        public void SaveLandAreasMonitorSchedule(List<TEntity> landAreaMonitorSchedules)
        {
            List<JalriNo.Domain.Farming.Entities.LandAreasMonitorSchedule> data = landAreaMonitorSchedules as List<JalriNo.Domain.Farming.Entities.LandAreasMonitorSchedule>;
            Database objDB = new SqlDatabase(this.stringConnection);
            DbConnection Connection = objDB.CreateConnection();
            Connection.Open();

            // Every command below is attached to this transaction, so the batch commits or rolls
            // back as a whole.
            DbTransaction transaction = Connection.BeginTransaction();
            // Command starts as an empty SqlCommand and is replaced by each stored procedure
            // command. Commit and Rollback reach the transaction through whichever command was
            // built last.
            DbCommand Command = new SqlCommand();
            // Holds the schedule key that the assignment inserts use as their parent id.
            var lastMainInsert = "";
            // Counts executed statements; the count decides only whether Commit is called.
            int savedRecords = 0;
            try
            {
                // This second Database only builds and runs commands. Each execute call passes the
                // transaction, so every statement runs on the connection opened above.
                Database db = new SqlDatabase(this.stringConnection);
                foreach (JalriNo.Domain.Farming.Entities.LandAreasMonitorSchedule entity in data)
                {
                    // A deleted schedule gets one delete call with its id, week and employee. Its
                    // assignments are not visited, because the assignment loop sits in the else
                    // branch.
                    if (entity.State == JalriNo.Domain.Farming.Entities.LandAreasMonitorSchedule.ObjectState.Deleted)
                    {
                        Command = db.GetStoredProcCommand("DeleteLandAreasMonitorSchedule");
                        Command.Connection = Connection;
                        Command.Transaction = transaction;
                        //Se pasan paramametros

                        db.AddInParameter(Command, "LandAreasMonitorScheduleId", DbType.Int32, entity.Id);
                        db.AddInParameter(Command, "WeekId", DbType.Int32, entity.WeekId);
                        db.AddInParameter(Command, "EmployeeId", DbType.Int32, entity.EmployeeId);
                    
                        db.ExecuteNonQuery(Command, Command.Transaction);
                        savedRecords++;
                    }
                    else
                    {
                        if (entity.State == JalriNo.Domain.Farming.Entities.LandAreasMonitorSchedule.ObjectState.Added)
                        {
                            Command = db.GetStoredProcCommand("SaveLandAreasMonitorSchedule");
                            Command.Connection = Connection;
                            Command.Transaction = transaction;
                            //Se pasan paramametros
                            
                            db.AddInParameter(Command, "Id", DbType.String, entity.Id);
                            db.AddInParameter(Command, "EmployeeCode", DbType.String, entity.EmployeeCode);
                            db.AddInParameter(Command, "EmployeeId", DbType.Int32, entity.EmployeeId);
                            db.AddInParameter(Command, "WeekId", DbType.Int32, entity.WeekId);
                            db.AddInParameter(Command, "CreatedBy", DbType.String, entity.CreatedBy);
                            // DateCreated is the local clock at save time, not a value taken from
                            // the entity. ExecuteScalar on the next statement returns the new
                            // schedule's key, kept as text for the assignment inserts.
                            db.AddInParameter(Command, "DateCreated", DbType.DateTime, DateTime.Now);
                            //Se ejecuta el insert en la tabla
                            lastMainInsert = db.ExecuteScalar(Command, Command.Transaction).ToString();
                            savedRecords++;
                        }
                        // An unchanged schedule is not written, but its existing Id becomes the
                        // parent key for any assignments added under it.
                        if (entity.State == JalriNo.Domain.Farming.Entities.LandAreasMonitorSchedule.ObjectState.Unchanged)
                        {
                            lastMainInsert = entity.Id;
                        }
                        // Each assignment is handled by its own State: Added inserts and Deleted
                        // deletes, and any other state writes nothing.
                        foreach (JalriNo.Domain.Farming.Entities.LandAreasMonitorAssignment landAreaMonitorScheduleDetail in entity.LandAreasMonitorAssignments)
                        {
                            if (landAreaMonitorScheduleDetail.State == JalriNo.Domain.Farming.Entities.LandAreasMonitorAssignment.ObjectState.Added)
                            {
                                Command = db.GetStoredProcCommand("SaveLandAreasMonitorAssignment");
                                Command.Connection = Connection;
                                Command.Transaction = transaction;
                                //Se pasan paramametros

                                db.AddInParameter(Command, "Id", DbType.String, landAreaMonitorScheduleDetail.Id);
                                db.AddInParameter(Command, "LandAreaId ", DbType.String, landAreaMonitorScheduleDetail.LandAreaId);
                                db.AddInParameter(Command, "LandAreaLevel", DbType.Int32, landAreaMonitorScheduleDetail.LandAreaLevel);
                                db.AddInParameter(Command, "CreatedBy", DbType.String, landAreaMonitorScheduleDetail.CreatedBy);
                                db.AddInParameter(Command, "DateCreated", DbType.DateTime, DateTime.Now);
                                // The parent key comes either from the insert above or from the
                                // unchanged schedule's Id.
                                db.AddInParameter(Command, "LandAreasMonitorScheduleId", DbType.Int32, lastMainInsert);
                                //Se ejecuta el insert en la tabla
                                db.ExecuteNonQuery(Command, Command.Transaction);
                                savedRecords++;
                            }

                            if (landAreaMonitorScheduleDetail.State == JalriNo.Domain.Farming.Entities.LandAreasMonitorAssignment.ObjectState.Deleted)
                            {
                                Command = db.GetStoredProcCommand("DeleteLandAreasMonitorAssignment");
                                Command.Connection = Connection;
                                Command.Transaction = transaction;
                                //Se pasan paramametros

                                db.AddInParameter(Command, "LandAreasMonitorAssignmentId", DbType.Int32, landAreaMonitorScheduleDetail.Id);

                                db.ExecuteNonQuery(Command, Command.Transaction);
                                savedRecords++;
                            }

                        }
                    }
                }
                // When no statement ran, Commit is skipped, and the finally block closes the
                // connection with the transaction never committed.
                if (savedRecords > 0 )
                {
                    Command.Transaction.Commit();
                }
            }
            catch (Exception e)
            {
                // Rollback undoes every statement of the batch. The rethrown exception keeps only
                // the original message.
                Command.Transaction.Rollback();
                throw new Exception(e.Message);
            }
            finally
            {
                // The connection is closed whether the batch committed, rolled back or wrote
                // nothing.
                Connection.Close();
                Connection.Dispose();
            }


        }



    }
}

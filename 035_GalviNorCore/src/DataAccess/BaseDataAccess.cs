/*
 * Provides a data-access base that builds SQL text, runs it through an ADO.NET provider factory,
 * and maps the rows into attribute-annotated entities, DataTables, dictionary rows, compact
 * column/row lists or expando objects. The constructors fix the schema, connection string,
 * provider factory, timeout and an IDataScripting instance, which the clause builders and command
 * factories read later. A query goes from Build...Clause helpers, which hand fragments to the
 * scripting object, to CreateCommand, then to a reader-based builder that shapes the rows. Many
 * operations exist in three forms: on their own connection that is closed afterward, inside a
 * caller's transaction, or on a caller's command. Paged reads run a second COUNT(*) query over the
 * same filtered set.
 */
using GalviNor.Core.Data;
using GalviNor.Core.Data.Scripting;
using GalviNor.Core.Runtime;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Dynamic;
using DataView = GalviNor.Core.Data.DataView;
using DbColumn = GalviNor.Core.Data.DbColumn;
using ParameterDirection = System.Data.ParameterDirection;

namespace GalviNor.Core.DataAccess
{
    public partial class BaseDataAccess
    {
        #region Private Members

        /// <summary>
        /// Default schema, used to qualify single-part view names and table attributes whose Schema
        /// is empty; it is also handed to the scripting object at construction.
        /// </summary>
        private string schema;
        private bool allowEmptyStrings = false;
        private int defaultTimeout = 0;
        /// <summary>
        /// Creates every command, connection and data adapter this class uses, so it decides which
        /// database client runs the generated SQL.
        /// </summary>
        private DbProviderFactory databaseProviderFactory;
        /// <summary>
        /// Produces the SQL fragments: select and grouping lists, filter clauses, sort clauses,
        /// normalized object names and whole scalar scripts. Its Schema is set to this instance's
        /// schema so both qualify names alike.
        /// </summary>
        private IDataScripting dataScripting;

        #endregion Private Members

        #region Protected Members

        /// <summary>
        /// Applied to each new connection that CreateCommand builds for non-transactional calls;
        /// transactional overloads use the transaction's connection and never read it.
        /// </summary>
        protected string connectionString;

        #endregion Protected Members

        #region Constructors
        /// <summary>
        /// Uses the SqlClient provider, the dbo schema and a 60-second command timeout. The
        /// scripting type is looked up by name in one assembly and then in a second; if neither has
        /// it, the type stays null and Activator.CreateInstance throws ArgumentNullException, so
        /// construction fails.
        /// </summary>
        public BaseDataAccess(string connectionString)
        {
            this.AllowEmptyStrings = false;
            this.schema = "dbo";
            this.connectionString = connectionString;
            // GetFactory throws if this invariant name is not registered with DbProviderFactories
            // in the running process.
            this.databaseProviderFactory = DbProviderFactories.GetFactory("System.Data.SqlClient");
            this.DefaultTimeout = 60;
            // The false argument makes an absent assembly or type return null instead of throwing,
            // which lets the next line try the alternate assembly.
            Type sqlDataScriptingType = System.Type.GetType("GalviNor.Core.Data.Scripting.SqlDataScripting, GalviNor.Core.Data", false);
            if (sqlDataScriptingType == null) sqlDataScriptingType = System.Type.GetType("GalviNor.Core.Data.Scripting.SqlDataScripting, GalviNor.Core.Win.Data", false);
            this.dataScripting = (IDataScripting)Activator.CreateInstance(sqlDataScriptingType);
            // Keeps the scripting object's qualifier aligned with this instance's schema so
            // scripted object names and hand-built names use the same default.
            this.dataScripting.Schema = schema;
        }

        //Constructor with schema, connectionString.
        public BaseDataAccess(string schema, string connectionString)
        {
            this.AllowEmptyStrings = false;
            this.schema = schema;
            this.connectionString = connectionString;
            this.databaseProviderFactory = DbProviderFactories.GetFactory("System.Data.SqlClient");
            this.DefaultTimeout = 60;
            Type sqlDataScriptingType = System.Type.GetType("GalviNor.Core.Data.Scripting.SqlDataScripting, GalviNor.Core.Data", false);
            if (sqlDataScriptingType == null) sqlDataScriptingType = System.Type.GetType("GalviNor.Core.Data.Scripting.SqlDataScripting, GalviNor.Core.Win.Data", false);
            this.dataScripting = (IDataScripting)Activator.CreateInstance(sqlDataScriptingType);
            this.dataScripting.Schema = schema;
        }

        //Constructor with schema, connectionString and databaseProvider Types.
        public BaseDataAccess(string schema, string connectionString, string databaseProviderType)
        {
            this.AllowEmptyStrings = false;
            this.schema = schema;
            this.connectionString = connectionString;
            // databaseProviderType is an invariant provider name resolved through
            // DbProviderFactories, replacing the fixed SqlClient lookup of the shorter
            // constructors.
            this.databaseProviderFactory = DbProviderFactories.GetFactory(databaseProviderType);
            this.DefaultTimeout = 60;
            Type sqlDataScriptingType = System.Type.GetType("GalviNor.Core.Data.Scripting.SqlDataScripting, GalviNor.Core.Data", false);
            if (sqlDataScriptingType == null) sqlDataScriptingType = System.Type.GetType("GalviNor.Core.Data.Scripting.SqlDataScripting, GalviNor.Core.Win.Data", false);
            this.dataScripting = (IDataScripting)Activator.CreateInstance(sqlDataScriptingType);
            this.dataScripting.Schema = schema;
        }

        //Constructor with schema, connectionString and databaseProvider an object Type.
        public BaseDataAccess(string schema, string connectionString, DbProviderFactory databaseProvider)
        {
            this.AllowEmptyStrings = false;
            this.schema = schema;
            this.connectionString = connectionString;
            // The given factory is stored as passed; nothing calls it until CreateCommand or
            // CreateDataAdapter runs.
            this.databaseProviderFactory = databaseProvider;
            this.DefaultTimeout = 60;
            Type sqlDataScriptingType = System.Type.GetType("GalviNor.Core.Data.Scripting.SqlDataScripting, GalviNor.Core.Data", false);
            if (sqlDataScriptingType == null) sqlDataScriptingType = System.Type.GetType("GalviNor.Core.Data.Scripting.SqlDataScripting, GalviNor.Core.Win.Data", false);
            this.dataScripting = (IDataScripting)Activator.CreateInstance(sqlDataScriptingType);
            this.dataScripting.Schema = schema;
        }

        //Constructor with schema, connectionString, databaseProvider and defaultTimeout Types.
        public BaseDataAccess(string schema, string connectionString, string databaseProviderType, int defaultTimeout)
        {
            this.AllowEmptyStrings = false;
            this.schema = schema;
            this.connectionString = connectionString;
            this.databaseProviderFactory = DbProviderFactories.GetFactory(databaseProviderType);
            // The caller's timeout replaces the 60-second default; CreateCommand copies it into
            // each command it builds.
            this.DefaultTimeout = defaultTimeout;
            Type sqlDataScriptingType = System.Type.GetType("GalviNor.Core.Data.Scripting.SqlDataScripting, GalviNor.Core.Data", false);
            if (sqlDataScriptingType == null) sqlDataScriptingType = System.Type.GetType("GalviNor.Core.Data.Scripting.SqlDataScripting, GalviNor.Core.Win.Data", false);
            this.dataScripting = (IDataScripting)Activator.CreateInstance(sqlDataScriptingType);
            this.dataScripting.Schema = schema;
        }

        //Contructor with schema, connectionString, database provider object and default timeout.
        public BaseDataAccess(
            string schema,
            string connectionString,
            DbProviderFactory databaseProvider,
            int defaultTimeout)
        {
            this.AllowEmptyStrings = false;
            this.schema = schema;
            this.connectionString = connectionString;
            this.databaseProviderFactory = databaseProvider;
            this.DefaultTimeout = defaultTimeout;
            Type sqlDataScriptingType = System.Type.GetType("GalviNor.Core.Data.Scripting.SqlDataScripting, GalviNor.Core.Data", false);
            if (sqlDataScriptingType == null) sqlDataScriptingType = System.Type.GetType("GalviNor.Core.Data.Scripting.SqlDataScripting, GalviNor.Core.Win.Data", false);
            this.dataScripting = (IDataScripting)Activator.CreateInstance(sqlDataScriptingType);
            this.dataScripting.Schema = schema;
        }

        //Constructor with schema, connectionString, databaseProvider, defaultTimeout and data scripting provider type name.
        public BaseDataAccess(
           string schema,
           string connectionString,
           string databaseProviderType,
           int defaultTimeout,
           string dataScriptingProviderType)
        {
            this.AllowEmptyStrings = false;
            this.schema = schema;
            this.connectionString = connectionString;
            this.databaseProviderFactory = DbProviderFactories.GetFactory(databaseProviderType);
            this.DefaultTimeout = defaultTimeout;
            // dataScriptingProviderType is an assembly-qualified type name. Type.GetType returns
            // null for a name it cannot resolve, and CreateInstance then throws, so a bad name
            // fails here at construction rather than at the first query.
            this.dataScripting = (IDataScripting)Activator.CreateInstance(Type.GetType(dataScriptingProviderType));
            this.dataScripting.Schema = schema;
        }

        //Constructor with schema, connectionString, databaseProvider, defaultTimeout and data scripting provider object.
        public BaseDataAccess(
           string schema,
           string connectionString,
           string databaseProviderType,
           int defaultTimeout,
           IDataScripting dataScriptingProvider)
        {
            this.AllowEmptyStrings = false;
            this.schema = schema;
            this.connectionString = connectionString;
            this.databaseProviderFactory = DbProviderFactories.GetFactory(databaseProviderType);
            this.DefaultTimeout = defaultTimeout;
            // The supplied scripting object is used directly instead of being created by
            // reflection, and its Schema is then set to this constructor's schema.
            this.dataScripting = dataScriptingProvider;
            this.dataScripting.Schema = schema;
        }

        #endregion Constructors

        #region Public Properties

        public bool AllowEmptyStrings
        {
            get
            {
                return this.allowEmptyStrings;
            }
            set
            {
                this.allowEmptyStrings = value;
            }
        }

        /// <summary>
        /// Read by CreateCommand at the moment each command is built, so changing it affects only
        /// commands created afterward, not ones already handed out. ADO.NET measures CommandTimeout
        /// in seconds.
        /// </summary>
        public int DefaultTimeout
        {
            get
            {
                return this.defaultTimeout;
            }
            set
            {
                this.defaultTimeout = value;
            }
        }

        #endregion Public Properties

        #region Public Methods

        /// <summary>
        /// Convert the table row as a business entity.
        /// It is designed to be used in conjunction with GetEntity and GetEntities methods
        /// </summary>
        /// <typeparam name="EntityType">Entity business object.</typeparam>
        /// <param name="dataReader">Data reader.</param>
        /// <returns></returns>
        protected EntityType BuildEntity<EntityType>(IDataReader dataReader)
        {
            // Requires a public parameterless constructor; Activator.CreateInstance<T> throws
            // MissingMethodException for a type without one.
            EntityType entity = Activator.CreateInstance<EntityType>();
            Type entityRuntimeType = typeof(EntityType);

            //Get the table metadata in the custom entity.
            DatabaseTableAttribute dbTable = MetadataManager.GetAttribute<DatabaseTableAttribute>(entityRuntimeType);
            // The table attribute is needed later to derive primary-key column names, so an
            // unmarked type is rejected before any property is read.
            if (dbTable == null)
                throw new Exception("DatabaseTable attribute must be defined. " + entityRuntimeType.FullName);

            // Only public instance properties are visited, and read-only ones are skipped by the
            // CanWrite test below.
            PropertyInfo[] entityProperties = entityRuntimeType.GetProperties();
            foreach (PropertyInfo property in entityProperties)
            {
                if (property.CanWrite)
                {
                    //Section to load column properties.
                    DatabaseColumnAttribute attribute = MetadataManager.GetAttribute<DatabaseColumnAttribute>(property);
                    // A column attribute takes precedence: a property that has one is never also
                    // treated as a primary or foreign key in this pass.
                    if (attribute != null)
                    {
                        if (!attribute.GetObjectBinding)
                        {
                            // Plain column: reading the reader by name throws
                            // IndexOutOfRangeException when the result lacks that column, so the
                            // query must return every mapped column. Convert.Cast then turns the
                            // raw value into the property's type before it is assigned.
                            object value = Convert.Cast(dataReader[attribute.ColumnName], property.PropertyType);
                            property.SetValue(entity, value, null);
                        }
                        else if (attribute.GetObjectBinding)
                        {
                            // Object binding: a NULL column leaves the property null instead of
                            // trying to load a related entity with a null id.
                            if (dataReader[attribute.ColumnName] == null || dataReader[attribute.ColumnName] == System.DBNull.Value)
                            {
                                property.SetValue(entity, null, null);
                            }
                            else
                            {
                                // The column value becomes the Id argument of GetEntityByID, which
                                // runs its own query on its own connection, so each bound property
                                // costs one extra round trip for every row read.
                                object[] methodArgs = { dataReader[attribute.ColumnName] };
                                Type[] methodArgTypes = { property.PropertyType };

                                // The overload is found by name and a one-element parameter-type
                                // array holding the property type, then closed over that same
                                // type. The nested load therefore returns an instance of the
                                // property's type, built by BuildEntity in turn, so nested types
                                // with their own bindings recurse the same way.
                                MethodInfo genericMethodInfo = this.GetType().GetMethod("GetEntityByID", methodArgTypes);
                                MethodInfo genericPrivateMethodInfo = genericMethodInfo.MakeGenericMethod(property.PropertyType);

                                object genericMethodResult = genericPrivateMethodInfo.Invoke(this, methodArgs);
                                object value = Convert.Cast(genericMethodResult, property.PropertyType);
                                property.SetValue(entity, value, null);
                            }
                        }
                    }
                    else
                    {
                        //Section to load primary keys.
                        DatabasePrimaryKeyAttribute primaryKeyAttribute = MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(property);
                        // Primary-key property without a column attribute: the column name comes
                        // from MetadataManager, which receives both the key attribute and the
                        // table attribute.
                        if (primaryKeyAttribute != null)
                        {
                            string primaryKeyColumnName = MetadataManager.GetPrimaryKeyColumnName(primaryKeyAttribute, dbTable);
                            object value = Convert.Cast(dataReader[primaryKeyColumnName], property.PropertyType);
                            property.SetValue(entity, value, null);
                        }
                        else
                        {
                            //Section to load foreign keys.
                            DatabaseForeignKeyAttribute foreignKeyAttribute = MetadataManager.GetAttribute<DatabaseForeignKeyAttribute>(property);
                            // Only foreign keys marked for object binding and typed as List<T> are
                            // loaded; any other property without these attributes keeps the value
                            // the constructor gave it.
                            if (foreignKeyAttribute != null
                                && foreignKeyAttribute.GetObjectBinding
                                && property.PropertyType.IsGenericType
                                && property.PropertyType.GetGenericTypeDefinition() == typeof(List<>))
                            {
                                //Ask for the first primary key defined for an entity, and suppose it is the unique id of a tale.
                                List<DatabaseColumnPropertyValue> primaryKeys = this.GetPrimaryKeys(entity, null);
                                // With a null Id, GetPrimaryKeys reads key values from the
                                // half-built entity, but only the first key's column name is used
                                // here; the key value itself is read from the current reader row.
                                object primaryKeyId = dataReader[primaryKeys[0].ColumnName];

                                // The T of List<T> is the child entity type passed as the generic
                                // argument to GetForeignKeyEntities.
                                Type[] listGenericTypes = property.PropertyType.GetGenericArguments();
                                if (listGenericTypes == null || listGenericTypes.Length == 0)
                                    throw new Exception("Foreign key objects require a generic type defined. " + entityRuntimeType.FullName);

                                Type listGenericType = listGenericTypes[0];

                                if (primaryKeys == null || primaryKeys.Count == 0)
                                    throw new Exception("Primary key must be defined. " + entityRuntimeType.FullName);

                                // Only a single-column key can be compared with one child column,
                                // so composite keys are refused.
                                if (primaryKeys.Count > 1)
                                    throw new Exception("Foreign key objects require a unique primary key defined. " + entityRuntimeType.FullName);

                                BindingFlags bindingFlags =
                                    BindingFlags.Instance
                                    | BindingFlags.Public;

                                // The foreign-key attribute's ColumnName names the child-table
                                // column compared with this row's key, e.g. child rows WHERE
                                // [ParentId] = 12 when this row's key value is 12.
                                object[] methodArgs = { foreignKeyAttribute.ColumnName, primaryKeyId };
                                Type[] methodArgTypes = { listGenericType };

                                // Looked up among public instance methods by name alone; GetMethod
                                // throws AmbiguousMatchException if more than one public method on
                                // the runtime type has that name.
                                MethodInfo genericMethodInfo = this.GetType().GetMethod("GetForeignKeyEntities", bindingFlags);
                                MethodInfo genericPrivateMethodInfo = genericMethodInfo.MakeGenericMethod(methodArgTypes);

                                object genericMethodResult = genericPrivateMethodInfo.Invoke(this, methodArgs);
                                // The list returned by the closed method is cast to the property
                                // type and assigned, replacing whatever list the constructor
                                // created.
                                object value = Convert.Cast(genericMethodResult, property.PropertyType);
                                property.SetValue(entity, value, null);
                            }
                        }
                    }
                }
            }

            // The entity is returned even when no attribute matched a property; such properties
            // keep their constructed values.
            return entity;
        }

        /// <summary>
        /// Builds a key-based SELECT for EntityType and loads the first matching row on a new
        /// connection; returns default(EntityType), null for reference types, when no row matches.
        /// </summary>
        public EntityType GetEntityByID<EntityType>(object Id)
        {
            return this.GetEntity<EntityType>(this.BuildSqlSelectEntityByIdClause<EntityType>(Id));
        }

        /// <summary>
        /// Same lookup run on the transaction's connection, which stays open so the caller can
        /// commit or roll back afterward.
        /// </summary>
        public EntityType GetEntityByID<EntityType>(object Id, IDbTransaction transaction)
        {
            return this.GetEntity<EntityType>(this.BuildSqlSelectEntityByIdClause<EntityType>(Id), transaction);
        }

        /// <summary>
        /// Same lookup run on a caller-owned command, whose CommandText is overwritten by the
        /// generated SELECT.
        /// </summary>
        public EntityType GetEntityByID<EntityType>(object Id, IDbCommand command)
        {
            return this.GetEntity<EntityType>(this.BuildSqlSelectEntityByIdClause<EntityType>(Id), command);
        }

        /// <summary>
        /// Runs the query on a new connection and maps only the first row; any further rows are
        /// ignored. The finally block closes the reader and then the connection whether mapping
        /// succeeds or throws.
        /// </summary>
        public EntityType GetEntity<EntityType>(string sqlCommandText)
        {
            EntityType entity = default(EntityType);
            IDataReader reader = null;
            IDbCommand command = this.CreateCommand(sqlCommandText);

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                if (reader.Read())
                    entity = this.BuildEntity<EntityType>(reader);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                this.CloseCommand(command, reader);
            }

            return entity;
        }

        /// <summary>
        /// Transactional variant: the command borrows the transaction's connection, so finally
        /// closes only the reader, freeing the connection for the transaction's next command while
        /// leaving it open.
        /// </summary>
        public EntityType GetEntity<EntityType>(string sqlCommandText, IDbTransaction transaction)
        {
            EntityType entity = default(EntityType);
            IDataReader reader = null;
            IDbCommand command = this.CreateCommand(sqlCommandText, transaction);

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                if (reader.Read())
                    entity = this.BuildEntity<EntityType>(reader);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                this.CloseReader(reader);
            }

            return entity;
        }

        /// <summary>
        /// Caller-command variant: the command's text is replaced and its connection opened if
        /// closed; command and connection stay with the caller and only the reader is closed.
        /// </summary>
        public EntityType GetEntity<EntityType>(string sqlCommandText, IDbCommand command)
        {
            EntityType entity = default(EntityType);
            IDataReader reader = null;
            command.CommandText = sqlCommandText;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                if (reader.Read())
                    entity = this.BuildEntity<EntityType>(reader);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                this.CloseReader(reader);
            }

            return entity;
        }

        /// <summary>
        /// Get table data returning table header info too.
        /// </summary>
        /// <typeparam name="EntityType"></typeparam>
        /// <returns></returns>
        public List<EntityType> GetEntities<EntityType>()
        {
            // Reads the entity's whole table with SELECT *, so every mapped column is available to
            // BuildEntity; the result is one entity per row.
            Type entityRuntimeType = typeof(EntityType);

            DatabaseTableAttribute tableAttribute = MetadataManager.GetAttribute<DatabaseTableAttribute>(entityRuntimeType);
            if (tableAttribute == null)
                throw new Exception("DatabaseTable attribute must be defined. " + entityRuntimeType.FullName);

            // Schema resolution: the attribute's own schema wins, otherwise the instance schema,
            // and both are trimmed, e.g. an attribute Schema of " sales " yields [sales].
            string sqlSchema = "";
            if (string.IsNullOrEmpty(tableAttribute.Schema))
                sqlSchema = this.schema.Trim();
            else
                sqlSchema = tableAttribute.Schema.Trim();

            // The schema and table name are wrapped in brackets here directly rather than through
            // the scripting object; the table name is used untrimmed.
            string sqlCommandText = " SELECT * FROM [" + sqlSchema + "].[" + tableAttribute.Name + "] ";

            return GetEntities<EntityType>(sqlCommandText);
        }

        /// <summary>
        /// Get table data for a foreign key returning table header info too.
        /// </summary>
        /// <typeparam name="EntityType"></typeparam>
        /// <returns></returns>
        public List<EntityType> GetForeignKeyEntities<EntityType>(string primaryKeyColumn, object primaryKeyId)
        {
            // Loads the child rows whose primaryKeyColumn equals primaryKeyId; BuildEntity invokes
            // it by reflection to fill List<T> foreign-key properties.
            Type entityRuntimeType = typeof(EntityType);

            DatabaseTableAttribute tableAttribute = MetadataManager.GetAttribute<DatabaseTableAttribute>(entityRuntimeType);
            if (tableAttribute == null)
                throw new Exception("DatabaseTable attribute must be defined. " + entityRuntimeType.FullName);

            if (string.IsNullOrEmpty(primaryKeyColumn))
                throw new Exception("Primary key column parameter cannot be null value. " + entityRuntimeType.FullName);

            // DBNull is refused as well as null, so a NULL key read from a reader row is stopped
            // here before any SQL is built.
            if (primaryKeyId == null || primaryKeyId == System.DBNull.Value)
                throw new Exception("Primary key id parameter cannot be null value. " + entityRuntimeType.FullName);

            string sqlSchema = "";
            if (string.IsNullOrEmpty(tableAttribute.Schema))
                sqlSchema = this.schema.Trim();
            else
                sqlSchema = tableAttribute.Schema.Trim();

            // The key value goes through ValueToSqlCommandText, so an int key 12 gives WHERE
            // [ParentId] = 12 and a Guid key becomes a quoted literal.
            string sqlCommandText = " SELECT * FROM [" + sqlSchema + "].[" + tableAttribute.Name + "] "
                    + " WHERE [" + primaryKeyColumn + "] = " + this.ValueToSqlCommandText(primaryKeyId);

            return GetEntities<EntityType>(sqlCommandText);
        }

        /// <summary>
        /// Maps every row of the result into a new entity on a new connection that is closed in
        /// finally; an empty result gives an empty list, never null.
        /// </summary>
        public List<EntityType> GetEntities<EntityType>(string sqlCommandText)
        {
            List<EntityType> entities = new List<EntityType>();
            IDataReader reader = null;
            IDbCommand command = this.CreateCommand(sqlCommandText);

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                while (reader.Read())
                    entities.Add(BuildEntity<EntityType>(reader));
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                this.CloseCommand(command, reader);
            }

            return entities;
        }

        /// <summary>
        /// Transactional list read: same mapping, but only the reader is closed so the
        /// transaction's connection remains usable for later statements.
        /// </summary>
        public List<EntityType> GetEntities<EntityType>(string sqlCommandText, IDbTransaction transaction)
        {
            List<EntityType> entities = new List<EntityType>();
            IDataReader reader = null;
            IDbCommand command = this.CreateCommand(sqlCommandText, transaction);

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                while (reader.Read())
                    entities.Add(BuildEntity<EntityType>(reader));
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                this.CloseReader(reader);
            }

            return entities;
        }

        /// <summary>
        /// List read on a caller's command: its CommandText is overwritten and the command and its
        /// connection are left open for the caller to reuse.
        /// </summary>
        public List<EntityType> GetEntities<EntityType>(string sqlCommandText, IDbCommand command)
        {
            List<EntityType> entities = new List<EntityType>();
            IDataReader reader = null;
            command.CommandText = sqlCommandText;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                while (reader.Read())
                    entities.Add(BuildEntity<EntityType>(reader));
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                this.CloseReader(reader);
            }

            return entities;
        }

        /// <summary>
        /// Save entity on database table.
        /// </summary>
        /// <typeparam name="EntityType"></typeparam>
        /// <param name="entity">Business entity.</param>
        /// <returns></returns>
        public EntityType SaveEntity<EntityType>(EntityType entity)
        {
            // The cast fixes which two-argument SaveEntity overload receives the null, so the
            // entity is saved without a surrounding transaction.
            return this.SaveEntity<EntityType>(entity, (IDbTransaction)null);
        }

        /// <summary>
        /// Counts the rows GetDataView would return before paging. The filtered, grouped query is
        /// wrapped in a WITH Temp CTE and counted, so with GROUP BY the result is the number of
        /// groups, e.g. 1,000 rows falling into 3 groups count as 3. Returns 0 without querying
        /// when the scripting object yields an empty select list.
        /// </summary>
        public int GetDataViewTotalItems(GetDataViewArgs args)
        {
            int totalItems = 0;

            //Create a query to know the grids total rows.
            //This query is provisional, selecting all the data into a Temp WITH object.
            //And it is going to change according with a database provider functionality.
            string sqlSelectClause;
            string sqlGroupByClause;
            this.BuildSqlSelectClause(args.Columns, out sqlSelectClause, out sqlGroupByClause);

            if (sqlSelectClause != "")
            {
                string sqlWhereClause = this.BuildSqlWhereClause(args.FilterGroups);
                string sqlHavingClause = this.BuildSqlHavingClause(args.GroupingFilterGroups);

                StringBuilder query = new StringBuilder();
                query.AppendFormat("WITH Temp AS (SELECT {0} ", sqlSelectClause);
                query.AppendFormat("FROM {0} ", this.NormalizeViewName(args.ViewName));
                query.AppendFormat("{0} ", sqlWhereClause);
                // GROUP BY and HAVING are added only when the select script produced grouping
                // columns; without grouping the HAVING filters are left out entirely.
                if (sqlGroupByClause.ToString() != "")
                {
                    query.AppendFormat("GROUP BY {0} ", sqlGroupByClause);
                    query.AppendFormat("{0} ", sqlHavingClause);
                }
                query.Append(") ");
                query.Append("SELECT COUNT(*) FROM Temp ");

                // COUNT(*) returns an int on SQL Server, so the unboxing cast matches; a provider
                // returning a 64-bit count would make this cast throw InvalidCastException.
                totalItems = (int)this.ExecuteScalar(query.ToString());
            }

            return totalItems;
        }


        /// <summary>
        /// Runs the page query first, then decides whether a second count query is needed. Without
        /// valid paging, or when the page is empty, TotalItems is the number of rows returned;
        /// otherwise a COUNT(*) over the same CTE gives the total across all pages, e.g. a full
        /// page of 20 out of 173 matching rows reports 173.
        /// </summary>
        public DataViewResult GetDataView(GetDataViewArgs args)
        {
            DataViewResult resultBag = null;
            StringBuilder sqlCommandText = new StringBuilder();

            //Get the data related with the view including paging columns in the sql command.
            try
            {
                resultBag = new DataViewResult();

                // BuildSqlCommandText applies the paging window, so DataView holds only the
                // requested page's rows, not the whole result.
                sqlCommandText.Append(this.BuildSqlCommandText(args));
                resultBag.DataView = this.BuildDataView(sqlCommandText.ToString());
                resultBag.Paging = args.Paging;
                resultBag.SqlCommandText = sqlCommandText.ToString();

                // An empty page skips counting; this includes a page number past the last page,
                // which therefore reports 0 total items.
                if (resultBag.DataView.Rows.Count == 0
                    || resultBag.Paging == null
                    || resultBag.Paging.ItemsPerPage <= 0
                    || resultBag.Paging.CurrentPage <= 0
                    )
                {
                    resultBag.TotalItems = resultBag.DataView.Rows.Count;
                    resultBag.SqlCommandText = sqlCommandText.ToString();
                }
                else
                {
                    string sqlSelectClause;
                    string sqlGroupByClause;
                    this.BuildSqlSelectClause(args.Columns, out sqlSelectClause, out sqlGroupByClause);
                    string sqlSortsClause = this.BuildSqlSortsClause(args.Sorts);
                    string sqlWhereClause = this.BuildSqlWhereClause(args.FilterGroups);
                    string sqlHavingClause = this.BuildSqlHavingClause(args.GroupingFilterGroups);

                    // The builder is replaced by the count query, so on this path SqlCommandText
                    // on the result ends up holding the count statement rather than the page
                    // query.
                    sqlCommandText = new StringBuilder();
                    // Same CTE shape as the paged query in BuildSqlCommandText minus the BETWEEN
                    // window, so the count covers every page of the filtered and grouped set.
                    sqlCommandText.AppendFormat("WITH Temp AS (SELECT ROW_NUMBER() OVER({0}) AS 'IndexId' , {1} ", sqlSortsClause, sqlSelectClause);
                    sqlCommandText.AppendFormat("FROM {0} ", this.NormalizeViewName(args.ViewName));
                    sqlCommandText.AppendFormat("{0} ", sqlWhereClause);
                    if (sqlGroupByClause.ToString() != "")
                    {
                        sqlCommandText.AppendFormat("GROUP BY {0} ", sqlGroupByClause);
                        sqlCommandText.AppendFormat("{0} ", sqlHavingClause);
                    }
                    sqlCommandText.Append(") ");
                    sqlCommandText.Append("SELECT COUNT(*) FROM Temp ");

                    resultBag.SqlCommandText = sqlCommandText.ToString();
                    resultBag.TotalItems = (int)this.ExecuteScalar(sqlCommandText.ToString());
                }
            }
            catch (Exception ex)
            {
                // The builder holding whichever query was being built or run is stored in ex.Data
                // under sqlCommandText; the value is the StringBuilder itself, not a string.
                ex.Data["sqlCommandText"] = sqlCommandText;
                throw ex;
            }

            return resultBag;
        }

        /// <summary>
        /// Get the data related with the view including paging columns in the sql command.
        /// </summary>
        /// <param name="args">Invoking args to get the data view.</param>
        /// <returns></returns>
        public DataCollectionResult GetDataCollection(GetDataViewArgs args)
        {
            DataCollectionResult resultBag = null;
            StringBuilder sqlCommandText = new StringBuilder();

            //Get the data related with the view including paging columns in the sql command.
            try
            {
                resultBag = new DataCollectionResult();

                sqlCommandText.Append(this.BuildSqlCommandText(args));
                // Same flow as GetDataView, but each row becomes a name-to-value dictionary and
                // the column list is taken from the first row read.
                resultBag.Data = this.BuildDataCollection(sqlCommandText.ToString());
                resultBag.Paging = args.Paging;
                resultBag.SqlCommandText = sqlCommandText.ToString();

                // With no rows the collection also has no columns, since BuildDataCollection
                // records columns only while reading the first row.
                if (resultBag.Data.Rows.Count == 0
                    || resultBag.Paging == null
                    || resultBag.Paging.ItemsPerPage <= 0
                    || resultBag.Paging.CurrentPage <= 0
                    )
                {
                    resultBag.TotalItems = resultBag.Data.Rows.Count;
                    resultBag.SqlCommandText = sqlCommandText.ToString();
                }
                else
                {
                    string sqlSelectClause;
                    string sqlGroupByClause;
                    this.BuildSqlSelectClause(args.Columns, out sqlSelectClause, out sqlGroupByClause);
                    string sqlSortsClause = this.BuildSqlSortsClause(args.Sorts);
                    string sqlWhereClause = this.BuildSqlWhereClause(args.FilterGroups);
                    string sqlHavingClause = this.BuildSqlHavingClause(args.GroupingFilterGroups);

                    sqlCommandText = new StringBuilder();
                    sqlCommandText.AppendFormat("WITH Temp AS (SELECT ROW_NUMBER() OVER({0}) AS 'IndexId' , {1} ", sqlSortsClause, sqlSelectClause);
                    sqlCommandText.AppendFormat("FROM {0} ", this.NormalizeViewName(args.ViewName));
                    sqlCommandText.AppendFormat("{0} ", sqlWhereClause);
                    if (sqlGroupByClause.ToString() != "")
                    {
                        sqlCommandText.AppendFormat("GROUP BY {0} ", sqlGroupByClause);
                        sqlCommandText.AppendFormat("{0} ", sqlHavingClause);
                    }
                    sqlCommandText.Append(") ");
                    sqlCommandText.Append("SELECT COUNT(*) FROM Temp ");

                    resultBag.SqlCommandText = sqlCommandText.ToString();
                    resultBag.TotalItems = (int)ExecuteScalar(sqlCommandText.ToString());
                }
            }
            catch (Exception ex)
            {
                ex.Data["sqlCommandText"] = sqlCommandText;
                throw ex;
            }

            return resultBag;
        }

        /// <summary>
        /// Same paging and counting flow as GetDataView, returning the column names once plus
        /// positional row lists instead of named cells, which keeps wide result sets smaller.
        /// </summary>
        public GalviNor.Core.Data.CompactDataResult GetCompactData(GetDataViewArgs args)
        {
            GalviNor.Core.Data.CompactDataResult resultBag = null;
            StringBuilder sqlCommandText = new StringBuilder();

            //Get the data related with the view including paging columns in the sql command.
            try
            {
                resultBag = new GalviNor.Core.Data.CompactDataResult();

                sqlCommandText.Append(this.BuildSqlCommandText(args));
                resultBag.Data = this.BuildCompactData(sqlCommandText.ToString());
                resultBag.Paging = args.Paging;
                resultBag.SqlCommandText = sqlCommandText.ToString();

                if (resultBag.Data.Rows.Count == 0
                    || resultBag.Paging == null
                    || resultBag.Paging.ItemsPerPage <= 0
                    || resultBag.Paging.CurrentPage <= 0
                    )
                {
                    resultBag.TotalItems = resultBag.Data.Rows.Count;
                    resultBag.SqlCommandText = sqlCommandText.ToString();
                }
                else
                {
                    string sqlSelectClause;
                    string sqlGroupByClause;
                    this.BuildSqlSelectClause(args.Columns, out sqlSelectClause, out sqlGroupByClause);
                    string sqlSortsClause = this.BuildSqlSortsClause(args.Sorts);
                    string sqlWhereClause = this.BuildSqlWhereClause(args.FilterGroups);
                    string sqlHavingClause = this.BuildSqlHavingClause(args.GroupingFilterGroups);

                    sqlCommandText = new StringBuilder();
                    sqlCommandText.AppendFormat("WITH Temp AS (SELECT ROW_NUMBER() OVER({0}) AS 'IndexId' , {1} ", sqlSortsClause, sqlSelectClause);
                    sqlCommandText.AppendFormat("FROM {0} ", this.NormalizeViewName(args.ViewName));
                    sqlCommandText.AppendFormat("{0} ", sqlWhereClause);
                    if (sqlGroupByClause.ToString() != "")
                    {
                        sqlCommandText.AppendFormat("GROUP BY {0} ", sqlGroupByClause);
                        sqlCommandText.AppendFormat("{0} ", sqlHavingClause);
                    }
                    sqlCommandText.Append(") ");
                    sqlCommandText.Append("SELECT COUNT(*) FROM Temp ");

                    resultBag.SqlCommandText = sqlCommandText.ToString();
                    resultBag.TotalItems = (int)this.ExecuteScalar(sqlCommandText.ToString());
                }
            }
            catch (Exception ex)
            {
                ex.Data["sqlCommandText"] = sqlCommandText;
                throw ex;
            }

            return resultBag;
        }

        /// <summary>
        /// Same flow, returning one ExpandoObject per row so callers can read columns as dynamic
        /// members; the empty test uses the list's Count because there is no Rows wrapper.
        /// </summary>
        public GalviNor.Core.Data.ExpandoObjectsDataResult GetExpandoObjects(GetDataViewArgs args)
        {
            GalviNor.Core.Data.ExpandoObjectsDataResult resultBag = null;
            StringBuilder sqlCommandText = new StringBuilder();

            //Get the data related with the view including paging columns in the sql command.
            try
            {
                resultBag = new GalviNor.Core.Data.ExpandoObjectsDataResult();

                sqlCommandText.Append(this.BuildSqlCommandText(args));
                resultBag.Data = this.BuildExpandoObjects(sqlCommandText.ToString());
                resultBag.Paging = args.Paging;
                resultBag.SqlCommandText = sqlCommandText.ToString();

                if (resultBag.Data.Count == 0
                    || resultBag.Paging == null
                    || resultBag.Paging.ItemsPerPage <= 0
                    || resultBag.Paging.CurrentPage <= 0
                    )
                {
                    resultBag.TotalItems = resultBag.Data.Count;
                    resultBag.SqlCommandText = sqlCommandText.ToString();
                }
                else
                {
                    string sqlSelectClause;
                    string sqlGroupByClause;
                    this.BuildSqlSelectClause(args.Columns, out sqlSelectClause, out sqlGroupByClause);
                    string sqlSortsClause = this.BuildSqlSortsClause(args.Sorts);
                    string sqlWhereClause = this.BuildSqlWhereClause(args.FilterGroups);
                    string sqlHavingClause = this.BuildSqlHavingClause(args.GroupingFilterGroups);

                    sqlCommandText = new StringBuilder();
                    sqlCommandText.AppendFormat("WITH Temp AS (SELECT ROW_NUMBER() OVER({0}) AS 'IndexId' , {1} ", sqlSortsClause, sqlSelectClause);
                    sqlCommandText.AppendFormat("FROM {0} ", this.NormalizeViewName(args.ViewName));
                    sqlCommandText.AppendFormat("{0} ", sqlWhereClause);
                    if (sqlGroupByClause.ToString() != "")
                    {
                        sqlCommandText.AppendFormat("GROUP BY {0} ", sqlGroupByClause);
                        sqlCommandText.AppendFormat("{0} ", sqlHavingClause);
                    }
                    sqlCommandText.Append(") ");
                    sqlCommandText.Append("SELECT COUNT(*) FROM Temp ");

                    resultBag.SqlCommandText = sqlCommandText.ToString();
                    resultBag.TotalItems = (int)this.ExecuteScalar(sqlCommandText.ToString());
                }
            }
            catch (Exception ex)
            {
                ex.Data["sqlCommandText"] = sqlCommandText;
                throw ex;
            }

            return resultBag;
        }

        /// <summary>
        /// Runs the stored procedure named by args.Name and returns each of its result sets as
        /// CompactData, in order.
        /// </summary>
        public GalviNor.Core.Data.ProcedureResult ExecuteProcedure(GalviNor.Core.Data.ExecuteProcedureArgs args)
        {
            GalviNor.Core.Data.ProcedureResult resultBag = null;

            try
            {
                resultBag = new GalviNor.Core.Data.ProcedureResult();
                resultBag.Data = this.ProceduteToCompactDataList(args.Name, args.Parameters);
                // Output parameter values were written back into args.Parameters during execution,
                // so returning args as OutArgs hands them to the caller.
                resultBag.OutArgs = args;
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return resultBag;
        }

        /// <summary>
        /// Expando counterpart of ExecuteProcedure: each result set becomes a list of ExpandoObject
        /// rows, with the same write-back of output parameters into args.
        /// </summary>
        public GalviNor.Core.Data.ProcedureExpandoResult ExecuteProcedureExpando(GalviNor.Core.Data.ExecuteProcedureArgs args)
        {
            GalviNor.Core.Data.ProcedureExpandoResult resultBag = null;

            try
            {
                resultBag = new GalviNor.Core.Data.ProcedureExpandoResult();
                resultBag.Data = this.ProceduteToExpandoObjectsList(args.Name, args.Parameters);
                resultBag.OutArgs = args;
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return resultBag;
        }

        /// <summary>
        /// DataTable form of GetDataView: the page is filled through a data adapter, then counted
        /// the same way when paging is active.
        /// </summary>
        public DataTableResult GetDataTable(GetDataViewArgs args)
        {
            DataTableResult resultBag = null;
            StringBuilder sqlCommandText = new StringBuilder();

            //Get the data related with the view including paging columns in the sql command.
            try
            {
                resultBag = new DataTableResult();

                sqlCommandText.Append(this.BuildSqlCommandText(args));
                resultBag.Data = this.BuildDataTable(sqlCommandText.ToString());
                resultBag.Paging = args.Paging;
                resultBag.SqlCommandText = sqlCommandText.ToString();

                if (resultBag.Data.Rows.Count == 0
                    || resultBag.Paging == null
                    || resultBag.Paging.ItemsPerPage <= 0
                    || resultBag.Paging.CurrentPage <= 0
                    )
                {
                    resultBag.TotalItems = resultBag.Data.Rows.Count;
                    resultBag.SqlCommandText = sqlCommandText.ToString();
                }
                else
                {
                    string sqlSelectClause;
                    string sqlGroupByClause;
                    this.BuildSqlSelectClause(args.Columns, out sqlSelectClause, out sqlGroupByClause);
                    string sqlSortsClause = this.BuildSqlSortsClause(args.Sorts);
                    string sqlWhereClause = this.BuildSqlWhereClause(args.FilterGroups);
                    string sqlHavingClause = this.BuildSqlHavingClause(args.GroupingFilterGroups);

                    sqlCommandText = new StringBuilder();
                    sqlCommandText.AppendFormat("WITH Temp AS (SELECT ROW_NUMBER() OVER({0}) AS 'IndexId' , {1} ", sqlSortsClause, sqlSelectClause);
                    sqlCommandText.AppendFormat("FROM {0} ", this.NormalizeViewName(args.ViewName));
                    sqlCommandText.AppendFormat("{0} ", sqlWhereClause);
                    if (sqlGroupByClause.ToString() != "")
                    {
                        sqlCommandText.AppendFormat("GROUP BY {0} ", sqlGroupByClause);
                        sqlCommandText.AppendFormat("{0} ", sqlHavingClause);
                    }
                    sqlCommandText.Append(") ");
                    sqlCommandText.Append("SELECT COUNT(*) FROM Temp ");

                    resultBag.SqlCommandText = sqlCommandText.ToString();
                    resultBag.TotalItems = (int)ExecuteScalar(sqlCommandText.ToString());
                }
            }
            catch (Exception ex)
            {
                ex.Data["sqlCommandText"] = sqlCommandText;
                throw ex;
            }

            return resultBag;
        }

        /// <summary>
        /// The whole SELECT is scripted by the scripting object and run on a new connection; a
        /// database NULL comes back as null.
        /// </summary>
        public object GetDataScalar(GetDataScalarArgs args)
        {
            string sqlCommandText = this.BuildSqlCommandText(args);

            //Execute Scalar sql command and return the result.
            return this.ExecuteScalar(sqlCommandText);
        }

        /// <summary>
        /// Builds one UPDATE statement from args and runs it on a new connection; the affected-row
        /// count from ExecuteNonQuery is discarded.
        /// </summary>
        public void UpdateDataTable(UpdateDataTableArgs args)
        {
            string sqlCommandText = this.BuildSqlCommandText(args);

            this.ExecuteNonQuery(sqlCommandText);
        }

        /// <summary>
        /// Runs the generated UPDATE inside the caller's transaction; the connection is left open
        /// for commit or rollback.
        /// </summary>
        protected void UpdateDataTable(UpdateDataTableArgs args, IDbTransaction transaction)
        {
            string sqlCommandText = this.BuildSqlCommandText(args);

            this.ExecuteNonQuery(sqlCommandText, transaction);
        }

        /// <summary>
        /// Runs the generated UPDATE on a caller-owned command, replacing its CommandText.
        /// </summary>
        protected void UpdateDataTable(UpdateDataTableArgs args, IDbCommand command)
        {
            string sqlCommandText = this.BuildSqlCommandText(args);

            this.ExecuteNonQuery(sqlCommandText, command);
        }


        /// <summary>
        /// Execute sqlCommandText as data adapter fill and return the result into a DataTable.
        /// </summary>
        /// <param name="sqlCommandText">Sql command text to get the data table.</param>
        /// <returns></returns>
        public DataTable GetDataTable(string sqlCommandText)
        {
            // Runs raw SQL text on a new connection and returns the first result table, closing
            // the connection afterward.
            return this.BuildDataTable(sqlCommandText);
        }


        /// <summary>
        /// Execute sqlCommandText as data adapter fill and return the result into a DataTable.
        /// </summary>
        /// <param name="sqlCommandText">Sql command text to get the data table.</param>
        /// <param name="transaction">Pending transaction to get the data into it.</param>
        /// <returns></returns>
        protected DataTable GetDataTable(string sqlCommandText, IDbTransaction transaction)
        {
            // Fills inside the caller's transaction without closing its connection.
            return this.BuildDataTable(sqlCommandText, transaction);
        }


        /// <summary>
        /// Execute sqlCommandText as data adapter fill and return the result into a DataTable.
        /// </summary>
        /// <param name="sqlCommandText">Sql command text to get the data table.</param>
        /// <param name="command">Inherit on a IDbCommand object with transaction control too.</param>
        /// <returns></returns>
        protected DataTable GetDataTable(string sqlCommandText, IDbCommand command)
        {
            // Fills through the caller's command, overwriting its CommandText.
            return this.BuildDataTable(sqlCommandText, command);
        }

        /// <summary>
        /// Returns a full object name combining schema and a view name. e.g. [dbo].[Customer].
        /// </summary>
        /// <param name="viewName"></param>
        /// <returns></returns>
        private string NormalizeViewName(string viewName)
        {
            // A one-part name is qualified with the instance schema, e.g. Customer with schema
            // sales is passed as the pair (sales, Customer); a blank schema leaves it unqualified.
            // A name that already splits into several parts keeps its own qualifier and is only
            // normalized.
            string[] viewNameParts = this.dataScripting.SplitObjectParts(viewName);
            if (viewNameParts.Length == 1)
            {
                if (string.IsNullOrWhiteSpace(this.schema))
                    return this.dataScripting.NormalizeObject(viewName);
                else
                    return this.dataScripting.NormalizeObject(this.schema, viewName);
            }
            else
            {
                return this.dataScripting.NormalizeObject(viewName);
            }
        }

        /// <summary>
        /// Returns a full object name combining schema and a name. e.g. [dbo].[Customer].
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        protected string BuildDatabaseEntityFullName(string name)
        {
            // Gives derived classes the same qualification rules for names that are not views,
            // such as tables.
            return NormalizeViewName(name);
        }

        /// <summary>
        /// Create a sql command text based on GetDataViewArgs class definition.
        /// </summary>
        /// <param name="args"></param>
        /// <returns></returns>
        public string BuildSqlCommandText(GetDataViewArgs args)
        {
            // Sorts are required even without paging: the simple query ends with the sorts clause
            // and the paged query needs it inside ROW_NUMBER() OVER().
            if (args.Sorts == null || args.Sorts.Count <= 0)
                throw new Exception("GetDataViewArgs.Sorts require at least one sort column.");

            StringBuilder sqlCommandText = new StringBuilder();

            string sqlSelectClause;
            string sqlGroupByClause;
            this.BuildSqlSelectClause(args.Columns, out sqlSelectClause, out sqlGroupByClause);

            // An empty select list returns an empty string, with no query text built at all.
            if (sqlSelectClause != "")
            {
                string sqlSortsClause = this.BuildSqlSortsClause(args.Sorts);
                string sqlWhereClause = this.BuildSqlWhereClause(args.FilterGroups);
                string sqlHavingClause = this.BuildSqlHavingClause(args.GroupingFilterGroups);

                // Paging applies only when Paging exists and both ItemsPerPage and CurrentPage are
                // positive; any other combination returns every matching row.
                if (
                    args.Paging == null
                    || args.Paging.ItemsPerPage <= 0
                    || args.Paging.CurrentPage <= 0
                    )
                {
                    //Create a simple query without paging.
                    sqlCommandText.AppendFormat("SELECT {0} ", sqlSelectClause);
                    sqlCommandText.AppendFormat("FROM {0} ", this.NormalizeViewName(args.ViewName));
                    sqlCommandText.AppendFormat("{0} ", sqlWhereClause);
                    if (sqlGroupByClause != "")
                    {
                        sqlCommandText.AppendFormat("GROUP BY {0} ", sqlGroupByClause.TrimEnd(',')); //Removing end comma.
                        sqlCommandText.AppendFormat("{0} ", sqlHavingClause);
                    }
                    // The sorts text is appended with no keyword of its own, and the paged branch
                    // places the same text inside OVER(), so ColumnSortsScript must return
                    // complete ORDER BY text.
                    sqlCommandText.Append(sqlSortsClause);
                }
                else
                {
                    //Create a query with paging.
                    int startRange = ((args.Paging.CurrentPage - 1) * args.Paging.ItemsPerPage) + 1;
                    // Window arithmetic: page 3 with 20 items per page gives startRange (3 - 1) *
                    // 20 + 1 = 41 and endRange 41 + 20 - 1 = 60.
                    int endRange = startRange + args.Paging.ItemsPerPage - 1;
                    // Rows are numbered in sort order inside the Temp CTE, and the outer SELECT *
                    // returns the IndexId column alongside the selected columns.
                    sqlCommandText.AppendFormat("WITH Temp AS (SELECT ROW_NUMBER() OVER({0}) AS 'IndexId' , {1} ", sqlSortsClause, sqlSelectClause);
                    sqlCommandText.AppendFormat("FROM {0} ", this.NormalizeViewName(args.ViewName));
                    sqlCommandText.AppendFormat("{0} ", sqlWhereClause);
                    if (sqlGroupByClause.ToString() != "")
                    {
                        sqlCommandText.AppendFormat("GROUP BY {0} ", sqlGroupByClause);
                        sqlCommandText.AppendFormat("{0} ", sqlHavingClause);
                    }
                    sqlCommandText.Append(") ");
                    sqlCommandText.Append("SELECT * FROM Temp ");
                    // BETWEEN is inclusive at both ends, so 41 to 60 returns 20 rows, or fewer on
                    // a short last page.
                    sqlCommandText.AppendFormat("WHERE IndexId BETWEEN {0} AND {1}; ", startRange.ToString(), endRange.ToString());
                }
            }

            return sqlCommandText.ToString();
        }

        public string BuildSqlCommandText(GetDataScalarArgs args)
        {
            // Scalar queries are scripted entirely by the scripting object from the args.
            return this.dataScripting.Script(args);
        }

        /// <summary>
        /// Builds a single UPDATE ... SET ... WHERE statement with values inlined as literals by
        /// ValueToSqlCommandText. Null args, missing or empty Columns, and missing or empty
        /// FilterGroups all throw before any text is built, so this method never emits an UPDATE
        /// without filter groups.
        /// </summary>
        public string BuildSqlCommandText(UpdateDataTableArgs args)
        {
            string sqlCommandText = "";

            if (args == null)
                throw new Exception("GalviNor.Core.DataAccess.BaseDataAccess Exception. BuildUpdateSqlCommandText(UpdateDataTableArgs args). UpdateDataTableArgs is null.");

            if (args.Columns == null)
                throw new Exception("GalviNor.Core.DataAccess.BaseDataAccess Exception. BuildUpdateSqlCommandText(UpdateDataTableArgs args). UpdateDataTableArgs.Columns is null.");

            if (args.Columns.Count == 0)
                throw new Exception("GalviNor.Core.DataAccess.BaseDataAccess Exception. BuildUpdateSqlCommandText(UpdateDataTableArgs args). UpdateDataTableArgs.Columns do not have items.");

            if (args.FilterGroups == null)
                throw new Exception("GalviNor.Core.DataAccess.BaseDataAccess Exception. BuildUpdateSqlCommandText(UpdateDataTableArgs args). UpdateDataTableArgs.FilterGroups is null.");

            if (args.FilterGroups.Count == 0)
                throw new Exception("GalviNor.Core.DataAccess.BaseDataAccess Exception. BuildUpdateSqlCommandText(UpdateDataTableArgs args). UpdateDataTableArgs.FilterGroups do not have items.");

            //Set update command.
            sqlCommandText += "UPDATE " + this.NormalizeViewName(args.TableName) + " ";

            //Set column range.
            sqlCommandText += "SET ";
            // Assignments are joined with commas and the last list element ends with a space
            // instead, e.g. columns A = 1 and B = 'x' give SET A = 1, B = 'x' followed by the
            // filter clause and a semicolon.
            foreach (DataTableUpdateColumn column in args.Columns)
            {
                if (column != args.Columns[args.Columns.Count - 1])
                    sqlCommandText += this.dataScripting.NormalizeObject(column.Name) + " = " + this.ValueToSqlCommandText(column.Value) + ", ";
                else
                    sqlCommandText += this.dataScripting.NormalizeObject(column.Name) + " = " + this.ValueToSqlCommandText(column.Value) + " ";
            }

            //Set filters range.
            //It uses only where clause elements.
            sqlCommandText += this.BuildSqlWhereClause(args.FilterGroups) + ";";

            return sqlCommandText;
        }

        /// <summary>
        /// Create a sqlCommandText string for selecting business entity by Id.
        /// </summary>
        /// <param name="Id">Database table primary key value.</param>
        /// <returns></returns>
        private string BuildSqlSelectEntityByIdClause<EntityType>(object Id)
        {
            Type entityRuntimeType = typeof(EntityType);
            // An instance is created only so GetPrimaryKeys can read its type; with a non-blank Id
            // the key values come from Id, not from this blank entity.
            EntityType entity = Activator.CreateInstance<EntityType>();
            DatabaseTableAttribute attribute = MetadataManager.GetAttribute<DatabaseTableAttribute>(entityRuntimeType);

            // A null Id is refused, but an empty or blank Id passes, and GetPrimaryKeys then takes
            // key values from the blank entity's default properties.
            if (Id == null)
                throw new Exception("You cannot get an entity by using a NULL Id parameter. " + entityRuntimeType.FullName);

            if (attribute == null)
                throw new Exception("You must define DatabaseTable attribute. " + entityRuntimeType.FullName);

            // Schema resolution matches GetEntities: the attribute's schema first, else the
            // instance schema, both trimmed.
            string sqlSchema = "";
            if (string.IsNullOrEmpty(attribute.Schema))
                sqlSchema = this.schema.Trim();
            else
                sqlSchema = attribute.Schema.Trim();

            string sqlCommandText = " SELECT * FROM [" + sqlSchema + "].[" + attribute.Name + "] WHERE ";
            string sqlConditionText = "";

            //Get primary columns from the business entity.
            List<DatabaseColumnPropertyValue> primaryKeys = this.GetPrimaryKeys(entity, Id);
            if (primaryKeys != null && primaryKeys.Count > 0)
            {
                int i = 0;
                // Conditions are joined with AND, e.g. keys OrderId and LineNo with Id "7:3" give
                // [OrderId] = 7 AND [LineNo] = 3.
                foreach (DatabaseColumnPropertyValue primaryKey in primaryKeys)
                {
                    sqlConditionText += "[" + primaryKey.ColumnName + "] = " + this.ValueToSqlCommandText(primaryKey.Value);
                    if (i < primaryKeys.Count - 1)
                        sqlConditionText += " AND ";
                    i++;
                }
            }
            else
            {
                throw new Exception("There is not primary key defined. " + entityRuntimeType.FullName);
            }

            return sqlCommandText + sqlConditionText;
        }

        /// <summary>
        /// Create a column select clause based on a entity column.
        /// </summary>
        /// <param name="column"></param>
        /// <returns></returns>
        private string BuildSqlSelectColumnClause(IDbColumn column)
        {
            // The text for a single column comes straight from the scripting object.
            return this.dataScripting.ColumnScript(column);
        }

        /// <summary>
        /// Create a select clause based on DbColumn objects list
        /// </summary>
        /// <param name="columns"></param>
        /// <returns></returns>
        private void BuildSqlSelectClause(List<DbColumn> columns, out string sqlSelectClause, out string sqlGrouByClause)
        {
            // Returns the select list and the grouping list through out parameters; callers treat
            // an empty select list as nothing to query and an empty grouping list as no GROUP BY.
            this.dataScripting.SelectScript(columns, out sqlSelectClause, out sqlGrouByClause);
        }

        /// <summary>
        /// Create a filter condition item.
        /// </summary>
        /// <param name="columnFilter"></param>
        /// <returns></returns>
        private string BuildSqlFilterColumnClause(DbColumnFilter columnFilter)
        {
            return this.dataScripting.ColumnFilterScript(columnFilter);
        }

        private string BuildSqlWhereClause(List<DbColumnFilterGroup> filterGroups)
        {
            // The returned text already carries its keyword, since callers append it directly
            // after the FROM part; FilterClause.WHERE picks the row-level filters.
            return this.dataScripting.ColumnFiltersScripts(filterGroups, FilterClause.WHERE);
        }

        private string BuildSqlHavingClause(List<DbColumnFilterGroup> filterGroups)
        {
            // Same scripting call with FilterClause.HAVING, picking the filters that apply to
            // grouped results; callers add it only after a GROUP BY.
            return this.dataScripting.ColumnFiltersScripts(filterGroups, FilterClause.HAVING);
        }

        private string BuildSqlFiltersClause(List<DbColumnFilterGroup> filterGroups, string filterClause)
        {
            FilterClause filterClauseType = FilterClause.WHERE;
            // Only the exact upper-case texts select a clause; any other value, such as "having"
            // in lower case, falls back to WHERE.
            if (filterClause == "WHERE")
                filterClauseType = FilterClause.WHERE;
            else if (filterClause == "HAVING")
                filterClauseType = FilterClause.HAVING;

            return this.dataScripting.ColumnFiltersScripts(filterGroups, filterClauseType);
        }

        private string BuildSqlSortsClause(List<DbColumnSort> sorts)
        {
            // Returns the ORDER BY text shared by simple queries and ROW_NUMBER() windows.
            return this.dataScripting.ColumnSortsScript(sorts);
        }

        #endregion Public Methods

        #region Protected Methods

        /// <summary>
        /// A command with empty text and its own new connection; callers set CommandText before
        /// running it.
        /// </summary>
        protected IDbCommand CreateCommand()
        {
            return CreateCommand("");
        }
        
        protected IDbCommand CreateCommand(string sqlCommandText)
        {
            // Every call builds a fresh, unopened connection from the factory; callers open it
            // only when Closed and release it through CloseCommand.
            IDbCommand command = this.databaseProviderFactory.CreateCommand();
            command.Connection = this.databaseProviderFactory.CreateConnection();
            command.Connection.ConnectionString = this.connectionString;
            command.CommandText = sqlCommandText;
            // The timeout is copied now, so later changes to DefaultTimeout do not reach this
            // command.
            command.CommandTimeout = this.DefaultTimeout;
            return command;
        }

        protected IDbCommand CreateCommand(string sqlCommandText, CommandType commandType)
        {
            // Lets stored-procedure callers set CommandType after the base command and its
            // connection are built.
            IDbCommand command = CreateCommand(sqlCommandText);
            command.CommandType = commandType;
            return command;
        }

        protected IDbCommand CreateCommand(string sqlCommandText, CommandType commandType, IDbTransaction transaction)
        {
            // Transactional version: CommandType is set on a command already bound to the
            // transaction and its connection.
            IDbCommand command = CreateCommand(sqlCommandText, transaction);
            command.CommandType = commandType;
            return command;
        }

        protected IDbCommand CreateCommand(IDbTransaction transaction)
        {
            return CreateCommand("", transaction);
        }

        /// <summary>
        /// Create a sql command using a builder sequence and specific database platform.
        /// </summary>
        /// <param name="sqlCommandText">Sql instructions</param>
        /// <param name="transaction">Pending transaction to update or insert a primary entity and its details.</param>
        /// <returns></returns>
        protected IDbCommand CreateCommand(string sqlCommandText, IDbTransaction transaction)
        {
            // No new connection is made: the command reuses the transaction's connection and
            // enlists in the transaction, so the caller keeps ownership of both. The transaction
            // must still be active, because a committed or rolled-back ADO.NET transaction reports
            // a null Connection.
            IDbCommand command = this.databaseProviderFactory.CreateCommand();
            command.Connection = transaction.Connection;
            command.Transaction = transaction;
            command.CommandText = sqlCommandText;
            command.CommandTimeout = this.DefaultTimeout;
            return command;
        }

        /// <summary>
        /// Create a data adapter to use in getting DataTable objects.
        /// </summary>
        /// <param name="command">Sql data adapter.</param>
        /// <returns></returns>
        protected IDbDataAdapter CreateDataAdapter(IDbCommand command)
        {
            // The adapter fills through this command's connection; if that connection is already
            // open, Fill leaves it open afterward, so closing stays with the caller.
            IDbDataAdapter dataAdapter = this.databaseProviderFactory.CreateDataAdapter();
            dataAdapter.SelectCommand = command;
            return dataAdapter;
        }

        protected void CloseCommand(IDbCommand command)
        {
            // Closes the command's connection before disposing the command; a null command is
            // ignored.
            if (command != null)
            {
                CloseConnection(command.Connection);
                command.Dispose();
                command = null;
            }
        }

        protected void CloseCommand(IDbCommand command, IDataReader reader)
        {
            // The reader is closed first, because the connection is closed next and an open reader
            // keeps that connection busy.
            CloseReader(reader);
            CloseCommand(command);
        }

        protected void CloseConnection(IDbConnection connection)
        {
            if (connection != null)
            {
                // Only an open connection is closed, while Dispose runs for every non-null
                // connection.
                if (connection.State == ConnectionState.Open)
                    connection.Close();
                connection.Dispose();
                connection = null;
            }
        }

        protected void CloseReader(IDataReader reader)
        {
            if (reader != null)
            {
                if (!reader.IsClosed)
                    reader.Close();
                reader.Dispose();
                reader = null;
            }
        }

        /// <summary>
        /// Execute Sql statements ignoring results returned from the server
        /// </summary>
        /// <param name="sqlCommandText">Sql command text to execute.</param>
        protected int ExecuteNonQuery(string sqlCommandText)
        {
            int result = 0;

            // Own-connection variant: finally closes the connection whether the statement succeeds
            // or throws; the return value is the provider's affected-row count.
            IDbCommand command = CreateCommand(sqlCommandText);
            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                result = command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                this.CloseCommand(command);
            }

            return result;
        }

        protected int ExecuteNonQuery(string sqlCommandText, IDbTransaction transaction)
        {
            int result = 0;

            // Transactional variant: nothing is closed, because the command's connection belongs
            // to the transaction and must stay open until commit or rollback.
            IDbCommand command = CreateCommand(sqlCommandText, transaction);
            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                result = command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
            }

            return result;
        }

        protected int ExecuteNonQuery(string sqlCommandText, IDbCommand command)
        {
            int result = 0;
            // Caller-command variant: only the command's text changes, and the command and its
            // connection are left open.
            command.CommandText = sqlCommandText;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                result = command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
            }

            return result;
        }

        /// <summary>
        /// Execute sqlCommandText and return the scalar result, or null for a database null.
        /// </summary>
        /// <param name="sqlCommandText">Sql command text to execute.</param>
        /// <returns></returns>
        protected object ExecuteScalar(string sqlCommandText)
        {
            // Returns the first column of the first row. ExecuteScalar yields null for an empty
            // result, and DBNull is also mapped to null below, so callers need to test only for
            // null.
            IDbCommand command = this.CreateCommand(sqlCommandText);
            object result = null;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                result = command.ExecuteScalar();
                if (result == System.DBNull.Value) result = null;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                this.CloseCommand(command);
            }

            return result;
        }

        /// <summary>
        /// Execute sqlCommandText and return the scalar result, or null for a database null.
        /// </summary>
        /// <param name="sqlCommandText">Sql command text to execute.</param>
        /// <param name="transaction">Pending transaction to execute the command into it.</param>
        /// <returns></returns>
        protected object ExecuteScalar(string sqlCommandText, IDbTransaction transaction)
        {
            // Scalar read inside the caller's transaction; the connection stays open afterward.
            IDbCommand command = this.CreateCommand(sqlCommandText, transaction);
            object result = null;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                //Execute scalar.
                result = command.ExecuteScalar();
                if (result == System.DBNull.Value) result = null;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
            }

            return result;
        }

        /// <summary>
        /// Execute sqlCommandText and return the scalar result, or null for a database null.
        /// </summary>
        /// <param name="sqlCommandText">Sql command text to execute.</param>
        /// <param name="command">Inherit on a IDbCommand object with transaction control too.</param>
        /// <returns></returns>
        protected object ExecuteScalar(string sqlCommandText, IDbCommand command)
        {
            // Scalar read on the caller's command, replacing its text and leaving it open.
            command.CommandText = sqlCommandText;
            object result = null;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                //Execute scalar.
                result = command.ExecuteScalar();
                if (result == System.DBNull.Value) result = null;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
            }

            return result;
        }

        /// <summary>
        /// Execute a sql command and build a DataTable object using a data adapter.
        /// </summary>
        /// <param name="sqlCommandText">Sql command text to get the data table.</param>
        /// <returns></returns>
        protected DataTable BuildDataTable(string sqlCommandText)
        {
            // Fill loads every result set the command returns into the DataSet; only Tables[0] is
            // returned, so the command must yield at least one result set.
            IDbCommand command = this.CreateCommand(sqlCommandText);
            IDbDataAdapter dataAdapter = this.CreateDataAdapter(command);
            DataSet dataSet = new DataSet();
            DataTable dataTable = new DataTable();

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                //Fill data space.
                dataAdapter.Fill(dataSet);
                dataTable = dataSet.Tables[0];
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                dataAdapter = null;
                // All rows are buffered in the DataSet before the connection is closed here, so
                // the returned table stays usable afterward.
                this.CloseCommand(command);
            }

            return dataTable;
        }

        /// <summary>
        /// Execute a sql command and build a data table using a data adapter.
        /// </summary>
        /// <param name="sqlCommandText">Sql command text to get the data table.</param>
        /// <param name="transaction">Pending transaction to get the data into it.</param>
        /// <returns></returns>
        protected DataTable BuildDataTable(string sqlCommandText, IDbTransaction transaction)
        {
            // Transactional fill: the connection stays open for the transaction and only the
            // adapter reference is dropped.
            IDbCommand command = this.CreateCommand(sqlCommandText, transaction);
            IDbDataAdapter dataAdapter = this.CreateDataAdapter(command);
            DataSet dataSet = new DataSet();
            DataTable dataTable = new DataTable();

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                //Fill data space.
                dataAdapter.Fill(dataSet);
                dataTable = dataSet.Tables[0];
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                dataAdapter = null;
            }

            return dataTable;
        }

        protected DataTable BuildDataTable(string sqlCommandText, IDbCommand command)
        {
            // The caller's command gets this text and is wrapped by a new adapter; the command is
            // not closed here.
            command.CommandText = sqlCommandText;
            IDbDataAdapter dataAdapter = this.CreateDataAdapter(command);
            DataSet dataSet = new DataSet();
            DataTable dataTable = new DataTable();

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                //Fill data space.
                dataAdapter.Fill(dataSet);
                dataTable = dataSet.Tables[0];
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                dataAdapter = null;
            }

            return dataTable;
        }

        /// <summary>
        /// Reads the current result set to its end, one dictionary per row keyed by column name.
        /// Columns are recorded only while reading the first row, so an empty result gives no
        /// columns. Guid values become strings; other values, DBNull included, are stored as the
        /// reader returns them.
        /// </summary>
        protected DataCollection BuildDataCollection(IDataReader reader)
        {
            DataCollection dataCollection = new DataCollection();
            Boolean isFirstRow = true;

            while (reader.Read())
            {
                //Create a new row.
                Dictionary<string, object> row = new Dictionary<string, object>();
                dataCollection.Rows.Add(row);

                for (int i = 0; i < reader.FieldCount; i++)
                {
                    string cellName = reader.GetName(i);

                    if (isFirstRow)
                    {
                        //Create the data view columns first.
                        DataViewColumn datatViewColumn = new DataViewColumn();
                        datatViewColumn.Name = cellName;
                        dataCollection.Columns.Add(datatViewColumn);
                    }

                    // If two columns share a name, the later value overwrites the earlier in the
                    // row dictionary while Columns lists the name twice.
                    row[cellName] = reader[i];
                    if (row[cellName] != null && row[cellName] is Guid)
                        row[cellName] = row[cellName].ToString();
                }

                isFirstRow = false;
            }

            return dataCollection;
        }

        protected DataCollection BuildDataCollection(string sqlCommandText)
        {
            DataCollection dataCollection = new DataCollection();
            IDbCommand command = this.CreateCommand(sqlCommandText);
            IDataReader reader = null;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();
                // Only the first result set is consumed; any later ones are discarded when the
                // reader closes.
                dataCollection = BuildDataCollection(reader);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CloseCommand(command, reader);
            }

            return dataCollection;
        }

        /// <summary>
        /// Walks every result set: the current one is read, then NextResult advances. At least one
        /// collection is always added, so a reader with a single result gives a one-element list.
        /// </summary>
        protected List<DataCollection> BuildDataCollectionList(IDataReader reader)
        {
            List<DataCollection> dataCollectionList = new List<DataCollection>();
            Boolean hasMoreData = true;

            while (hasMoreData)
            {
                dataCollectionList.Add(BuildDataCollection(reader));
                hasMoreData = reader.NextResult();
            }

            return dataCollectionList;
        }

        /// <summary>
        /// Runs sqlCommandText as a procedure name under CommandType.StoredProcedure with the given
        /// parameters, and returns one DataCollection per result set in order.
        /// </summary>
        protected List<DataCollection> BuildDataCollectionList(string sqlCommandText, List<Parameter> parameters)
        {
            List<DataCollection> dataCollectionList = new List<DataCollection>();
            IDbCommand command = this.CreateCommand(sqlCommandText, CommandType.StoredProcedure);
            IDataReader reader = null;
            Boolean hasOutParameters = false;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                //Add store procedure parameters.
                if (parameters != null && parameters.Count > 0)
                {
                    // Each IParameter becomes a provider parameter created by the command itself,
                    // so its concrete type matches the factory's provider.
                    foreach (IParameter parameter in parameters)
                    {
                        IDbDataParameter commandParameter =
                            (IDbDataParameter)command.CreateParameter();

                        commandParameter.ParameterName = "@" + parameter.Name;
                        commandParameter.Value = parameter.Value;

                        //Check out parameters.
                        commandParameter.Direction =
                            RuntimeObject.EnumTranslate<GalviNor.Core.Runtime.ParameterDirection, ParameterDirection>(parameter.Direction);
                        // The library's own direction enum is translated to ADO.NET's; any
                        // direction other than Input means the value must be copied back after
                        // execution.
                        if (commandParameter.Direction != ParameterDirection.Input)
                            hasOutParameters = true;

                        command.Parameters.Add(commandParameter);
                    }
                }

                //Execute data reader to get multiple result sets into multiple data collections.
                reader = command.ExecuteReader();
                dataCollectionList = this.BuildDataCollectionList(reader);
                // Output and return values are filled in by the provider only after the reader is
                // closed, so the reader is closed before they are read below.
                reader.Close();

                //Set out arguments if there are not null and readed from data source.
                //Mutiple output parameters could make a complex set of logic into the database source.
                //So it should be a good choice to return a simple data set object and deal with read command parameters.
                if (command.Parameters != null
                    && command.Parameters.Count > 0
                    && hasOutParameters)
                {
                    // Parameters were added in list order, so position iterator in
                    // command.Parameters matches the same position in parameters; only non-Input
                    // entries are copied back, e.g. an InputOutput parameter at index 2 updates
                    // parameters[2].Value.
                    Int32 iterator = 0;
                    foreach (IDbDataParameter commandParameter in command.Parameters)
                    {
                        if (commandParameter.Direction != ParameterDirection.Input)
                            parameters[iterator].Value = commandParameter.Value;
                        iterator++;
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // CloseReader skips closing the reader that is already closed, and the connection
                // is closed here.
                CloseCommand(command, reader);
            }

            return dataCollectionList;
        }

        /// <summary>
        /// This method is used to create supper fast data transport objects, without repeating the field name in the row set.
        /// </summary>
        /// <param name="sqlCommandText"></param>
        /// <returns></returns>
        protected CompactData BuildCompactData(string sqlCommandText)
        {
            // Own-connection wrapper around the reader overload; only the first result set is
            // read.
            CompactData compactData = new CompactData();

            IDbCommand command = this.CreateCommand(sqlCommandText);
            IDataReader reader = null;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();
                compactData = BuildCompactData(reader);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CloseCommand(command, reader);
            }

            return compactData;
        }

        /// <summary>
        /// Encodes the current result set as one list of column names and one list of value lists
        /// in the same column order, e.g. columns [Id, Name] with rows [1, "a"] and [2, "b"]. Rows
        /// and Columns are created on the first row if still null, so with no rows they keep
        /// CompactData's initial values.
        /// </summary>
        protected CompactData BuildCompactData(IDataReader reader)
        {
            CompactData compactData = new CompactData();
            Boolean isFirstRow = true;

            while (reader.Read())
            {
                //Create a new row.
                if (compactData.Rows == null)
                    compactData.Rows = new List<List<Object>>();

                List<Object> row = new List<Object>();

                for (int i = 0; i < reader.FieldCount; i++)
                {
                    string cellName = reader.GetName(i);

                    if (isFirstRow)
                    {
                        //Create the data view columns first.
                        if (compactData.Columns == null)
                            compactData.Columns = new List<string>();

                        compactData.Columns.Add(cellName);
                    }

                    Object cellValue = reader[i];
                    // Guid cells are stored as their string form, as in the other row builders.
                    if (cellValue != null && cellValue is Guid)
                        cellValue = cellValue.ToString();

                    row.Add(cellValue);
                }

                compactData.Rows.Add(row);

                isFirstRow = false;
            }

            return compactData;
        }

        /// <summary>
        /// One CompactData per result set, in the order the procedure returns them; the list always
        /// has at least one element.
        /// </summary>
        protected List<CompactData> BuildCompactDataList(IDataReader reader)
        {
            List<CompactData> compactListData = new List<CompactData>();
            Boolean hasMoreData = true;

            while (hasMoreData)
            {
                compactListData.Add(BuildCompactData(reader));
                hasMoreData = reader.NextResult();
            }

            return compactListData;
        }

        /// <summary>
        /// This method is used to create supper fast data transport objects, without repeating the field name in the row set.
        /// </summary>
        /// <param name="sqlCommandText"></param>
        /// <returns></returns>
        protected List<CompactData> ProceduteToCompactDataList(string sqlCommandText, List<Parameter> parameters)
        {
            List<CompactData> compactListData = new List<CompactData>();
            // The text is a procedure name run with CommandType.StoredProcedure, not an SQL batch.
            IDbCommand command = this.CreateCommand(sqlCommandText, CommandType.StoredProcedure);
            IDataReader reader = null;
            Boolean hasOutParameters = false;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                //Add store procedure parameters.
                if (parameters != null && parameters.Count > 0)
                {
                    foreach (IParameter parameter in parameters)
                    {
                        IDbDataParameter commandParameter =
                            (IDbDataParameter)command.CreateParameter();

                        commandParameter.ParameterName = "@" + parameter.Name;
                        commandParameter.Value = parameter.Value;

                        //Check out parameters.
                        commandParameter.Direction =
                            RuntimeObject.EnumTranslate<GalviNor.Core.Runtime.ParameterDirection, ParameterDirection>(parameter.Direction);
                        if (commandParameter.Direction != ParameterDirection.Input)
                        {
                            hasOutParameters = true;
                            //Araign para los tipos que requieren un tamaño para parametros de entrada y salida.
                            if (commandParameter.Value == null && (commandParameter.DbType == DbType.String || commandParameter.DbType == DbType.StringFixedLength || commandParameter.DbType == DbType.AnsiString || commandParameter.DbType == DbType.AnsiStringFixedLength))
                            {
                                // Variable-length output parameters need a Size, and a null
                                // starting value gives the provider none to infer, so null
                                // string-typed output parameters are given 50.
                                commandParameter.Size = 50;
                            }
                        }
                        command.Parameters.Add(commandParameter);
                    }
                }

                //Execute data reader to get multiple result sets into multiple data collections.
                reader = command.ExecuteReader();
                // Every result set is materialized before the reader closes and the output values
                // become readable.
                compactListData = this.BuildCompactDataList(reader);
                reader.Close();

                //Set out arguments if there are not null and readed from data source.
                //Mutiple output parameters could make a complex set of logic into the database source.
                //So it should be a good choice to return a simple data set object and deal with read command parameters.
                if (command.Parameters != null
                    && command.Parameters.Count > 0
                    && hasOutParameters)
                {
                    // Same positional copy-back as BuildDataCollectionList: index iterator pairs
                    // each provider parameter with its source entry.
                    Int32 iterator = 0;
                    foreach (IDbDataParameter commandParameter in command.Parameters)
                    {
                        if (commandParameter.Direction != ParameterDirection.Input)
                            parameters[iterator].Value = commandParameter.Value;
                        iterator++;
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CloseCommand(command, reader);
            }

            return compactListData;
        }

        /// <summary>
        /// Unlike the collection and compact builders, columns come from GetSchemaTable, so a query
        /// returning no rows still reports its column names. Each row stores its cells by column
        /// name, with Guids turned into strings.
        /// </summary>
        protected DataView BuildDataView(IDataReader reader)
        {
            DataView dataView = new DataView();
            
            foreach (DataRow rowColumn in reader.GetSchemaTable().Rows)
            {
                DataViewColumn dataScriptingViewColumn = new DataViewColumn();
                dataScriptingViewColumn.Name = rowColumn["ColumnName"].ToString();
                dataView.Columns.Add(dataScriptingViewColumn);
            }

            while (reader.Read())
            {
                //Create a new data scripting view row.
                DataViewRow dataViewRow = new DataViewRow();
                dataView.Rows.Add(dataViewRow);

                for (int i = 0; i < reader.FieldCount; i++)
                {
                    string cellName = reader.GetName(i);
                    // Cells is keyed by name, so a repeated column name keeps only its last value.
                    dataViewRow.Cells[cellName] = reader[i];
                    if (dataViewRow.Cells[cellName] != null && dataViewRow.Cells[cellName] is Guid)
                        dataViewRow.Cells[cellName] = dataViewRow.Cells[cellName].ToString();
                }
            }

            return dataView;
        }

        protected DataView BuildDataView(string sqlCommandText)
        {
            DataView dataView = new DataView();
            IDbCommand command = this.CreateCommand(sqlCommandText);
            IDataReader reader = null;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                dataView = BuildDataView(reader);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CloseCommand(command, reader);
            }

            return dataView;
        }

        /// <summary>
        /// Reads inside the transaction and closes only the reader, leaving the transaction's
        /// connection open.
        /// </summary>
        protected DataView BuildDataView(string sqlCommandText, IDbTransaction transaction)
        {
            DataView dataView = new DataView();
            IDbCommand command = this.CreateCommand(sqlCommandText, transaction);
            IDataReader reader = null;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                dataView = BuildDataView(reader);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CloseReader(reader);
            }

            return dataView;
        }

        /// <summary>
        /// Reads through the caller's command, overwriting its text and leaving it open.
        /// </summary>
        protected DataView BuildDataView(string sqlCommandText, IDbCommand command)
        {
            DataView dataView = new DataView();
            command.CommandText = sqlCommandText;
            IDataReader reader = null;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                dataView = BuildDataView(reader);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CloseReader(reader);
            }

            return dataView;
        }

        /// <summary>
        /// Convert a value into a sql command value based on a duck typing principle with small patches wich convert
        /// enums into integer values.
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        protected String ValueToSqlCommandText(object value)
        {
            // Produces an inline SQL literal: null and DBNull become NULL, Guids are quoted, and
            // other types are handled below. The order of the tests matters, because Guid,
            // DateTime, string and bool values must not reach the invariant-culture fallback at
            // the end.
            String result = null;

            if (value == null || value == System.DBNull.Value)
            {
                result = "NULL";
            }
            else if (value is Guid)
            {
                result = "'" + value.ToString() + "'";
            }
            else
            {
                if (value is DateTime)
                {
                    // The default DateTime value is written as NULL; other values are formatted to
                    // whole seconds, so fractional seconds are dropped, e.g. a time of
                    // 14:05:09.750 is written as 14:05:09.
                    if (value == null || ((DateTime)value) == new DateTime())
                        result = "NULL";
                    else
                        result = "'" + ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss") + "'";
                }
                else if (value is String || value is Char)
                {
                    // Strings and chars are trimmed and each single quote doubled, e.g. " it's "
                    // becomes 'it''s'; a string of only spaces becomes ''.
                    result = "'" + value.ToString().Trim().Replace("'", "''") + "'";
                }                
                else if (value is bool)
                {
                    // Booleans become 1 or 0, the literals a bit column accepts.
                    if ((bool)value == true) result = "1"; else result = "0";
                }
                else
                {
                    Type valueType = value.GetType();
                    // Enums are written as their underlying integer, e.g. a member with value 2
                    // becomes 2 rather than its name; other values, such as decimals, use the
                    // invariant culture, so 1.5 is written 1.5 and never 1,5.
                    if(valueType.IsEnum)
                        result = System.Convert.ChangeType(value, Enum.GetUnderlyingType(valueType)).ToString();
                    else
                        result = System.Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
                }
            }

            return result;
        }

        /// <summary>
        /// One ExpandoObject per row of the current result set, filled through its IDictionary view
        /// so column names that are not valid C# identifiers still become members.
        /// </summary>
        protected List<ExpandoObject> BuildExpandoObjects(IDataReader reader)
        {
            List<ExpandoObject> expandoList = new List<ExpandoObject>();

            while (reader.Read())
            {
                dynamic expando = new ExpandoObject();
                expandoList.Add(expando);

                for (int i = 0; i < reader.FieldCount; i++)
                {
                    String fieldName = reader.GetName(i);
                    object fieldValue = reader[i];
                    if (fieldValue != null && fieldValue is Guid)
                        fieldValue = fieldValue.ToString();
                    var dictionary = (IDictionary<String, Object>)expando;
                    // IDictionary.Add throws ArgumentException when two columns share a name,
                    // unlike the dictionary-based builders, which overwrite.
                    dictionary.Add(fieldName, fieldValue);
                }
            }

            return expandoList;
        }

        /// <summary>
        /// Own-connection wrapper around the reader overload; only the first result set is read.
        /// </summary>
        protected List<ExpandoObject> BuildExpandoObjects(string sqlCommandText)
        {
            List<ExpandoObject> expandoList = new List<ExpandoObject>();
            IDbCommand command = this.CreateCommand(sqlCommandText);
            IDataReader reader = null;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();
                expandoList = BuildExpandoObjects(reader);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CloseCommand(command, reader);
            }

            return expandoList;
        }

        /// <summary>
        /// One expando list per result set, in order; at least one list is always added.
        /// </summary>
        protected List<List<ExpandoObject>> BuildExpandoObjectsList(IDataReader reader)
        {
            List<List<ExpandoObject>> expandoObjectsList = new List<List<ExpandoObject>>();
            Boolean hasMoreData = true;

            while (hasMoreData)
            {
                expandoObjectsList.Add(this.BuildExpandoObjects(reader));
                hasMoreData = reader.NextResult();
            }

            return expandoObjectsList;
        }

        /// <summary>
        /// This method is used to create supper fast data transport objects, without repeating the field name in the row set.
        /// </summary>
        /// <param name="sqlCommandText"></param>
        /// <returns></returns>
        protected List<List<ExpandoObject>> ProceduteToExpandoObjectsList(string sqlCommandText, List<Parameter> parameters)
        {
            List<List<ExpandoObject>> expandoObjectslList = new List<List<ExpandoObject>>();
            // Procedure flow identical to ProceduteToCompactDataList, producing expando rows per
            // result set instead of compact data.
            IDbCommand command = this.CreateCommand(sqlCommandText, CommandType.StoredProcedure);
            IDataReader reader = null;
            Boolean hasOutParameters = false;

            try
            {
                //Open connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                //Add store procedure parameters.
                if (parameters != null && parameters.Count > 0)
                {
                    foreach (IParameter parameter in parameters)
                    {
                        IDbDataParameter commandParameter =
                            (IDbDataParameter)command.CreateParameter();

                        commandParameter.ParameterName = "@" + parameter.Name;
                        commandParameter.Value = parameter.Value;

                        //Check out parameters.
                        commandParameter.Direction =
                            RuntimeObject.EnumTranslate<GalviNor.Core.Runtime.ParameterDirection, ParameterDirection>(parameter.Direction);
                        if (commandParameter.Direction != ParameterDirection.Input)
                        {
                            hasOutParameters = true;
                            //Araign para los tipos que requieren un tamaño para parametros de entrada y salida.
                            if (commandParameter.Value == null && (commandParameter.DbType == DbType.String || commandParameter.DbType == DbType.StringFixedLength || commandParameter.DbType == DbType.AnsiString || commandParameter.DbType == DbType.AnsiStringFixedLength))
                            {
                                commandParameter.Size = 50;
                            }
                        }
                        command.Parameters.Add(commandParameter);
                    }
                }

                //Execute data reader to get multiple result sets into multiple data collections.
                reader = command.ExecuteReader();
                expandoObjectslList = this.BuildExpandoObjectsList(reader);
                // Closing the reader here makes the output parameter values available for the
                // copy-back below.
                reader.Close();

                //Set out arguments if there are not null and readed from data source.
                //Mutiple output parameters could make a complex set of logic into the database source.
                //So it should be a good choice to return a simple data set object and deal with read command parameters.
                if (command.Parameters != null
                    && command.Parameters.Count > 0
                    && hasOutParameters)
                {
                    // Positional copy-back of non-Input parameter values into the caller's list,
                    // as in the other procedure runners.
                    Int32 iterator = 0;
                    foreach (IDbDataParameter commandParameter in command.Parameters)
                    {
                        if (commandParameter.Direction != ParameterDirection.Input)
                            parameters[iterator].Value = commandParameter.Value;
                        iterator++;
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CloseCommand(command, reader);
            }

            return expandoObjectslList;
        }

        #endregion Protected methods

        #region Private Methods

        /// <summary>
        /// Get all primary key columns info from an entity object.
        /// </summary>
        /// <param name="entity">Entity to read column info from.</param>
        /// <param name="Id">Alternative values that sometimes are not your entity propierty value, but exist as a primary key: id1:id2:id3...idn(entry order matter).</param>
        /// <returns></returns>
        private List<DatabaseColumnPropertyValue> GetPrimaryKeys(object entity, object Id)
        {
            // Uses the runtime type of the entity, so entity must not be null here; the overload
            // below takes the type separately.
            Type entityRuntimeType = entity.GetType();
            return this.GetPrimaryKeys(entityRuntimeType, entity, Id);
        }

        /// <summary>
        /// Resolves key columns and values for an entity type in one of three modes, chosen by how
        /// many key columns the table attribute lists: none, one or several. Each value comes from
        /// Id when Id is non-blank, split on ':' and taken by position, else from the entity's
        /// property, else null.
        /// </summary>
        private List<DatabaseColumnPropertyValue> GetPrimaryKeys(Type entityRuntimeType, object entity, object Id)
        {
            List<DatabaseColumnPropertyValue> result = new List<DatabaseColumnPropertyValue>();
            DatabaseTableAttribute attribute = MetadataManager.GetAttribute<DatabaseTableAttribute>(entityRuntimeType);
            if (attribute == null)
                throw new Exception("You must define DatabaseTable attribute. " + entityRuntimeType.FullName);

            PropertyInfo[] entityProperties = entityRuntimeType.GetProperties();

            //Use table meta info rather than data access internal rules.
            List<String> primaryKeyColumns = attribute.PrimaryKeyColumns();
            object value = null;
            // indexer counts the keys resolved so far and selects the matching ':'-separated part
            // of Id.
            int indexer = 0;

            //Use annotations over database columns to determine primary keys.
            if (primaryKeyColumns == null || primaryKeyColumns.Count == 0)
            {
                // No columns on the table attribute: every property carrying
                // DatabasePrimaryKeyAttribute is a key, in the order GetProperties returns them,
                // which is also the order the Id parts must follow.
                indexer = 0;
                foreach (PropertyInfo property in entityProperties)
                {
                    PropertyInfo primaryKeyProperty = (PropertyInfo)property;
                    DatabasePrimaryKeyAttribute primaryKeyAttribute =
                        MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(primaryKeyProperty);
                    if (primaryKeyAttribute != null)
                    {
                        // Example: keys OrderId and LineNo with Id "7:3" take "7" and "3", each
                        // cast to its property's type; Id must have at least as many parts as
                        // there are keys.
                        if (Id != null && Id.ToString().Trim() != "")
                            value = Convert.Cast(Id.ToString().Split(':')[indexer], primaryKeyProperty.PropertyType);
                        else if (entity != null)
                            value = Convert.Cast(primaryKeyProperty.GetValue(entity, null), primaryKeyProperty.PropertyType);
                        else
                            value = null;

                        result.Add(
                            new DatabaseColumnPropertyValue()
                            {
                                ColumnName = primaryKeyAttribute.ColumnName,
                                PropertyName = primaryKeyProperty.Name,
                                Value = value
                            });

                        indexer++;
                    }
                }
            }
            else if (primaryKeyColumns.Count == 1)
            {
                // One listed column: the annotated property whose ColumnName matches is preferred;
                // failing that, the first annotated property supplies the value, while the listed
                // column name is still the one reported.
                indexer = 0;
                PropertyInfo primaryKeyProperty = null;

                //Search by name.
                primaryKeyProperty =
                    entityProperties.Where(item => MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(item) != null
                                        && MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(item).ColumnName == primaryKeyColumns[0])
                        .FirstOrDefault();

                //If the property name does not match, search using anotation.
                if (primaryKeyProperty == null)
                {
                    primaryKeyProperty =
                    entityProperties.Where(item => MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(item) != null)
                        .FirstOrDefault();
                }

                // With a single key only the first ':' part of Id is used, so Id "5" and Id "5:9"
                // both select 5.
                if (Id != null && Id.ToString().Trim() != "")
                {
                    value = Convert.Cast(Id.ToString().Split(':')[indexer], primaryKeyProperty.PropertyType);
                }
                else if (entity != null)
                {
                    value = Convert.Cast(primaryKeyProperty.GetValue(entity, null), primaryKeyProperty.PropertyType);
                }
                else
                {
                    value = null;
                }

                result.Add(
                    new DatabaseColumnPropertyValue()
                    {
                        ColumnName = primaryKeyColumns[0],
                        PropertyName = primaryKeyProperty.Name,
                        Value = value
                    });
            }
            else if (primaryKeyColumns.Count > 1)
            {
                // Several listed columns: each must have an annotated property with the same
                // ColumnName, and Id parts follow the attribute's listed order, not property
                // order.
                indexer = 0;
                foreach (String primaryKey in primaryKeyColumns)
                {
                    PropertyInfo primaryKeyProperty = null;

                    //Search by name.
                    primaryKeyProperty =
                        entityProperties.Where(item => MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(item) != null
                                            && MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(item).ColumnName == primaryKey)
                            .FirstOrDefault();

                    if (Id != null && Id.ToString().Trim() != "")
                    {
                        value = Convert.Cast(Id.ToString().Split(':')[indexer], primaryKeyProperty.PropertyType);
                    }
                    else if (entity != null)
                    {
                        value = Convert.Cast(primaryKeyProperty.GetValue(entity, null), primaryKeyProperty.PropertyType);
                    }
                    else
                    {
                        value = null;
                    }

                    result.Add(
                        new DatabaseColumnPropertyValue()
                        {
                            ColumnName = primaryKey,
                            PropertyName = primaryKeyProperty.Name,
                            Value = value
                        });

                    indexer++;
                }
            }
            // In the no-columns mode a type without annotated key properties yields an empty list,
            // which BuildSqlSelectEntityByIdClause rejects with an exception.
            return result;
        }

        #endregion Private Methods
    }
}

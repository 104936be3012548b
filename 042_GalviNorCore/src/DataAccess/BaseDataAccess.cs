/*
 * Maps classes marked with DatabaseTable, DatabaseColumn, DatabasePrimaryKey and
 * DatabaseForeignKey attributes onto T-SQL tables by reflection, and builds view queries from
 * column, filter, sort and paging arguments. Every statement is composed as text: values become
 * literals through ValueToSqlCommandText, EscapeSqlText or NumericSqlText, and names are checked
 * by SqlIdentifier. Reads go through CreateCommand, a reader or data adapter, and one of the
 * Build* shapers. SaveEntity chooses INSERT or UPDATE from the key values and recurses into child
 * lists inside one transaction. Overloads without a transaction or command open and close their
 * own connection; overloads that take one leave the connection to the caller.
 */
#region Usings

using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Reflection;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;
using System.Runtime.InteropServices;

using GalviNor.Core.Data;
using GalviNor.Core.Runtime;

using DataView = GalviNor.Core.Data.DataView;

#endregion

namespace GalviNor.Core.DataAccess
{
    /// <summary>
    /// Instance state is fixed by the constructors and shared by every method: the default schema,
    /// the provider factory, the connection string and the command timeout. No connection is held
    /// between calls; each call without a transaction or command creates, opens and disposes its
    /// own.
    /// </summary>
    public class BaseDataAccess
    {
        #region Private Variables

        /// <summary>
        /// Default schema, used whenever a table attribute leaves Schema empty and by
        /// BuildDatabaseEntityFullName for one-part view names. It is trimmed at each use but never
        /// bracket-escaped.
        /// </summary>
        private string schema;
        /// <summary>
        /// Source of every command, connection and data adapter this class creates, so the provider
        /// chosen in the constructor decides the concrete ADO.NET types.
        /// </summary>
        private DbProviderFactory databaseProviderFactory;
        /// <summary>
        /// Copied into each new connection that CreateCommand(string) creates; commands bound to a
        /// transaction use the transaction's connection instead.
        /// </summary>
        protected string connectionString;

        private bool allowEmptyStrings;

        /// <summary>
        /// Seconds written into CommandTimeout of each command at creation; every constructor sets
        /// it, 60 unless a value is passed.
        /// </summary>
        private int defaultTimeout;

        #endregion

        #region Constructors

        /// <summary>
        /// Defaults: schema "dbo", the System.Data.SqlClient factory and a 60-second timeout.
        /// DbProviderFactories.GetFactory throws when the invariant name is not registered.
        /// </summary>
        public BaseDataAccess(string connectionString)
        {
            AllowEmptyStrings = false;
            this.schema = "dbo";
            this.connectionString = connectionString;
            databaseProviderFactory = DbProviderFactories.GetFactory("System.Data.SqlClient");
            this.DefaultTimeout = 60;
        }

        /// <summary>
        /// Same defaults as the one-argument constructor except for the schema, which becomes the
        /// fallback for tables whose attribute gives none.
        /// </summary>
        public BaseDataAccess(string schema, string connectionString)
        {
            AllowEmptyStrings = false;
            this.schema = schema;
            this.connectionString = connectionString;
            databaseProviderFactory = DbProviderFactories.GetFactory("System.Data.SqlClient");
            this.DefaultTimeout = 60;
        }

        /// <summary>
        /// Takes the provider invariant name. The SQL this class builds still uses bracketed
        /// identifiers, SCOPE_IDENTITY, NEWID, ROW_NUMBER and table hints, whatever provider is
        /// chosen here.
        /// </summary>
        public BaseDataAccess(string schema, string connectionString, string databaseProviderType)
        {
            AllowEmptyStrings = false;
            this.schema = schema;
            this.connectionString = connectionString;
            databaseProviderFactory = DbProviderFactories.GetFactory(databaseProviderType);
            this.DefaultTimeout = 60;
        }

        /// <summary>
        /// Only constructor that sets the timeout; the others fix it at 60 seconds.
        /// </summary>
        public BaseDataAccess(string schema, string connectionString, string databaseProviderType, int defaultTimeout)
        {
            AllowEmptyStrings = false;
            this.schema = schema;
            this.connectionString = connectionString;
            databaseProviderFactory = DbProviderFactories.GetFactory(databaseProviderType);
            this.DefaultTimeout = defaultTimeout;
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Every constructor sets this to false before assigning anything else.
        /// </summary>
        public bool AllowEmptyStrings
        {
            get
            {
                return allowEmptyStrings;
            }
            set
            {
                allowEmptyStrings = value;
            }

        }

        /// <summary>
        /// Read once per command inside CreateCommand, so a change affects only commands created
        /// afterwards, not a command a caller already holds.
        /// </summary>
        public int DefaultTimeout
        {
            get
            {
                return defaultTimeout;
            }
            set
            {
                defaultTimeout = value;
            }

        }

        #endregion

        #region Protected DataTable Entity Methods
  
        /// <summary>
        /// Turns the current row of an open reader into a new entity; the caller must already have
        /// called Read. Each writable property is filled by the first rule that fits: a
        /// DatabaseColumn attribute reads that column or, with GetObjectBinding, loads the
        /// referenced entity by the column value; a DatabasePrimaryKey attribute reads the key
        /// column; a DatabaseForeignKey attribute on a List&lt;T&gt; with GetObjectBinding loads
        /// the child rows. Properties matching none are left at their constructor values. Nested
        /// loads run through GetEntityByID and GetForeignKeyEntities, which open their own
        /// connections while this reader is still open.
        /// </summary>
        protected EntityType BuildEntity<EntityType>(IDataReader dataReader)
        {
            // Activator.CreateInstance<T> needs a public parameterless constructor and throws
            // MissingMethodException otherwise.
            EntityType entity = Activator.CreateInstance<EntityType>();

            Type entityType = typeof(EntityType);

            // The table attribute is checked here even though only the foreign-key branch and the
            // key column lookup use it, so an unmarked type fails before any property is touched.
            DatabaseTableAttribute databaseTableAttribute = MetadataManager.GetAttribute<DatabaseTableAttribute>(entityType);

            if (databaseTableAttribute == null)
                throw new Exception("DatabaseTable attribute must be defined. " + entityType.FullName);

            // GetProperties with no flags returns public instance properties; their order is not
            // guaranteed, so no step below may depend on another property having been set first.
            PropertyInfo[] properties = entityType.GetProperties();

            foreach (PropertyInfo property in properties)
            {
                if (property.CanWrite)
                {
                    DatabaseColumnAttribute databaseColumnAttribute = MetadataManager.GetAttribute<DatabaseColumnAttribute>(property);

                    if (databaseColumnAttribute != null)
                    {
                        // The else-if below re-tests the same flag, so every DatabaseColumn
                        // property takes exactly one of the two branches.
                        if (!databaseColumnAttribute.GetObjectBinding)
                        {
                            // The raw cell, DBNull included, is handed to Convert.Cast together
                            // with the property type, and the cast result is assigned.
                            object fieldValue = Convert.Cast(dataReader[databaseColumnAttribute.ColumnName], property.PropertyType);

                            property.SetValue(entity, fieldValue, null);
                        }
                        else if (databaseColumnAttribute.GetObjectBinding)
                        {
                            // A null or DBNull reference column yields a null property and skips
                            // the lookup, so an empty foreign key never triggers a query.
                            if (dataReader[databaseColumnAttribute.ColumnName] == null
                                || dataReader[databaseColumnAttribute.ColumnName] == System.DBNull.Value)
                            {
                                property.SetValue(entity, null, null);
                            }
                            else
                            {
                                // The raw column value becomes the Id argument; GetPrimaryKeys
                                // later splits its ToString() on ':' and casts each part to the
                                // key type.
                                object[] parameters = { dataReader[databaseColumnAttribute.ColumnName] };

                                Type[] types = { property.PropertyType };
                                // Resolves the one-argument GetEntityByID overload, whose object
                                // parameter accepts any property type; it is then closed over the
                                // property type, so the referenced class needs its own
                                // DatabaseTable attribute.
                                MethodInfo fm = GetType().GetMethod("GetEntityByID", types);
                                MethodInfo gm = fm.MakeGenericMethod(property.PropertyType);
                                // Invoke wraps any exception from the lookup in a
                                // TargetInvocationException. A missing referenced row yields
                                // default(T), so the property becomes null.
                                object foreignEntity = gm.Invoke(this, parameters);

                                object fieldValue = Convert.Cast(foreignEntity, property.PropertyType);

                                property.SetValue(entity, fieldValue, null);
                            }
                        }
                    }
                    else
                    {
                        // Key properties carry DatabasePrimaryKey instead of DatabaseColumn, so
                        // they are only reached here.
                        DatabasePrimaryKeyAttribute databasePrimaryKeyAttribute = MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(property);

                        if (databasePrimaryKeyAttribute != null)
                        {
                            // The column name comes from MetadataManager and may differ from the
                            // name on the key attribute alone, since the table attribute is passed
                            // in as well.
                            string primaryKeyColumnName = MetadataManager.GetPrimaryKeyColumnName(databasePrimaryKeyAttribute, databaseTableAttribute);

                            object fieldValue = Convert.Cast(dataReader[primaryKeyColumnName], property.PropertyType);

                            property.SetValue(entity, fieldValue, null);
                        }
                        else
                        {
                            DatabaseForeignKeyAttribute databaseForeignKeyAttribute =
                               MetadataManager.GetAttribute<DatabaseForeignKeyAttribute>(property);

                            // Only List<T> properties qualify; any other collection type with a
                            // foreign key attribute is left untouched by this branch.
                            if (databaseForeignKeyAttribute != null 
                                && databaseForeignKeyAttribute.GetObjectBinding
                                && property.PropertyType.IsGenericType 
                                && property.PropertyType.GetGenericTypeDefinition() == typeof(List<>))
                            {
                                // Only the first key's column name is used: the parent key value
                                // is read from the current row below, not from the entity, so it
                                // does not matter whether the key property has been set yet.
                                List<DatabaseColumnPropertyValue> primaryKeys = GetPrimaryKeys(entity, null);

                                object primaryKeyId = dataReader[primaryKeys[0].ColumnName];

                                Type[] underlyingTypes = property.PropertyType.GetGenericArguments();

                                if (underlyingTypes == null || underlyingTypes.Length == 0)
                                    throw new Exception("Foreign key objects require a generic type defined. " + entityType.FullName);

                                // The list's element type becomes the generic argument of
                                // GetForeignKeyEntities, so the child class must have its own
                                // DatabaseTable attribute.
                                Type genericType = underlyingTypes[0];

                                if (primaryKeys == null || primaryKeys.Count == 0)
                                    throw new Exception("Primary key must be defined. " + entityType.FullName);

                                // A child list can be matched on one parent column only, so
                                // composite-key parents stop here.
                                if (primaryKeys.Count > 1)
                                    throw new Exception("Foreign key objects require a unique primary key defined. " + entityType.FullName);

                                BindingFlags flags = BindingFlags.Instance | BindingFlags.Public;

                                // Lookup by name alone works while GetForeignKeyEntities has a
                                // single public overload; adding another would make GetMethod
                                // throw AmbiguousMatchException.
                                MethodInfo m = GetType().GetMethod("GetForeignKeyEntities", flags);

                                MethodInfo genericMethod = m.MakeGenericMethod(genericType);

                                // First argument is the child table's foreign key column from the
                                // attribute, second the parent key value from the row, giving
                                // WHERE [ForeignKeyColumn] = value on the child table.
                                object[] parameters = { 
                                        databaseForeignKeyAttribute.ColumnName, 
                                        primaryKeyId };

                                object foreignKeyEntities = genericMethod.Invoke(this, parameters);

                                object fieldValue = Convert.Cast(foreignKeyEntities, property.PropertyType);

                                property.SetValue(entity, fieldValue, null);
                            }
                        }
                    }
                }
            }

            return entity;
        }

        /// <summary>
        /// Builds a keyed SELECT from Id and maps the first row. Composite keys are passed as one
        /// string of ':'-separated parts in key order, e.g. "3:7" for keys (3, 7). Returns
        /// default(T) when no row matches.
        /// </summary>
        public EntityType GetEntityByID<EntityType>(object Id)
        {
            string sqlCommandText = BuildSqlSelectEntityByIdClause<EntityType>(Id);

            return GetEntity<EntityType>(sqlCommandText);
        }

        /// <summary>
        /// Same query run on the transaction's connection; that connection is left open for the
        /// caller.
        /// </summary>
        public EntityType GetEntityByID<EntityType>(object Id, IDbTransaction transaction)
        {
            string sqlCommandText = BuildSqlSelectEntityByIdClause<EntityType>(Id);

            return GetEntity<EntityType>(sqlCommandText, transaction);

        }

        /// <summary>
        /// Same query run on a caller-owned command, whose CommandText is overwritten.
        /// </summary>
        public EntityType GetEntityByID<EntityType>(object Id, IDbCommand command)
        {
            string sqlCommandText = BuildSqlSelectEntityByIdClause<EntityType>(Id);

            return GetEntity<EntityType>(sqlCommandText, command);

        }

        /// <summary>
        /// Opens a fresh connection, maps only the first row and closes reader and connection in
        /// finally even when mapping throws. Extra rows are ignored; no row returns default(T),
        /// null for classes.
        /// </summary>
        public EntityType GetEntity<EntityType>(string sqlCommandText)
        {
            EntityType entity = default(EntityType); ;

            IDbCommand command = CreateCommand(sqlCommandText);

            IDataReader reader = null;

            try
            {

                // A new connection starts Closed, so this always opens here; the check matters in
                // the overloads that share a connection.
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                if (reader.Read())
                    entity = BuildEntity<EntityType>(reader);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CloseCommand(command, reader);
            }

            return entity;

        }

        /// <summary>
        /// Runs on the transaction's connection and closes only the reader, because the connection
        /// belongs to the transaction and must stay open for its later commands and commit.
        /// </summary>
        public EntityType GetEntity<EntityType>(string sqlCommandText, IDbTransaction transaction)
        {
            EntityType entity = default(EntityType);

            IDataReader reader = null;

            IDbCommand command = CreateCommand(sqlCommandText, transaction);

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                if (reader.Read())
                    entity = BuildEntity<EntityType>(reader);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // The reader must be closed before the next command on this connection, since one
                // connection normally allows one open reader at a time.
                CloseReader(reader);
            }

            return entity;

        }

        /// <summary>
        /// Reuses a caller-owned command: CommandText is replaced, the connection is opened if
        /// closed, and only the reader is closed afterwards.
        /// </summary>
        public EntityType GetEntity<EntityType>(string sqlCommandText, IDbCommand command)
        {
            EntityType entity = default(EntityType);

            IDataReader reader = null;

            command.CommandText = (sqlCommandText);

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                if (reader.Read())
                    entity = BuildEntity<EntityType>(reader);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CloseReader(reader);
            }

            return entity;

        }

        /// <summary>
        /// Reads every row of the type's table with SELECT * and maps each through BuildEntity.
        /// Table and schema come from the DatabaseTable attribute.
        /// </summary>
        public List<EntityType> GetEntities<EntityType>()
        {
            Type entityType = typeof(EntityType);

            DatabaseTableAttribute databaseTableAttribute = MetadataManager.GetAttribute<DatabaseTableAttribute>(entityType);

            if (databaseTableAttribute == null)
                throw new Exception("DatabaseTable attribute must be defined. " + entityType.FullName);

            string databaseNameSchema = "";

            // An empty attribute schema falls back to the instance schema. Example: attribute
            // Schema empty, instance schema " sales ", table Orders gives SELECT * FROM
            // [sales].[Orders]. The table name itself is not trimmed.
            if(string.IsNullOrEmpty(databaseTableAttribute.Schema))
                databaseNameSchema = schema.Trim();
            else
                databaseNameSchema = databaseTableAttribute.Schema.Trim();

            string sqlCommandText = " SELECT * FROM [" +
                                    databaseNameSchema + "].[" +
                                    databaseTableAttribute.Name + "] ";

            return GetEntities<EntityType>(sqlCommandText);
        }

        /// <summary>
        /// Loads child rows whose column primaryKeyColumn equals primaryKeyId; BuildEntity calls it
        /// by reflection to fill List&lt;T&gt; properties. Both arguments are required, and a
        /// DBNull id is rejected like null.
        /// </summary>
        public List<EntityType> GetForeignKeyEntities<EntityType>(string primaryKeyColumn, object primaryKeyId)
        {
            Type entityType = typeof(EntityType);

            DatabaseTableAttribute databaseTableAttribute = MetadataManager.GetAttribute<DatabaseTableAttribute>(entityType);

            if (databaseTableAttribute == null)
                throw new Exception("DatabaseTable attribute must be defined. " + entityType.FullName);

            if(String.IsNullOrEmpty(primaryKeyColumn))
                throw new Exception("Primary key column parameter cannot be null value. " + entityType.FullName);

            if (primaryKeyId == null || primaryKeyId == System.DBNull.Value)
                throw new Exception("Primary key id parameter cannot be null value. " + entityType.FullName);

            string databaseNameSchema = "";

            if(string.IsNullOrEmpty(databaseTableAttribute.Schema))
                databaseNameSchema = schema.Trim();
            else
                databaseNameSchema = databaseTableAttribute.Schema.Trim();

            // The value is rendered by ValueToSqlCommandText: 42 gives WHERE [OrderId] = 42, a
            // Guid or string gives a quoted literal.
            string sqlCommandText = " SELECT * FROM [" +
                                    databaseNameSchema + "].[" +
                                    databaseTableAttribute.Name + "] " +
                                    " WHERE [" + primaryKeyColumn + "] = " + ValueToSqlCommandText(primaryKeyId);

            return GetEntities<EntityType>(sqlCommandText);
        }

        /// <summary>
        /// Runs any SELECT text on a fresh connection and maps every row, in reader order, through
        /// BuildEntity. The connection closes in finally, and a query with no rows returns an empty
        /// list, never null.
        /// </summary>
        public List<EntityType> GetEntities<EntityType>(string sqlCommandText)
        {
            List<EntityType> entityCollection = new List<EntityType>();

            IDataReader reader = null;

            IDbCommand command = CreateCommand(sqlCommandText);

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                while (reader.Read())
                {
                    entityCollection.Add(BuildEntity<EntityType>(reader));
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

            return entityCollection;

        }

        /// <summary>
        /// Transaction overload: same mapping, but only the reader is closed and the transaction's
        /// connection stays open.
        /// </summary>
        public List<EntityType> GetEntities<EntityType>(string sqlCommandText, IDbTransaction transaction)
        {
            List<EntityType> entityCollection = new List<EntityType>();

            IDataReader reader = null;

            IDbCommand command = CreateCommand(sqlCommandText, transaction);

            try
            {

                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                while (reader.Read())
                {
                    entityCollection.Add(BuildEntity<EntityType>(reader));
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CloseReader(reader);
            }

            return entityCollection;

        }

        /// <summary>
        /// Caller-command overload: CommandText is replaced and only the reader is closed
        /// afterwards.
        /// </summary>
        public List<EntityType> GetEntities<EntityType>(string sqlCommandText, IDbCommand command)
        {
            List<EntityType> entityCollection = new List<EntityType>();

            IDataReader reader = null;

            command.CommandText = (sqlCommandText);

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

                while (reader.Read())
                {
                    entityCollection.Add(BuildEntity<EntityType>(reader));
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CloseReader(reader);
            }

            return entityCollection;

        }
        #endregion
        #region Public Entity Methods

        /// <summary>
        /// A null transaction makes SaveEntity open its own connection and transaction and commit
        /// or roll back before returning.
        /// </summary>
        public EntityType SaveEntity<EntityType>(EntityType entity)
        {
            return SaveEntity<EntityType>(entity, null);

        }

        /// <summary>
        /// Inserts or updates one entity and then saves its child lists in the same transaction.
        /// The work is done on the object MetadataManager.CloneObject fills into a fresh instance;
        /// that object gets the generated key and is the one returned. The entity counts as new
        /// when its composed key value is null or, for a single Int16/Int32/Int64 key, equal to -1;
        /// anything else is an UPDATE on the key columns.
        /// </summary>
        public EntityType SaveEntity<EntityType>(EntityType entity, IDbTransaction transaction)
        {
            entity = (EntityType)MetadataManager.CloneObject(entity, Activator.CreateInstance<EntityType>());

            Type entityType = typeof(EntityType);

            DatabaseTableAttribute databaseTableAttribute =
                MetadataManager.GetAttribute<DatabaseTableAttribute>(entityType);

            if (entity == null) throw new Exception("Null entity cannot be saved. " + entityType.FullName);
            if (databaseTableAttribute == null) throw new Exception("DatabaseTable attribute must be defined. " + entityType.FullName);

            string databaseNameSchema = "";

            if (string.IsNullOrEmpty(databaseTableAttribute.Schema))
                databaseNameSchema = schema.Trim();
            else
                databaseNameSchema = databaseTableAttribute.Schema.Trim();

            IDbCommand command = null;


            // True only when this call began the transaction; it then commits, rolls back and
            // closes the connection itself. With a caller transaction none of that happens here.
            bool autoCommit = false;

            // Shared counter for the key loop and the WHERE loop, reset before each use.
            int i = 0;
            try
            {

                // Without a transaction the command gets its own connection, opened here because
                // BeginTransaction needs an open connection.
                if (transaction == null)
                {
                    command = CreateCommand();
                    if (command.Connection.State == ConnectionState.Closed) command.Connection.Open();
                    command.Transaction = command.Connection.BeginTransaction();
                    autoCommit = true;
                }
                else
                {
                    // The command shares the caller's connection and transaction; no commit or
                    // close is done for it.
                    command = CreateCommand(transaction);
                    if (command.Connection.State == ConnectionState.Closed) command.Connection.Open();
                    autoCommit = false;
                }

                // Key values are read from the clone's properties, since Id is null.
                List<DatabaseColumnPropertyValue> primaryKeys = GetPrimaryKeys(entity, null);

                object primaryKeyValue = null;

                i = 0;

                // Joins the key values with ':' into primaryKeyValue. Starting from null,
                // object-plus-string concatenation treats null as empty: one key with value 0
                // gives "0", keys 3 and 7 give "3:7", and one key with a null value leaves
                // primaryKeyValue null.
                foreach (DatabaseColumnPropertyValue databaseColumnPropertyValue in primaryKeys)
                {
                    if (databaseColumnPropertyValue.Value != null
                        && databaseColumnPropertyValue.ToString() != "")
                    {
                        primaryKeyValue = primaryKeyValue + databaseColumnPropertyValue.Value.ToString();
                    }

                    if (i < primaryKeys.Count - 1)
                        primaryKeyValue = primaryKeyValue + ":";

                    i++;
                }

                if (primaryKeys == null || primaryKeys.Count == 0)
                    throw new Exception("Primary key must be defined. " + entityType.FullName);

                // Captured once and reused by the insert loop, the update loop and the child-list
                // loop.
                PropertyInfo[] properties = entityType.GetProperties();

                // Defaults to the first key's property; the key-generation branch below may
                // replace it with the property it filled.
                PropertyInfo primaryKeyPropertyInfo = entityType.GetProperty(primaryKeys[0].PropertyName);

                // The -1 marker applies only to one plain integer key. FullName of int? is not
                // "System.Int32", so a nullable key must be null, not -1, to be inserted. Example:
                // Id = -1 clears primaryKeyValue and inserts; Id = 0 composes "0" and runs UPDATE
                // ... WHERE [Id] = 0.
                if (primaryKeys.Count == 1)
                {
                    if ((primaryKeyPropertyInfo.PropertyType.FullName == "System.Int16"
                        || primaryKeyPropertyInfo.PropertyType.FullName == "System.Int32"
                        || primaryKeyPropertyInfo.PropertyType.FullName == "System.Int64")
                        && ((primaryKeys[0].Value).ToString() == "-1"))
                    {
                        primaryKeyValue = null;
                    }
                }

                // Insert path: a null composed key means no key was supplied.
                if (primaryKeyValue == null)
                {

                    // Composite keys cannot be generated here, so they can only be updated.
                    if (primaryKeys.Count != 1)
                        throw new Exception("Primary key with more than one column cannot be inserted using this data access. " + entityType.FullName);

                    /* INSERT Entity */

                    string columnNamesClause = "";
                    string columnValuesClause = "";

                    // Builds the column list and value list in one pass so their positions line
                    // up; computed columns are skipped and their values come from the database.
                    foreach (PropertyInfo property in properties)
                    {
                        if (property.CanRead)
                        {
                            DatabaseColumnAttribute databaseColumnAttribute =
                                MetadataManager.GetAttribute<DatabaseColumnAttribute>(property);
                            
                            if (databaseColumnAttribute != null && !databaseColumnAttribute.ComputedValue)
                            {
                                if (!databaseColumnAttribute.GetObjectBinding)
                                {
                                    // Plain columns write the property's literal from
                                    // ValueToSqlCommandText.
                                    columnNamesClause = columnNamesClause + "[" + databaseColumnAttribute.ColumnName + "],";

                                    columnValuesClause = columnValuesClause + ValueToSqlCommandText(property.GetValue(entity, null)) + ",";
                                }
                                else if (databaseColumnAttribute.GetObjectBinding)
                                {
                                    // Object-bound columns store the referenced entity's single
                                    // key value instead of the entity.
                                    columnNamesClause = columnNamesClause + "[" + databaseColumnAttribute.ColumnName + "],";

                                    object foreinEntity = property.GetValue(entity, null);
                                    Type foreinEntityType = property.PropertyType;

                                    List<DatabaseColumnPropertyValue> foreinEntityPrimaryKeys = null;

                                    // For a null reference the key is looked up from the declared
                                    // property type, since GetType() needs an instance; the values
                                    // found that way are null.
                                    if(foreinEntity != null)
                                        foreinEntityPrimaryKeys = GetPrimaryKeys(foreinEntity, null);
                                    else
                                        foreinEntityPrimaryKeys = GetPrimaryKeys(foreinEntityType, foreinEntity, null);

                                    if (foreinEntityPrimaryKeys == null || foreinEntityPrimaryKeys.Count == 0)
                                        throw new Exception("Primary key must be defined. " + foreinEntityType.FullName);

                                    // Only single-column keys can be stored in one foreign key
                                    // column.
                                    if (foreinEntityPrimaryKeys.Count != 1)
                                        throw new Exception("Primary key with more than one column cannot be inserted using this data access. " + foreinEntityType.FullName);

                                    PropertyInfo foreinEntityPrimaryKeyProperty = foreinEntityType.GetProperty(foreinEntityPrimaryKeys[0].PropertyName);

                                    // A null reference writes NULL; otherwise the referenced
                                    // entity's current key value is written as a literal.
                                    if (foreinEntity != null)
                                        columnValuesClause = columnValuesClause + ValueToSqlCommandText(foreinEntityPrimaryKeyProperty.GetValue(foreinEntity, null)) + ",";
                                    else
                                        columnValuesClause += "NULL,";

                                }

                            }
                            else
                            {
                                // Reached for properties that are not written as regular columns.
                                // A DatabasePrimaryKey property gets its value generated here
                                // unless the table attribute marks keys as database-generated.
                                DatabasePrimaryKeyAttribute databasePrimaryKeyAttribute = MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(property);

                                if (databasePrimaryKeyAttribute != null && !databaseTableAttribute.PrimaryKeyAuto)
                                {
                                    // Unwraps int? to int so nullable integer keys also use the
                                    // MAX+1 rule.
                                    Type nullableType = Nullable.GetUnderlyingType(property.PropertyType);

                                    Type primaryKeyType = null;

                                    if(nullableType == null)
                                        primaryKeyType = property.PropertyType;
                                    else
                                        primaryKeyType = nullableType;

                                    // Integer keys take MAX(key)+1, or 1 on an empty table through
                                    // ISNULL(..., 0); a current maximum of 41 gives 42. UPDLOCK
                                    // with HOLDLOCK keeps the range locked until the transaction
                                    // ends, so a concurrent save in another transaction waits for
                                    // this one instead of reading the same maximum.
                                    if (primaryKeyType.FullName == "System.Int16"
                                        || primaryKeyType.FullName == "System.Int32"
                                        || primaryKeyType.FullName == "System.Int64")
                                    {
                                        // The key column name is used unbracketed inside MAX,
                                        // unlike the bracketed names elsewhere.
                                        command.CommandText = "SELECT (ISNULL(Max(" + primaryKeys[0].ColumnName + "), 0) + 1) " +
                                                              " FROM [" + databaseNameSchema + "].[" + databaseTableAttribute.Name + "] WITH (UPDLOCK, HOLDLOCK) ";
                                    }
                                    else
                                        command.CommandText = "SELECT NewId(); ";

                                    // Runs on the same command and transaction as the INSERT that
                                    // follows; its CommandText is overwritten by the INSERT below.
                                    primaryKeyValue = Convert.Cast(command.ExecuteScalar(), property.PropertyType);

                                    columnNamesClause = columnNamesClause + "[" + primaryKeys[0].ColumnName + "],";

                                    columnValuesClause = columnValuesClause + ValueToSqlCommandText(primaryKeyValue) + ",";

                                    // Points the write-back below at the property actually filled.
                                    primaryKeyPropertyInfo = property;
                                }
                            }
                        }
                    }

                    // Every item was appended with a trailing comma, so one trim per list closes
                    // them.
                    columnNamesClause = columnNamesClause.TrimEnd(new char[] { ',' });
                    columnValuesClause = columnValuesClause.TrimEnd(new char[] { ',' });

                    // Example: INSERT INTO  [dbo].[Orders] ([Id],[Customer]) VALUES (42,'Ann') .
                    command.CommandText =
                                    "INSERT INTO  [" + databaseNameSchema + "].[" + databaseTableAttribute.Name + "] (" +
                                                        columnNamesClause +
                                                        ") VALUES (" +
                                                        columnValuesClause + ") ";


                    // For identity tables SCOPE_IDENTITY() returns the value generated by this
                    // INSERT in the same scope; it arrives as a numeric value, so it is cast to
                    // the key property's type.
                    if (databaseTableAttribute.PrimaryKeyAuto)
                    {
                        command.CommandText = command.CommandText + "; SELECT SCOPE_IDENTITY();";
                        primaryKeyValue = Convert.Cast(command.ExecuteScalar(), primaryKeyPropertyInfo.PropertyType);
                    }
                    else
                        command.ExecuteNonQuery();

                    // Writes the new key back onto the clone so the caller and the child-list save
                    // below both see it.
                    primaryKeyPropertyInfo.SetValue(entity, primaryKeyValue, null);

                }
                else
                {

                    // Update path: every non-computed column is rewritten from the clone, so
                    // properties left at default values overwrite stored values.
                    command.CommandText =
                                    "UPDATE  [" + databaseNameSchema + "].[" + databaseTableAttribute.Name + "] ";

                    //###### SET

                    string setClause = "";

                    // Key properties without a DatabaseColumn attribute never enter the SET list,
                    // so key values are not changed by an update.
                    foreach (PropertyInfo property in properties)
                    {
                        if (property.CanRead)
                        {
                            DatabaseColumnAttribute databaseColumnAttribute =
                                MetadataManager.GetAttribute<DatabaseColumnAttribute>(property);

                            if (databaseColumnAttribute != null && !databaseColumnAttribute.ComputedValue)
                            {

                                if (!databaseColumnAttribute.GetObjectBinding)
                                {
                                    setClause = setClause + "[" +
                                                    databaseColumnAttribute.ColumnName + "] = " +
                                                    ValueToSqlCommandText(property.GetValue(entity, null)) + ",";
                                }
                                else if (databaseColumnAttribute.GetObjectBinding)
                                {
                                    // Object-bound columns follow the same rules as on insert: the
                                    // referenced key value, or NULL for a null reference.
                                    setClause = setClause + "[" + databaseColumnAttribute.ColumnName + "] = ";

                                    object foreinEntity = property.GetValue(entity, null);
                                    Type foreinEntityType = property.PropertyType;

                                    List<DatabaseColumnPropertyValue> foreinEntityPrimaryKeys = null;

                                    if (foreinEntity != null)
                                        foreinEntityPrimaryKeys = GetPrimaryKeys(foreinEntity, null);
                                    else
                                        foreinEntityPrimaryKeys = GetPrimaryKeys(foreinEntityType,foreinEntity, null);

                                    if (foreinEntityPrimaryKeys == null || foreinEntityPrimaryKeys.Count == 0)
                                        throw new Exception("Primary key must be defined. " + foreinEntityType.FullName);

                                    if (foreinEntityPrimaryKeys.Count != 1)
                                        throw new Exception("Primary key with more than one column cannot be inserted using this data access. " + foreinEntityType.FullName);

                                    PropertyInfo foreinEntityPrimaryKeyProperty = foreinEntityType.GetProperty(foreinEntityPrimaryKeys[0].PropertyName);

                                    if (foreinEntity != null)
                                        setClause = setClause + ValueToSqlCommandText(foreinEntityPrimaryKeyProperty.GetValue(foreinEntity, null)) + ",";
                                    else
                                        setClause += "NULL,";
                                }
                            }


                        }
                    }

                    setClause = setClause.TrimEnd(new char[] { ',' });

                    //###### WHERE

                    string whereClause = " WHERE ";

                    // Each key column is compared with its literal and the comparisons are joined
                    // with AND; keys OrderId = 3 and LineNo = 7 give WHERE [OrderId] = 3 AND
                    // [LineNo] = 7.
                    if (primaryKeys != null)
                    {
                        if (primaryKeys.Count > 0)
                        {

                            i = 0;

                            foreach (DatabaseColumnPropertyValue databaseColumnPropertyValue in primaryKeys)
                            {
                                whereClause = whereClause + "[" + databaseColumnPropertyValue.ColumnName +
                                                "] = " + ValueToSqlCommandText(databaseColumnPropertyValue.Value);

                                if (i < primaryKeys.Count - 1)
                                    whereClause = whereClause + " AND ";

                                i++;
                            }

                        }
                        else
                        {
                            throw new Exception("Primary key has not been defined. " + entityType.FullName);
                        }
                    }

                    // The affected-row count is not checked, so an update that matches no row
                    // completes without error.
                    command.CommandText = command.CommandText + " SET " + setClause + whereClause;

                    command.ExecuteNonQuery();

                }

                // After the parent is written, each List<T> property whose foreign key attribute
                // has SetObjectBinding is saved item by item. Every child first gets the parent
                // key in its foreign key property, then goes through SaveEntity with this
                // transaction, and the list is replaced by the saved clones.
                foreach (PropertyInfo property in properties)
                {
                    if (property.CanRead)
                    {
                        DatabaseForeignKeyAttribute fkAttribute =
                            MetadataManager.GetAttribute<DatabaseForeignKeyAttribute>(property);

                        if (fkAttribute != null
                            && fkAttribute.SetObjectBinding
                            && property.PropertyType.IsGenericType
                            && property.PropertyType.GetGenericTypeDefinition() == typeof(List<>))
                        {
                            object fkEntityCollection = property.GetValue(entity, null);

                            Type[] underlyingTypes = property.PropertyType.GetGenericArguments();

                            if (underlyingTypes == null || underlyingTypes.Length <= 0)
                                throw new Exception("BaseDataAccess.SaveEntity<>. invalid underlyingTypes");

                            if (underlyingTypes.Length > 1)
                                throw new Exception("BaseDataAccess.SaveEntity<>. underlyingTypes.Length > 1");


                            Type underlyingType = underlyingTypes[0];

                            PropertyInfo[] fkEntityProperties = underlyingType.GetProperties();

                            // The child's foreign key property is the one whose DatabaseColumn
                            // name equals the column named on the parent's foreign key attribute.
                            var fkPkProperty = fkEntityProperties.Where(item => GalviNor.Core.Data.MetadataManager.GetAttribute<DatabaseColumnAttribute>(item) != null && GalviNor.Core.Data.MetadataManager.GetAttribute<DatabaseColumnAttribute>(item).ColumnName == fkAttribute.ColumnName).FirstOrDefault();

                            // A new List<T> of the child type collects the saved clones returned
                            // by the recursive calls.
                            IList entityCollection = (IList)Activator.CreateInstance(typeof(List<>).MakeGenericType(underlyingTypes));

                            foreach(object fkEntity in (IList)fkEntityCollection)
                            {
                                // On insert this is the generated key; on update it is the
                                // composed text, e.g. "42", so it is cast to the child property's
                                // type, e.g. 42 for an int.
                                object primaryKeyValue2 = Convert.Cast(primaryKeyValue, fkPkProperty.PropertyType);

                                fkPkProperty.SetValue(fkEntity, primaryKeyValue2, null);

                                MethodInfo methodInfo = null;
                               
                                ParameterInfo[] parameters;
                               
                                Type[] types = { typeof(EntityType), typeof(IDbTransaction) };

                                // Resolves the two-argument SaveEntity overload closed over the
                                // child type through MetadataManager.FindMethod.
                                MetadataManager.FindMethod(GetType(), "SaveEntity", underlyingTypes, types, out methodInfo, out parameters);

                                // Passing the same transaction makes each child save join it, so
                                // the children neither commit nor close the connection and a
                                // failure in one of them rolls back the parent too.
                                object[] concreteMethodParameters = { fkEntity, command.Transaction };

                                object output = methodInfo.Invoke(this, concreteMethodParameters);

                                entityCollection.Add(output);
                            }

                            property.SetValue(entity, entityCollection, null);

                        }
                    }
                }

                // Commits only a transaction this call began; a caller's transaction is left for
                // the caller to commit.
                if ((command.Transaction != null) && autoCommit)
                    command.Transaction.Commit();

            }
            catch (Exception ex)
            {
                // Rolls back only its own transaction; with a caller transaction the exception
                // propagates and the caller decides.
                if ((command.Transaction != null) && autoCommit)
                    command.Transaction.Rollback();

                throw ex;
            }
            finally
            {
                // Closes the connection only when this call created it; a caller's connection
                // stays open.
                if (autoCommit)
                    CloseCommand(command);
            }

            return entity;

        }

        #endregion

        #region Public Data Methods

        /// <summary>
        /// Counts the rows a view query would return without paging: the same select, WHERE, GROUP
        /// BY and HAVING wrapped in a CTE, then COUNT(*). Returns 0 without a query when the select
        /// list is empty, which happens only when columns are given but none is marked
        /// IncludeInSelectClause.
        /// </summary>
        public int GetDataViewTotalItems(GetDataViewArgs args)
        {
            int totalItems = 0;

            string viewSelectSqlClause = "";
            string viewGroupBySqlClause = "";

            BuildSqlSelectClause(args.Columns, out viewSelectSqlClause, out viewGroupBySqlClause);

            if (viewSelectSqlClause != "")
            {
                string viewWhereSqlClause = BuildSqlWhereClause(args.FilterGroups);
                string viewHavingSqlClause = BuildSqlHavingClause(args.GroupingFilterGroups);

                StringBuilder sqlCommandText = new StringBuilder();

                sqlCommandText.AppendFormat("WITH Temp AS (SELECT {0} ", viewSelectSqlClause);
                sqlCommandText.AppendFormat("FROM {0} ", NormalizeViewName(args.ViewName));
                sqlCommandText.AppendFormat("{0} ", viewWhereSqlClause);

                // HAVING is emitted only with a GROUP BY, so grouping filters are dropped when no
                // column produces a group-by entry.
                if (viewGroupBySqlClause.ToString() != "")
                {
                    sqlCommandText.AppendFormat("GROUP BY {0} ", viewGroupBySqlClause);
                    sqlCommandText.AppendFormat("{0} ", viewHavingSqlClause);
                }

                sqlCommandText.Append(") ");
                sqlCommandText.Append("SELECT COUNT(*) FROM Temp ");

                // COUNT(*) returns an int, so the unboxing cast matches.
                totalItems = (int)ExecuteScalar(sqlCommandText.ToString());
            }

            return totalItems;
        }

        /// <summary>
        /// Runs the view query and fills TotalItems. Without usable paging, or when the page is
        /// empty, TotalItems is the number of rows returned, so an empty page past the end reports
        /// 0. With paging and rows a second COUNT query gives the full total, e.g. 37 rows at 10
        /// per page returns 10 rows on page 2 and TotalItems 37.
        /// </summary>
        public DataViewResult GetDataView(GetDataViewArgs args)
        {
            DataViewResult result = null;

            StringBuilder sqlCommandText = new StringBuilder();

            try
            {
                result = new DataViewResult();

                sqlCommandText.Append(BuildSqlCommandText(args));

                result.DataView = BuildDataView(sqlCommandText.ToString());
                result.Paging = args.Paging;
                result.SqlCommandText = sqlCommandText.ToString();

                if (result.DataView.Rows.Count == 0 || result.Paging == null || result.Paging.ItemsPerPage <= 0 || result.Paging.CurrentPage <= 0)
                {
                    result.TotalItems = result.DataView.Rows.Count;
                    result.SqlCommandText = sqlCommandText.ToString();
                }
                else
                {
                    // SqlCommandText is then replaced by the count query text, so the result keeps
                    // the last statement run, not the page query.
                    sqlCommandText = new StringBuilder(BuildSqlCountCommandText(args));

                    result.SqlCommandText = sqlCommandText.ToString();
                    result.TotalItems = (int)ExecuteScalar(sqlCommandText.ToString());
                }
            }
            catch (Exception ex)
            {
                // The builder itself, not a string, is stored under "sqlCommandText", holding
                // whichever statement was built last before the failure.
                ex.Data["sqlCommandText"] = sqlCommandText;
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Same flow as GetDataView, but rows are shaped as a DataCollection of name-keyed
        /// dictionaries.
        /// </summary>
        public DataCollectionResult GetDataCollection(GetDataViewArgs args)
        {
            DataCollectionResult result = null;

            StringBuilder sqlCommandText = new StringBuilder();

            try
            {
                result = new DataCollectionResult();

                sqlCommandText.Append(BuildSqlCommandText(args));

                result.Data = BuildDataCollection(sqlCommandText.ToString());
                result.Paging = args.Paging;
                result.SqlCommandText = sqlCommandText.ToString();

                if (result.Data.Rows.Count == 0 || result.Paging == null || result.Paging.ItemsPerPage <= 0 || result.Paging.CurrentPage <= 0)
                {
                    result.TotalItems = result.Data.Rows.Count;
                    result.SqlCommandText = sqlCommandText.ToString();
                }
                else
                {
                    sqlCommandText = new StringBuilder(BuildSqlCountCommandText(args));

                    result.SqlCommandText = sqlCommandText.ToString();
                    result.TotalItems = (int)ExecuteScalar(sqlCommandText.ToString());
                }
            }
            catch (Exception ex)
            {
                ex.Data["sqlCommandText"] = sqlCommandText;
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Same flow again, with rows as positional lists and the column names listed once.
        /// </summary>
        public CompactDataResult GetCompactData(GetDataViewArgs args)
        {
            CompactDataResult result = null;

            StringBuilder sqlCommandText = new StringBuilder();

            try
            {
                result = new CompactDataResult();

                sqlCommandText.Append(BuildSqlCommandText(args));

                result.Data = BuildCompactData(sqlCommandText.ToString());
                result.Paging = args.Paging;
                result.SqlCommandText = sqlCommandText.ToString();

                if (result.Data.Rows.Count == 0 || result.Paging == null || result.Paging.ItemsPerPage <= 0 || result.Paging.CurrentPage <= 0)
                {
                    result.TotalItems = result.Data.Rows.Count;
                    result.SqlCommandText = sqlCommandText.ToString();
                }
                else
                {
                    sqlCommandText = new StringBuilder(BuildSqlCountCommandText(args));

                    result.SqlCommandText = sqlCommandText.ToString();
                    result.TotalItems = (int)ExecuteScalar(sqlCommandText.ToString());
                }
            }
            catch (Exception ex)
            {
                ex.Data["sqlCommandText"] = sqlCommandText;
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Runs args.Name as a stored procedure with args.Parameters, one CompactData per result
        /// set. OutArgs returns the same args object, whose output parameter values
        /// BuildCompactDataList wrote back after execution.
        /// </summary>
        public ProcedureResult ExecuteProcedure(ExecuteProcedureArgs args)
        {
            ProcedureResult result = null;

            try
            {
                result = new ProcedureResult();
                result.Data = BuildCompactDataList(args.Name, args.Parameters);
                result.OutArgs = args;
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Same flow as GetDataView, with rows filled into a System.Data.DataTable through a data
        /// adapter.
        /// </summary>
        public DataTableResult GetDataTable(GetDataViewArgs args)
        {
            DataTableResult result = null;

            StringBuilder sqlCommandText = new StringBuilder();

            try
            {
                result = new DataTableResult();

                sqlCommandText.Append(BuildSqlCommandText(args));

                result.Data = BuildDataTable(sqlCommandText.ToString());
                result.Paging = args.Paging;
                result.SqlCommandText = sqlCommandText.ToString();

                if (result.Data.Rows.Count == 0 || result.Paging == null || result.Paging.ItemsPerPage <= 0 || result.Paging.CurrentPage <= 0)
                {
                    result.TotalItems = result.Data.Rows.Count;
                    result.SqlCommandText = sqlCommandText.ToString();
                }
                else
                {
                    sqlCommandText = new StringBuilder(BuildSqlCountCommandText(args));

                    result.SqlCommandText = sqlCommandText.ToString();
                    result.TotalItems = (int)ExecuteScalar(sqlCommandText.ToString());
                }
            }
            catch (Exception ex)
            {
                ex.Data["sqlCommandText"] = sqlCommandText;
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Builds a single-column aggregate query and returns its first cell, with DBNull turned
        /// into null by ExecuteScalar.
        /// </summary>
        public object GetDataScalar(GetDataScalarArgs args)
        {
            string sqlCommandText = BuildSqlCommandText(args);

            return ExecuteScalar(sqlCommandText);
        }

        /// <summary>
        /// Runs the UPDATE on its own connection; without an explicit transaction the statement
        /// commits on its own.
        /// </summary>
        public void UpdateDataTable(UpdateDataTableArgs args)
        {
            string sqlCommandText = BuildSqlCommandText(args);

            ExecuteNonQuery(sqlCommandText);
        }

        /// <summary>
        /// Runs the UPDATE inside the caller's transaction and leaves its connection open.
        /// </summary>
        protected void UpdateDataTable(UpdateDataTableArgs args, IDbTransaction transaction)
        {
            string sqlCommandText = BuildSqlCommandText(args);

            ExecuteNonQuery(sqlCommandText, transaction);
        }

        protected void UpdateDataTable(UpdateDataTableArgs args, IDbCommand command)
        {
            string sqlCommandText = BuildSqlCommandText(args);

            ExecuteNonQuery(sqlCommandText, command);
        }

        /// <summary>
        /// Fills a DataTable from arbitrary SELECT text on a fresh connection.
        /// </summary>
        public DataTable GetDataTable(string sqlCommandText)
        {
            return BuildDataTable(sqlCommandText);
        }

        protected DataTable GetDataTable(string sqlCommandText, IDbTransaction transaction)
        {
            return BuildDataTable(sqlCommandText, transaction);
        }

        protected DataTable GetDataTable(string sqlCommandText, IDbCommand command)
        {
            return BuildDataTable(sqlCommandText, command);
        }

        #endregion

        #region Protected Methods

        /// <summary>
        /// A one-part name gets the instance schema and brackets, with ']' doubled: "Orders" gives
        /// [dbo].[Orders] and "a]b" gives [dbo].[a]]b]. A dotted name such as "sales.Orders" must
        /// pass SqlIdentifier and is then used exactly as given, with no schema added.
        /// </summary>
        private string NormalizeViewName(string viewName)
        {
            string name;

            string[] splits = viewName.Split(new char[] { '.' });

            if (splits.Length == 1)
                name = BuildDatabaseEntityFullName(splits[0].Replace("]", "]]"));
            else
                name = SqlIdentifier(viewName);

            return name;
        }

        #endregion

									
        #region Public Database Methods


		/// <summary>
		/// Builds the SELECT for a view. At least one sort is required in every case, because the
		/// paged form puts the sorts inside ROW_NUMBER() OVER(...). Unpaged output is SELECT, FROM,
		/// WHERE, GROUP BY with HAVING, then ORDER BY. Paged output numbers rows in a CTE and keeps
		/// one page. An empty select list yields an empty string.
		/// </summary>
		public string BuildSqlCommandText(GetDataViewArgs args)
		{
            if (args.Sorts == null || args.Sorts.Count <= 0)
                throw new Exception("GetDataViewArgs.Sorts require at least one sort column.");

			StringBuilder sqlCommandText = new StringBuilder();
			
			string viewSelectSqlClause = "";
			string viewGroupBySqlClause = "";
			
			BuildSqlSelectClause(args.Columns, out viewSelectSqlClause, out viewGroupBySqlClause);
			
			if(viewSelectSqlClause != "")
			{
				string viewSortsSqlClause = BuildSqlSortsClause(args.Sorts);
			
				string viewWhereSqlClause = BuildSqlWhereClause(args.FilterGroups);
				string viewHavingSqlClause = BuildSqlHavingClause(args.GroupingFilterGroups);

                // Paging counts as off when it is null or either number is zero or negative.
                if(args.Paging == null || args.Paging.ItemsPerPage <= 0 || args.Paging.CurrentPage <= 0)
                {
                    sqlCommandText.AppendFormat("SELECT {0} ", viewSelectSqlClause);
					sqlCommandText.AppendFormat("FROM {0} ", NormalizeViewName(args.ViewName));
					sqlCommandText.AppendFormat("{0} ", viewWhereSqlClause);
					

					if(viewGroupBySqlClause != "")
					{
						sqlCommandText.AppendFormat("GROUP BY {0} ", viewGroupBySqlClause.TrimEnd(new char[] {','}));
						sqlCommandText.AppendFormat("{0} ", viewHavingSqlClause);
                    
                    }

					sqlCommandText.Append(viewSortsSqlClause);
                }
                else
                {
					
					// Pages are 1-based and BETWEEN is inclusive: page 3 with 20 per page gives
					// rows 41 to 60.
					int firstNumber = ((args.Paging.CurrentPage - 1) * args.Paging.ItemsPerPage) + 1;
					int endNumber = firstNumber + args.Paging.ItemsPerPage - 1;
					
					// The row number is exposed as IndexId, and SELECT * FROM Temp returns it as
					// an extra first column in every paged result.
					sqlCommandText.AppendFormat("WITH Temp AS (SELECT ROW_NUMBER() OVER({0}) AS 'IndexId' , {1} ", viewSortsSqlClause, viewSelectSqlClause);
					sqlCommandText.AppendFormat("FROM {0} ", NormalizeViewName(args.ViewName));
					sqlCommandText.AppendFormat("{0} ", viewWhereSqlClause);

					if(viewGroupBySqlClause.ToString() != "")
					{
						sqlCommandText.AppendFormat("GROUP BY {0} ", viewGroupBySqlClause);
						sqlCommandText.AppendFormat("{0} ", viewHavingSqlClause);
						
                    }
					
					sqlCommandText.Append(") ");
					
					
					sqlCommandText.Append("SELECT * FROM Temp ");
					sqlCommandText.AppendFormat("WHERE IndexId BETWEEN {0} AND {1}; ", firstNumber.ToString(), endNumber.ToString());
					
                }
            }

			return sqlCommandText.ToString();
		}

        /// <summary>
        /// Builds a query for one column, usually an aggregate, with WHERE and, if the column is
        /// ungrouped, a GROUP BY on it. No ORDER BY is added. An empty select list yields an empty
        /// string.
        /// </summary>
        public string BuildSqlCommandText(GetDataScalarArgs args)
        {
			string sqlCommandText = "";

			string sqlSelectClause = "";
			string sqlGroupByClause = "";
			
			List<DbColumn> columns = new List<DbColumn>();
			columns.Add(args.Column);
			
			// A one-item list lets the multi-column select builder handle the grouping mode and
			// alias.
			BuildSqlSelectClause(columns, out sqlSelectClause, out sqlGroupByClause);

			if(sqlSelectClause != "")
			{
				string sqlWhereClause = BuildSqlWhereClause(args.FilterGroups);

                sqlCommandText = "SELECT " + sqlSelectClause + " \r\n";
				sqlCommandText = sqlCommandText + "FROM " + NormalizeViewName(args.ViewName) + " \r\n";
				sqlCommandText = sqlCommandText + sqlWhereClause + " \r\n";
				
				if(sqlGroupByClause != "")
					sqlCommandText = sqlCommandText + "GROUP BY " + sqlGroupByClause + " \r\n";
			}
			
			return sqlCommandText;
        }

        /// <summary>
        /// Builds UPDATE table SET ... WHERE ... from name/value pairs. Null args, null or empty
        /// columns and null or empty filter groups are rejected, so a request with no filter group
        /// never reaches the database.
        /// </summary>
        public string BuildSqlCommandText(UpdateDataTableArgs args)
        {
            string sqlCommandText = "";
			
			if(args == null)
				throw new Exception("GalviNor.Core.DataAccess.BaseDataAccess Exception. BuildUpdateSqlCommandText(UpdateDataTableArgs args). UpdateDataTableArgs is null.");
				
			if(args.Columns == null)
				throw new Exception("GalviNor.Core.DataAccess.BaseDataAccess Exception. BuildUpdateSqlCommandText(UpdateDataTableArgs args). UpdateDataTableArgs.Columns is null.");

			if(args.Columns.Count == 0)
				throw new Exception("GalviNor.Core.DataAccess.BaseDataAccess Exception. BuildUpdateSqlCommandText(UpdateDataTableArgs args). UpdateDataTableArgs.Columns do not have items.");
							
			if(args.FilterGroups == null)
				throw new Exception("GalviNor.Core.DataAccess.BaseDataAccess Exception. BuildUpdateSqlCommandText(UpdateDataTableArgs args). UpdateDataTableArgs.FilterGroups is null.");

			if(args.FilterGroups.Count == 0)
				throw new Exception("GalviNor.Core.DataAccess.BaseDataAccess Exception. BuildUpdateSqlCommandText(UpdateDataTableArgs args). UpdateDataTableArgs.FilterGroups do not have items.");
			
			
			// The table name goes through NormalizeViewName, so a one-part name gets the instance
			// schema.
			sqlCommandText = sqlCommandText + "UPDATE " + NormalizeViewName(args.TableName) + " ";
			
			//###### SET

			sqlCommandText = sqlCommandText + "SET ";

			// Each column name must pass SqlIdentifier and each value becomes a literal; columns
			// Status = 2 and Note = "x" give SET Status = 2, Note = 'x' .
			foreach(DataTableUpdateColumn column in args.Columns)
			{
				// The comma is left off the column that is the list's last element, so no trailing
				// comma has to be trimmed.
				if(column != args.Columns[args.Columns.Count - 1])
					sqlCommandText = sqlCommandText + SqlIdentifier(column.Name) + " = " + ValueToSqlCommandText(column.Value) + ", ";
				else
					sqlCommandText = sqlCommandText + SqlIdentifier(column.Name) + " = " + ValueToSqlCommandText(column.Value) + " ";
			}

			sqlCommandText = sqlCommandText + BuildSqlWhereClause(args.FilterGroups) + ";";
			
            return sqlCommandText;
        }

        #endregion

		#region Protected Database Methods
        

        /// <summary>
        /// Brackets the trimmed schema and name as [schema].[name]; neither part is escaped here,
        /// so callers must double ']' in the name themselves.
        /// </summary>
        protected string BuildDatabaseEntityFullName(string name)
        {
            return "[" + schema.Trim() + "].[" + name.Trim() + "]";
        }

        /// <summary>
        /// Same CTE as the paged query, including the ROW_NUMBER column, but with no row range and
        /// COUNT(*) as the outer select, so it counts every row the paged query could return.
        /// </summary>
        private string BuildSqlCountCommandText(GetDataViewArgs args)
        {
            string viewSelectSqlClause = "";
            string viewGroupBySqlClause = "";

            BuildSqlSelectClause(args.Columns, out viewSelectSqlClause, out viewGroupBySqlClause);

            string viewSortsSqlClause = BuildSqlSortsClause(args.Sorts);
            string viewWhereSqlClause = BuildSqlWhereClause(args.FilterGroups);
            string viewHavingSqlClause = BuildSqlHavingClause(args.GroupingFilterGroups);

            StringBuilder sqlCommandText = new StringBuilder();

            sqlCommandText.AppendFormat("WITH Temp AS (SELECT ROW_NUMBER() OVER({0}) AS 'IndexId' , {1} ", viewSortsSqlClause, viewSelectSqlClause);
            sqlCommandText.AppendFormat("FROM {0} ", NormalizeViewName(args.ViewName));
            sqlCommandText.AppendFormat("{0} ", viewWhereSqlClause);

            if (viewGroupBySqlClause.ToString() != "")
            {
                sqlCommandText.AppendFormat("GROUP BY {0} ", viewGroupBySqlClause);
                sqlCommandText.AppendFormat("{0} ", viewHavingSqlClause);
            }

            sqlCommandText.Append(") ");
            sqlCommandText.Append("SELECT COUNT(*) FROM Temp ");

            return sqlCommandText.ToString();
        }

        /// <summary>
        /// Builds SELECT * ... WHERE key = value for every key column, in the order GetPrimaryKeys
        /// returns them. An instance is created only so the keys can be located; their values come
        /// from Id, e.g. "3:7" gives WHERE [OrderId] = 3 AND [LineNo] = 7.
        /// </summary>
        private string BuildSqlSelectEntityByIdClause<EntityType>(object Id)
        {
            Type entityType = typeof(EntityType);
            EntityType entity = Activator.CreateInstance<EntityType>();


            DatabaseTableAttribute databaseTableAttribute = MetadataManager.GetAttribute<DatabaseTableAttribute>(entityType);
            if (Id == null)
                throw new Exception("You cannot get an entity by using a NULL Id parameter. " + entityType.FullName);

            if (databaseTableAttribute == null)
                throw new Exception("You must define DatabaseTable attribute. " + entityType.FullName);

            string databaseNameSchema = "";

            if(string.IsNullOrEmpty(databaseTableAttribute.Schema))
                databaseNameSchema = schema.Trim();
            else
                databaseNameSchema = databaseTableAttribute.Schema.Trim();

            string sqlCommandText = " SELECT * FROM [" +
                                       databaseNameSchema + "].[" +
                                       databaseTableAttribute.Name + "] WHERE ";

            string sqlWhereKeysClause = "";

            List<DatabaseColumnPropertyValue> primaryKeys = GetPrimaryKeys(entity, Id);

            if (primaryKeys != null)
            {

                if (primaryKeys.Count > 0)
                {

                    int i = 0;

                    foreach (DatabaseColumnPropertyValue databaseColumnPropertyValue in primaryKeys)
                    {
                        sqlWhereKeysClause = sqlWhereKeysClause + "[" + databaseColumnPropertyValue.ColumnName +
                                        "] = " + ValueToSqlCommandText(databaseColumnPropertyValue.Value);

                        if (i < primaryKeys.Count - 1)
                            sqlWhereKeysClause = sqlWhereKeysClause + " AND ";

                        i++;
                    }

                }
                else
                {
                    throw new Exception("There is not primary key defined. " + entityType.FullName);
                }
            }

            sqlCommandText = sqlCommandText + sqlWhereKeysClause;

            return sqlCommandText;
        }
        
        /// <summary>
        /// Renders one column expression for its grouping mode: Sum on Amount gives SUM(Amount),
        /// Count_Distinct gives COUNT(DISTINCT Amount), and None, Group and unknown modes give the
        /// bare name. Filters reuse this, so a filter on an aggregate column compares the
        /// aggregate.
        /// </summary>
        private string BuildSqlSelectColumnClause(IDbColumn column)
        {
            string sqlSelectColumnClause = "";
			
			// The return value is ignored: the call exists to throw ArgumentException before an
			// invalid name is concatenated into the expression.
			SqlIdentifier(column.Name);

			switch(column.GroupingMode)
			{
				case ViewColumnGroupingMode.None:
					sqlSelectColumnClause = column.Name;
					break;
				case ViewColumnGroupingMode.Sum:
					sqlSelectColumnClause = "SUM(" + column.Name + ")";
					break;
				case ViewColumnGroupingMode.Min:
					sqlSelectColumnClause = "MIN(" + column.Name + ")";
					break;
				case ViewColumnGroupingMode.Max:
					sqlSelectColumnClause = "MAX(" + column.Name + ")";
					break;
				case ViewColumnGroupingMode.Count:
					sqlSelectColumnClause = "COUNT(" + column.Name + ")";
					break;
				case ViewColumnGroupingMode.Count_Big:
					sqlSelectColumnClause = "COUNT_BIG(" + column.Name + ")";
					break;
				case ViewColumnGroupingMode.Group:
					sqlSelectColumnClause = column.Name;
					break;
				
				case ViewColumnGroupingMode.Min_Distinct:
					sqlSelectColumnClause = "MIN(DISTINCT " + column.Name + ")";
					break;
				case ViewColumnGroupingMode.Max_Distinct:
					sqlSelectColumnClause = "MAX(DISTINCT " + column.Name + ")";
					break;
				case ViewColumnGroupingMode.Count_Distinct:
					sqlSelectColumnClause = "COUNT(DISTINCT " + column.Name + ")";
					break;
				case ViewColumnGroupingMode.Count_Big_Distinct:
					sqlSelectColumnClause = "COUNT_BIG(DISTINCT " + column.Name + ")";
					break;
					
				default:
					sqlSelectColumnClause = column.Name;
					break;
			}
		
            return sqlSelectColumnClause;
        }

		/// <summary>
		/// Returns "*" and no GROUP BY when no columns are given. Otherwise selected columns are
		/// joined with commas, aliases are added with AS, and every selected column with grouping
		/// mode None goes into the GROUP BY list. Example: Region (None) and Amount (Sum, alias
		/// Total) give "Region,SUM(Amount) AS Total" and "Region".
		/// </summary>
		private void BuildSqlSelectClause(List<DbColumn> columns, out string sqlSelectClause, out string sqlGrouByClause)
        {
			sqlSelectClause = "";
			sqlGrouByClause = "";

			if(columns == null || columns.Count == 0)
			{
				sqlSelectClause = "*";
				sqlGrouByClause = "";
			}
			else
			{
				foreach(DbColumn column in columns)
				{
					// Columns not marked IncludeInSelectClause appear in neither list.
					if(column.IncludeInSelectClause)
					{
						// Only mode None is listed in GROUP BY; Group columns are selected under
						// their bare name without being listed. If every selected column is None,
						// all of them are grouped.
						if(column.GroupingMode == ViewColumnGroupingMode.None)
							sqlGrouByClause = sqlGrouByClause + column.Name + ",";
						
						sqlSelectClause = sqlSelectClause + BuildSqlSelectColumnClause(column);
						
						// Aliases must pass SqlIdentifier too, so "Total Amount" without brackets
						// is rejected.
						if(!string.IsNullOrEmpty(column.Alias))
							sqlSelectClause = sqlSelectClause  + " AS " + SqlIdentifier(column.Alias);
						
						sqlSelectClause = sqlSelectClause + ",";
					}
				}
			}
            // Both lists were built with trailing commas; an all-excluded column list ends here as
            // an empty select clause.
            sqlSelectClause = sqlSelectClause.TrimEnd(new char[] {','});
			sqlGrouByClause = sqlGrouByClause.TrimEnd(new char[] {','});
        }

        /// <summary>
        /// Renders one filter as a SQL condition. String and DateTime values are quoted with quotes
        /// doubled; other types go through NumericSqlText, which leaves numbers bare and quotes
        /// anything else. Single-value conditions need at least one ConditionValues entry and
        /// Between needs two. An unknown condition type yields an empty string.
        /// </summary>
        private string BuildSqlFilterColumnClause(DbColumnFilter columnFilter)
        {
            string sqlFilterColumnClause = "";
			
			switch(columnFilter.ConditionType)
			{
                case ConditionTypes.Equal:
                    sqlFilterColumnClause = sqlFilterColumnClause + BuildSqlSelectColumnClause(columnFilter);
                    // Equality and inequality quote both strings and dates; the ordering
                    // comparisons below quote only dates.
                    if (columnFilter.DataType == BasicDataTypes.String || columnFilter.DataType == BasicDataTypes.DateTime)
                        sqlFilterColumnClause = sqlFilterColumnClause + " = '" + EscapeSqlText(columnFilter.ConditionValues[0]) + "'";
                    else
                        sqlFilterColumnClause = sqlFilterColumnClause + " = " + NumericSqlText(columnFilter.ConditionValues[0]);

					break;
                case ConditionTypes.NotEqual:
                    sqlFilterColumnClause = sqlFilterColumnClause + BuildSqlSelectColumnClause(columnFilter);
                    if (columnFilter.DataType == BasicDataTypes.String || columnFilter.DataType == BasicDataTypes.DateTime)
                        sqlFilterColumnClause = sqlFilterColumnClause + " <> '" + EscapeSqlText(columnFilter.ConditionValues[0]) + "'";
                    else
                        sqlFilterColumnClause = sqlFilterColumnClause + " <> " + NumericSqlText(columnFilter.ConditionValues[0]);


                    break;
				case ConditionTypes.Contains:
                    // LIKE needs text: strings are used as they are, dates become month/day/year
                    // text with no leading zeros, and other types are converted to VARCHAR(MAX).
                    // Example: Contains "ab" on Name gives Name LIKE '%ab%'.
                    if (columnFilter.DataType == BasicDataTypes.String)
                        sqlFilterColumnClause = sqlFilterColumnClause + BuildSqlSelectColumnClause(columnFilter);
                    else if (columnFilter.DataType == BasicDataTypes.DateTime)
                        sqlFilterColumnClause = sqlFilterColumnClause + "CONVERT(nvarchar(2), MONTH(" + BuildSqlSelectColumnClause(columnFilter) + ")) + '/' + CONVERT(nvarchar(2), DAY(" + BuildSqlSelectColumnClause(columnFilter) + ")) + '/'  + CONVERT(nvarchar(4), YEAR(" + BuildSqlSelectColumnClause(columnFilter) + "))";
                    else
                        sqlFilterColumnClause = sqlFilterColumnClause + "CONVERT(VARCHAR(MAX)," + BuildSqlSelectColumnClause(columnFilter) + ")";

					sqlFilterColumnClause = sqlFilterColumnClause + " LIKE '%" +  EscapeSqlText(columnFilter.ConditionValues[0]) + "%'";

					break;
				case ConditionTypes.NotContains:
                    if (columnFilter.DataType == BasicDataTypes.String)
                        sqlFilterColumnClause = sqlFilterColumnClause + BuildSqlSelectColumnClause(columnFilter);
                    else if (columnFilter.DataType == BasicDataTypes.DateTime)
                        sqlFilterColumnClause = sqlFilterColumnClause + "CONVERT(nvarchar(2), MONTH(" + BuildSqlSelectColumnClause(columnFilter) + ")) + '/' + CONVERT(nvarchar(2), DAY(" + BuildSqlSelectColumnClause(columnFilter) + ")) + '/'  + CONVERT(nvarchar(4), YEAR(" + BuildSqlSelectColumnClause(columnFilter) + "))";
                    else
                        sqlFilterColumnClause = sqlFilterColumnClause + "CONVERT(VARCHAR(MAX)," + BuildSqlSelectColumnClause(columnFilter) + ")";

					sqlFilterColumnClause = sqlFilterColumnClause + " NOT LIKE '%" +  EscapeSqlText(columnFilter.ConditionValues[0]) + "%'";
					break;
				// Each value is rendered in turn and the trailing comma is trimmed: values 1, 2
				// and 3 give Id IN (1,2,3).
				case ConditionTypes.In:
					sqlFilterColumnClause = sqlFilterColumnClause + BuildSqlSelectColumnClause(columnFilter);
					sqlFilterColumnClause = sqlFilterColumnClause + " IN (";

					if(columnFilter.DataType == BasicDataTypes.String || columnFilter.DataType == BasicDataTypes.DateTime)
					{
						foreach(object item in columnFilter.ConditionValues)
						{
							sqlFilterColumnClause = sqlFilterColumnClause + "'" + EscapeSqlText(item) + "',";
						}
					}
					else
					{
						foreach(object item in columnFilter.ConditionValues)
						{
							sqlFilterColumnClause = sqlFilterColumnClause + NumericSqlText(item) + ",";
						}
					}
					
					sqlFilterColumnClause = sqlFilterColumnClause.TrimEnd(new char[] {','});

					sqlFilterColumnClause = sqlFilterColumnClause + ")";
					break;
				case ConditionTypes.NotIn:
					sqlFilterColumnClause = sqlFilterColumnClause + BuildSqlSelectColumnClause(columnFilter);
					sqlFilterColumnClause = sqlFilterColumnClause + " NOT IN (";
					
					if(columnFilter.DataType == BasicDataTypes.String || columnFilter.DataType == BasicDataTypes.DateTime)
					{
						foreach(object item in columnFilter.ConditionValues)
						{
							sqlFilterColumnClause = sqlFilterColumnClause + "'" + EscapeSqlText(item) + "',";
						}
					}
					else
					{
						foreach(object item in columnFilter.ConditionValues)
						{
							sqlFilterColumnClause = sqlFilterColumnClause + NumericSqlText(item) + ",";
						}
					}
					
					sqlFilterColumnClause = sqlFilterColumnClause.TrimEnd(new char[] {','});

					sqlFilterColumnClause = sqlFilterColumnClause + ")";
					break;
				// Only DateTime bounds are quoted explicitly; string bounds go through
				// NumericSqlText, which quotes them when they do not parse as numbers.
				case ConditionTypes.Between:
					sqlFilterColumnClause = sqlFilterColumnClause + BuildSqlSelectColumnClause(columnFilter);
                    if (columnFilter.DataType == BasicDataTypes.DateTime)
						sqlFilterColumnClause = sqlFilterColumnClause + " BETWEEN '" + EscapeSqlText(columnFilter.ConditionValues[0]) + "' AND '" + EscapeSqlText(columnFilter.ConditionValues[1]) + "'";
					else
						sqlFilterColumnClause = sqlFilterColumnClause + " BETWEEN " + NumericSqlText(columnFilter.ConditionValues[0]) + " AND " + NumericSqlText(columnFilter.ConditionValues[1]);


					break;
				case ConditionTypes.NotBetween:
					sqlFilterColumnClause = sqlFilterColumnClause + BuildSqlSelectColumnClause(columnFilter);

					if(columnFilter.DataType == BasicDataTypes.DateTime)
						sqlFilterColumnClause = sqlFilterColumnClause + " NOT BETWEEN '" + EscapeSqlText(columnFilter.ConditionValues[0]) + "' AND '" + EscapeSqlText(columnFilter.ConditionValues[1]) + "'";
					else
						sqlFilterColumnClause = sqlFilterColumnClause + " NOT BETWEEN " + NumericSqlText(columnFilter.ConditionValues[0]) + " AND " + NumericSqlText(columnFilter.ConditionValues[1]);

					break;
				case ConditionTypes.GreaterThan:
					sqlFilterColumnClause = sqlFilterColumnClause + BuildSqlSelectColumnClause(columnFilter);

                    if (columnFilter.DataType == BasicDataTypes.DateTime)
						sqlFilterColumnClause = sqlFilterColumnClause + " > '" + EscapeSqlText(columnFilter.ConditionValues[0]) + "'";
					else
						sqlFilterColumnClause = sqlFilterColumnClause + " > " + NumericSqlText(columnFilter.ConditionValues[0]);

                    break;
				case ConditionTypes.GreaterThanOrEqualTo:
					sqlFilterColumnClause = sqlFilterColumnClause + BuildSqlSelectColumnClause(columnFilter);

					if(columnFilter.DataType == BasicDataTypes.DateTime)
						sqlFilterColumnClause = sqlFilterColumnClause + " >= '" + EscapeSqlText(columnFilter.ConditionValues[0]) + "'";
					else
						sqlFilterColumnClause = sqlFilterColumnClause + " >= " + NumericSqlText(columnFilter.ConditionValues[0]);

					break;
				case ConditionTypes.LessThan:
					sqlFilterColumnClause = sqlFilterColumnClause + BuildSqlSelectColumnClause(columnFilter);

					if(columnFilter.DataType == BasicDataTypes.DateTime)
						sqlFilterColumnClause = sqlFilterColumnClause + " < '" + EscapeSqlText(columnFilter.ConditionValues[0]) + "'";
					else
						sqlFilterColumnClause = sqlFilterColumnClause + " < " + NumericSqlText(columnFilter.ConditionValues[0]);

					break;
				case ConditionTypes.LessThanOrEqualTo:
					sqlFilterColumnClause = sqlFilterColumnClause + BuildSqlSelectColumnClause(columnFilter);
					
					if(columnFilter.DataType == BasicDataTypes.DateTime)
						sqlFilterColumnClause = sqlFilterColumnClause + " <= '" + EscapeSqlText(columnFilter.ConditionValues[0]) + "'";
					else
						sqlFilterColumnClause = sqlFilterColumnClause + " <= " + NumericSqlText(columnFilter.ConditionValues[0]);


					break;
				case ConditionTypes.IsNull:
					sqlFilterColumnClause = sqlFilterColumnClause + BuildSqlSelectColumnClause(columnFilter);
					sqlFilterColumnClause = sqlFilterColumnClause + " IS NULL";
					break;
				case ConditionTypes.IsNotNull:
					sqlFilterColumnClause = sqlFilterColumnClause + BuildSqlSelectColumnClause(columnFilter);
					sqlFilterColumnClause = sqlFilterColumnClause + " IS NOT NULL";
					break;
				default:
					break;
			}

            // Rows where the column is NULL are let through as well: Qty > 5 becomes (Qty > 5 OR
            // Qty IS NULL).
            if(columnFilter.IncludeNullValues)
                sqlFilterColumnClause = "(" + sqlFilterColumnClause + " OR " + BuildSqlSelectColumnClause(columnFilter) + " IS NULL)";

            return sqlFilterColumnClause;
        }
        
        /// <summary>
        /// WHERE filters apply to the source rows before grouping.
        /// </summary>
        private string BuildSqlWhereClause(List<DbColumnFilterGroup> filterGroups)
        {
            return BuildSqlFiltersClause(filterGroups, "WHERE");
        }
        
        /// <summary>
        /// HAVING filters apply after grouping, so they may compare aggregate expressions.
        /// </summary>
        private string BuildSqlHavingClause(List<DbColumnFilterGroup> filterGroups)
        {
            return BuildSqlFiltersClause(filterGroups, "HAVING");
        }
        
        /// <summary>
        /// Groups with no filters are skipped. The first remaining group opens with the keyword;
        /// each later group is prefixed by its own LogicalOperator. Inside a group, filters after
        /// the first are prefixed by their own LogicalOperator, so the first filter's operator is
        /// never used. A null or all-empty list returns "", which omits the clause entirely.
        /// </summary>
        private string BuildSqlFiltersClause(List<DbColumnFilterGroup> filterGroups, string filterClause)
        {
            string sqlFiltersClause = "";

            if (filterGroups != null)
            {
                foreach (DbColumnFilterGroup filterGroup in filterGroups)
                {
                    if (filterGroup.Filters != null && filterGroup.Filters.Count > 0)
                    {
                        if (sqlFiltersClause == "")
                            sqlFiltersClause = sqlFiltersClause + " " + filterClause + " (";
                        else
                            sqlFiltersClause = sqlFiltersClause + " " + filterGroup.LogicalOperator.ToString() + " (";

                        int i = 0;
                        foreach (DbColumnFilter columnFilter in filterGroup.Filters)
                        {
                            if (i > 0)
                                sqlFiltersClause = sqlFiltersClause + " " + columnFilter.LogicalOperator.ToString() + " ";


                            sqlFiltersClause = sqlFiltersClause + BuildSqlFilterColumnClause(columnFilter);

                            i++;
                        }

                        sqlFiltersClause = sqlFiltersClause + ")";

                    }

                }

            }

            return sqlFiltersClause;
        }
		
        /// <summary>
        /// Builds " ORDER BY a ASC,b DESC" from the sorts whose direction is not None; names must
        /// pass SqlIdentifier. Example: Name Asc, Created None, Id Desc gives " ORDER BY Name
        /// ASC,Id DESC". Returns "" when every sort is None or the list is null.
        /// </summary>
        private string BuildSqlSortsClause(List<DbColumnSort> sorts)
        {
            string sqlSortsclauses = "";
			
			if(sorts != null)
			{
				foreach(DbColumnSort sort in sorts)
				{
					if(sort.SortDirection != SortDirections.None)
					{
						if(sqlSortsclauses == "")
							sqlSortsclauses = sqlSortsclauses + " ORDER BY ";
						
						sqlSortsclauses = sqlSortsclauses + SqlIdentifier(sort.Name);
						
						switch(sort.SortDirection)
						{
							case SortDirections.Asc:
								sqlSortsclauses = sqlSortsclauses + " ASC,";
								break;
							case SortDirections.Desc:
								sqlSortsclauses = sqlSortsclauses + " DESC,";
								break;
							default:
								break;
						}
						
					}
				}
				
				sqlSortsclauses = sqlSortsclauses.TrimEnd(new char[] {','});
                if (sqlSortsclauses != "")
                    sqlSortsclauses = sqlSortsclauses.Trim(",".ToCharArray());
			}
        
            return sqlSortsclauses;
        }

        #endregion

        #region Protected Database Methods

        #region DbCommand

        /// <summary>
        /// A command with empty text on a new, unopened connection; SaveEntity fills in the text
        /// later.
        /// </summary>
        protected IDbCommand CreateCommand()
        {
            return CreateCommand("");
        }

        /// <summary>
        /// Each call creates its own connection, left closed; whoever runs the command opens it and
        /// must release both through CloseCommand.
        /// </summary>
        protected IDbCommand CreateCommand(string sqlCommandText)
        {
            IDbCommand command = databaseProviderFactory.CreateCommand();

            command.Connection = databaseProviderFactory.CreateConnection();
            command.Connection.ConnectionString = this.connectionString;

            command.CommandText = sqlCommandText;

            command.CommandTimeout = this.DefaultTimeout;

            return command;
        }

        /// <summary>
        /// Used with CommandType.StoredProcedure, where the text is the procedure name.
        /// </summary>
        protected IDbCommand CreateCommand(string sqlCommandText, CommandType commandType)
        {
            IDbCommand command = CreateCommand(sqlCommandText);
            command.CommandType = commandType;
            return command;
        }

        protected IDbCommand CreateCommand(string sqlCommandText, CommandType commandType, IDbTransaction transaction)
        {
            IDbCommand command = CreateCommand(sqlCommandText, transaction);
            command.CommandType = commandType;
            return command;
        }

        /// <summary>
        /// Empty command on the transaction's connection, for callers that set the text later.
        /// </summary>
        protected IDbCommand CreateCommand(IDbTransaction transaction)
        {
            return CreateCommand("", transaction);
        }

        /// <summary>
        /// The transaction must not be null: its connection is shared and belongs to the caller, so
        /// commands made here are never closed by CloseCommand in the transactional paths.
        /// </summary>
        protected IDbCommand CreateCommand(string sqlCommandText, IDbTransaction transaction)
        {
            IDbCommand command = databaseProviderFactory.CreateCommand();

            command.Connection = transaction.Connection;
            command.Transaction = transaction;

            command.CommandText = sqlCommandText;

            command.CommandTimeout = this.DefaultTimeout;

            return command;
        }

        #endregion

        #region DbDataAdapter

        /// <summary>
        /// The adapter runs the given command as its select; with an already open connection, Fill
        /// leaves that connection open afterwards.
        /// </summary>
        protected IDbDataAdapter CreateDataAdapter(IDbCommand command)
        {
            IDbDataAdapter dataAdapter = databaseProviderFactory.CreateDataAdapter();
            dataAdapter.SelectCommand = command;
            return dataAdapter;
        }

        #endregion

        #region Close Methods

        /// <summary>
        /// Closes and disposes the command's connection first, then the command.
        /// </summary>
        protected void CloseCommand(IDbCommand command)
        {
            if (command != null)
            {
                CloseConnection(command.Connection);
                command.Dispose();
                command = null;
            }
        }

        /// <summary>
        /// Closes the reader before the connection that feeds it.
        /// </summary>
        protected void CloseCommand(IDbCommand command, IDataReader reader)
        {
            CloseReader(reader);
            CloseCommand(command);
        }

        /// <summary>
        /// Close only if open; Dispose runs in every case for a non-null connection.
        /// </summary>
        protected void CloseConnection(IDbConnection connection)
        {
            if (connection != null)
            {
                if (connection.State == ConnectionState.Open)
                    connection.Close();

                connection.Dispose();
                connection = null;
            }
        }

        /// <summary>
        /// A reader still open is closed before Dispose.
        /// </summary>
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

        #endregion

        #region Execute Methods

        /// <summary>
        /// Runs one statement on its own connection and returns the affected-row count; the
        /// connection is closed in finally, even on failure.
        /// </summary>
        protected int ExecuteNonQuery(string sqlCommandText)
        {
            int affectedRows = 0;

            IDbCommand command = CreateCommand(sqlCommandText);

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                affectedRows = command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CloseCommand(command);
            }

            return affectedRows;
        }

        /// <summary>
        /// Runs inside the caller's transaction and leaves its connection open; the finally block
        /// is empty on purpose of ownership.
        /// </summary>
        protected int ExecuteNonQuery(string sqlCommandText, IDbTransaction transaction)
        {
            int affectedRows = 0;

            IDbCommand command = CreateCommand(sqlCommandText, transaction);

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                affectedRows = command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
            }

            return affectedRows;
        }

        /// <summary>
        /// Uses the caller's command, replacing its text; the command and its connection are not
        /// closed.
        /// </summary>
        protected int ExecuteNonQuery(string sqlCommandText, IDbCommand command)
        {
            int affectedRows = 0;

            command.CommandText = sqlCommandText;

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                affectedRows = command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
            }

            return affectedRows;
        }

        /// <summary>
        /// Returns the first column of the first row, with DBNull mapped to null; with SqlClient no
        /// rows also gives null. Uses and closes its own connection.
        /// </summary>
        protected object ExecuteScalar(string sqlCommandText)
        {
            IDbCommand command = CreateCommand(sqlCommandText);
            object outputValue = null;

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                outputValue = command.ExecuteScalar();

                if (outputValue == System.DBNull.Value)
                    outputValue = null;

            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CloseCommand(command);
            }

            return outputValue;
        }

        /// <summary>
        /// Transactional scalar: same DBNull mapping, and the connection is left open.
        /// </summary>
        protected object ExecuteScalar(string sqlCommandText, IDbTransaction transaction)
        {
            IDbCommand command = CreateCommand(sqlCommandText, transaction);
            object outputValue = null;

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                outputValue = command.ExecuteScalar();

                if (outputValue == System.DBNull.Value)
                    outputValue = null;

            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
            }

            return outputValue;
        }

        /// <summary>
        /// Scalar on a caller command, whose text is replaced and which is left open.
        /// </summary>
        protected object ExecuteScalar(string sqlCommandText, IDbCommand command)
        {
            command.CommandText = sqlCommandText;
            object outputValue = null;

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                outputValue = command.ExecuteScalar();

                if (outputValue == System.DBNull.Value)
                    outputValue = null;

            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
            }

            return outputValue;
        }

        #endregion

        #region Build OruData & DataTable

        #region BuildDataTable

        /// <summary>
        /// Fills a DataSet and returns its first table; the text must produce at least one result
        /// set, and any later result sets are discarded.
        /// </summary>
        protected DataTable BuildDataTable(string sqlCommandText)
        {
            IDbCommand command = CreateCommand(sqlCommandText);
            IDbDataAdapter dataAdapter = CreateDataAdapter(command);
            DataSet dataSet = new DataSet();
            DataTable dataTable = new DataTable();

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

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
                CloseCommand(command);
            }

            return dataTable;
        }

        /// <summary>
        /// Same fill inside the caller's transaction; the connection stays open for the caller.
        /// </summary>
        protected DataTable BuildDataTable(string sqlCommandText, IDbTransaction transaction)
        {
            IDbCommand command = CreateCommand(sqlCommandText, transaction);
            IDbDataAdapter dataAdapter = CreateDataAdapter(command);
            DataSet dataSet = new DataSet();
            DataTable dataTable = new DataTable();

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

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
        /// Same fill using the caller's command, whose text is replaced.
        /// </summary>
        protected DataTable BuildDataTable(string sqlCommandText, IDbCommand command)
        {
            command.CommandText = sqlCommandText;
            IDbDataAdapter dataAdapter = CreateDataAdapter(command);
            DataSet dataSet = new DataSet();
            DataTable dataTable = new DataTable();

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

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

        #endregion

        #region BuildDataCollection

        /// <summary>
        /// Reads the reader's current result set to its end. Each row becomes a dictionary keyed by
        /// column name, and column descriptors are taken from the first row only, so a result set
        /// with no rows yields no columns. Two columns with the same name share one dictionary
        /// entry, with the later value winning, while Columns lists both. DBNull is stored as it
        /// is.
        /// </summary>
        protected DataCollection BuildDataCollection(IDataReader reader)
        {
            DataCollection dataCollection = new DataCollection();

            bool getColumns = true;

            while (reader.Read())
            {
                Dictionary<string, object> cells = new Dictionary<string, object>();

                dataCollection.Rows.Add(cells);

                for (int i = 0; i < reader.FieldCount; i++)
                {
                    string columnName = reader.GetName(i);

                    if (getColumns)
                    {
                        DataViewColumn column = new DataViewColumn();
                        column.Name = columnName;
                        dataCollection.Columns.Add(column);
                    }

                    cells[columnName] = reader[i];

                    // Guids are stored as their string form; all other values keep the reader's
                    // type.
                    if (cells[columnName] != null && cells[columnName] is Guid)
                        cells[columnName] = cells[columnName].ToString();

                }

                getColumns = false;
            }

            return dataCollection;
        }

        /// <summary>
        /// Runs SELECT text on its own connection and shapes the first result set; reader and
        /// connection close in finally.
        /// </summary>
        protected DataCollection BuildDataCollection(string sqlCommandText)
        {
            DataCollection dataCollection = new DataCollection();

            IDbCommand command = CreateCommand(sqlCommandText);

            IDataReader reader = null;

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                reader = command.ExecuteReader();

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
        /// One DataCollection per result set, advancing with NextResult; the list always has at
        /// least one entry, empty when the first result set has no rows.
        /// </summary>
        protected List<DataCollection> BuildDataCollectionList(IDataReader reader)
        {
            List<DataCollection> dataCollectionList = new List<DataCollection>();

            bool done = true;

            while (done)
            {
                dataCollectionList.Add(BuildDataCollection(reader));
                done = reader.NextResult();
            }

            return dataCollectionList;
        }

        /// <summary>
        /// Runs a stored procedure, sqlCommandText being its name. Each parameter gets an "@"
        /// prefix and a translated direction, and all result sets are collected. Output,
        /// input-output and return values are copied back into the caller's parameters afterwards,
        /// e.g. with [in A, out B], parameters[1].Value ends up holding B's returned value.
        /// </summary>
        protected List<DataCollection> BuildDataCollectionList(string sqlCommandText, List<Parameter> parameters)
        {
            List<DataCollection> dataCollectionList = new List<DataCollection>();

            IDbCommand command = CreateCommand(sqlCommandText, CommandType.StoredProcedure);
            IDataReader reader = null;

            bool outParametersFlag = false;

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                if (parameters != null && parameters.Count > 0)
                {
                    foreach (IParameter parameter in parameters)
                    {
                        IDbDataParameter dataParameter = command.CreateParameter();
                        dataParameter.ParameterName = "@" + parameter.Name;
                        dataParameter.Value = parameter.Value;
                        dataParameter.Direction = RuntimeObject.EnumTranslate<GalviNor.Core.Runtime.ParameterDirection, System.Data.ParameterDirection>(parameter.Direction);

                        if (dataParameter.Direction != System.Data.ParameterDirection.Input)
                            outParametersFlag = true;

                        command.Parameters.Add(dataParameter);
                    }
                }

                reader = command.ExecuteReader();

                dataCollectionList = BuildDataCollectionList(reader);

                // Output parameter values are filled only once the reader is closed, so it is
                // closed before they are read.
                reader.Close();

                if (command.Parameters != null && command.Parameters.Count > 0 && outParametersFlag)
                {
                    int i = 0;
                    // Copy-back matches by position: command.Parameters was filled in the same
                    // order as the list, so index i points to the same parameter.
                    foreach (object concreteParameter in command.Parameters)
                    {
                        IDbDataParameter concreteDataParameter = (IDbDataParameter)concreteParameter;

                        if (concreteDataParameter.Direction != System.Data.ParameterDirection.Input)
                            parameters[i].Value = concreteDataParameter.Value;

                        i++;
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

            return dataCollectionList;
        }

        /// <summary>
        /// Runs SELECT text on its own connection and shapes the first result set as CompactData.
        /// </summary>
        protected CompactData BuildCompactData(string sqlCommandText)
        {
            CompactData compactData = new CompactData();

            IDbCommand command = CreateCommand(sqlCommandText);

            IDataReader reader = null;

            try
            {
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
        /// Rows become positional lists in column order and column names are listed once, from the
        /// first row. Rows and Columns are created only when a first row arrives, so a result set
        /// with no rows leaves both null, unlike DataCollection and DataView. Guids become strings.
        /// </summary>
        protected CompactData BuildCompactData(IDataReader reader)
        {
            CompactData compactData = new CompactData();

            bool getColumns = true;

            while (reader.Read())
            {
                if (compactData.Rows == null)
                    compactData.Rows = new List<List<object>>();

                List<object> rowCells = new List<object>();

                for (int i = 0; i < reader.FieldCount; i++)
                {
                    string columnName = reader.GetName(i);

                    if (getColumns)
                    {
                        if (compactData.Columns == null)
                            compactData.Columns = new List<string>();

                        compactData.Columns.Add(columnName);
                    }

                    object columnValue = reader[i];

                    if (columnValue != null && columnValue is Guid)
                        columnValue = columnValue.ToString();

                    rowCells.Add(columnValue);
                }

                compactData.Rows.Add(rowCells);

                getColumns = false;
            }

            return compactData;
        }

        /// <summary>
        /// One CompactData per result set, advancing with NextResult; always at least one entry.
        /// </summary>
        protected List<CompactData> BuildCompactDataList(IDataReader reader)
        {
            List<CompactData> compactDataList = new List<CompactData>();

            bool done = true;

            while (done)
            {
                compactDataList.Add(BuildCompactData(reader));
                done = reader.NextResult();
            }

            return compactDataList;
        }

        /// <summary>
        /// Same procedure flow as BuildDataCollectionList, shaping each result set as CompactData;
        /// output values are copied back into the caller's parameters by position.
        /// </summary>
        protected List<CompactData> BuildCompactDataList(string sqlCommandText, List<Parameter> parameters)
        {
            List<CompactData> compactDataList = new List<CompactData>();

            IDbCommand command = CreateCommand(sqlCommandText, CommandType.StoredProcedure);
            IDataReader reader = null;

            bool outParametersFlag = false;

            try
            {
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();

                if (parameters != null && parameters.Count > 0)
                {
                    foreach (IParameter parameter in parameters)
                    {
                        IDbDataParameter dataParameter = command.CreateParameter();
                        dataParameter.ParameterName = "@" + parameter.Name;
                        dataParameter.Value = parameter.Value;
                        dataParameter.Direction = RuntimeObject.EnumTranslate<GalviNor.Core.Runtime.ParameterDirection, System.Data.ParameterDirection>(parameter.Direction);

                        if (dataParameter.Direction != System.Data.ParameterDirection.Input)
                            outParametersFlag = true;

                        command.Parameters.Add(dataParameter);
                    }
                }

                reader = command.ExecuteReader();

                compactDataList = BuildCompactDataList(reader);

                // The reader is closed before the output parameter values are read, since they are
                // only filled once it closes.
                reader.Close();

                if (command.Parameters != null && command.Parameters.Count > 0 && outParametersFlag)
                {
                    int i = 0;
                    foreach (object concreteParameter in command.Parameters)
                    {
                        IDbDataParameter concreteDataParameter = (IDbDataParameter)concreteParameter;

                        if (concreteDataParameter.Direction != System.Data.ParameterDirection.Input)
                            parameters[i].Value = concreteDataParameter.Value;

                        i++;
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

            return compactDataList;
        }


        /// <summary>
        /// Rows become DataViewRow objects with cells keyed by column name; columns come from the
        /// first row, so an empty result set has none. Guids become strings.
        /// </summary>
        protected DataView BuildDataView(IDataReader reader)
        {
            DataView dataView = new DataView();

            bool getColumns = true;

            while (reader.Read())
            {
                DataViewRow row = new DataViewRow();
                dataView.Rows.Add(row);

                for (int i = 0; i < reader.FieldCount; i++)
                {
                    string columnName = reader.GetName(i);

                    if (getColumns)
                    {
                        DataViewColumn column = new DataViewColumn();
                        column.Name = columnName;
                        dataView.Columns.Add(column);
                    }

                    row.Cells[columnName] = reader[i];

                    if (row.Cells[columnName] != null && row.Cells[columnName] is Guid)
                        row.Cells[columnName] = row.Cells[columnName].ToString();

                }

                getColumns = false;
            }

            return dataView;
        }

        /// <summary>
        /// Runs SELECT text on its own connection and shapes it as a DataView; reader and
        /// connection close in finally.
        /// </summary>
        protected DataView BuildDataView(string sqlCommandText)
        {
            DataView dataView = new DataView();

            IDbCommand command = CreateCommand(sqlCommandText);

            IDataReader reader = null;

            try
            {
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
        /// Transactional variant: only the reader is closed and the connection stays open.
        /// </summary>
        protected DataView BuildDataView(string sqlCommandText, IDbTransaction transaction)
        {
            DataView dataView = new DataView();

            IDbCommand command = CreateCommand(sqlCommandText, transaction);

            IDataReader reader = null;

            try
            {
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
        /// Caller-command variant: the command's text is replaced and only the reader is closed.
        /// </summary>
        protected DataView BuildDataView(string sqlCommandText, IDbCommand command)
        {
            DataView dataView = new DataView();

            command.CommandText = (sqlCommandText);

            IDataReader reader = null;

            try
            {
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

        #endregion

        #endregion

        #region Convert functions

        /// <summary>
        /// Renders a value as a T-SQL literal for concatenation. Null and DBNull give NULL; a Guid
        /// is quoted; DateTime with zero ticks gives NULL, any other DateTime is quoted as
        /// yyyy-MM-dd HH:mm:ss, dropping fractions of a second; strings and chars are trimmed and
        /// quotes doubled, so " O'Hara " gives 'O''Hara'; bools give 1 or 0; enums give their
        /// underlying number; anything else uses invariant ToString, so 3.5m gives 3.5.
        /// </summary>
        protected string ValueToSqlCommandText(object value)
        {
            string returnValue = null;

            if(value == null || value == System.DBNull.Value)
            {
                returnValue = "NULL";
            }
            else if (value is Guid)
            {
                returnValue = "'" + value.ToString() + "'";
            }
            else
            {
                if (value is DateTime)
                {
                    if (value == null || (DateTime)value == new System.DateTime(0))
                        returnValue = "NULL";
                    else
                        returnValue = "'" + ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss") + "'";
                }
                else if (value is string || value is char)
                {
                    returnValue = "'" + value.ToString().Trim().Replace("'", "''") + "'";
                }
                else if (value is System.Boolean)
                {
                    if ((bool)value)
                        returnValue = "1";
                    else
                        returnValue = "0";
                }
                else
                {
                    Type type = value.GetType();

                    // An enum is written as its underlying integer, e.g. the member with value 2
                    // gives 2, not its name.
                    if (type.IsEnum)
                        returnValue = System.Convert.ChangeType(value, Enum.GetUnderlyingType(type)).ToString();
                    else
                        returnValue = System.Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
                }

            }

            return returnValue;
        }

        /// <summary>
        /// Only doubles single quotes; the caller supplies the surrounding quotes. Null gives "",
        /// which becomes '' once quoted.
        /// </summary>
        private string EscapeSqlText(object value)
        {
            if (value == null)
                return "";

            return value.ToString().Replace("'", "''");
        }

        /// <summary>
        /// Values whose invariant text parses as a double under NumberStyles.Float are emitted
        /// bare: 12.5 stays 12.5 and 1e3 stays 1e3. Anything else is quoted and escaped, so abc
        /// becomes 'abc'.
        /// </summary>
        private string NumericSqlText(object value)
        {
            string text = System.Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
            double number;

            if (double.TryParse(text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out number))
                return text;

            return "'" + EscapeSqlText(value) + "'";
        }

        /// <summary>
        /// Accepts one or more dot-separated parts, each either a word character followed by word
        /// characters, @, # or $, or a bracketed name containing no ']'. "dbo.Orders" and "[Order
        /// Details].Qty" pass; "Order Details" without brackets and null fail with
        /// ArgumentException. The check trims, but the name is returned untrimmed.
        /// </summary>
        private string SqlIdentifier(string name)
        {
            if (name == null || !System.Text.RegularExpressions.Regex.IsMatch(name.Trim(), @"^(\w[\w@#$]*|\[[^\]]+\])(\.(\w[\w@#$]*|\[[^\]]+\]))*\z"))
                throw new ArgumentException("GalviNor.Core.DataAccess.BaseDataAccess Exception. '" + name + "' is not a column, view or table name.");

            return name;
        }
        #endregion

        #endregion

        #region Private Methods
        
        /// <summary>
        /// The entity must be non-null, because its runtime type decides which attributes are read.
        /// </summary>
        private List<DatabaseColumnPropertyValue> GetPrimaryKeys(object entity, object Id)
        {
            Type entityRuntimeType = entity.GetType();

            return GetPrimaryKeys(entityRuntimeType, entity, Id);
        }

        /// <summary>
        /// Returns one entry per key column with its column name, property name and value. With no
        /// key columns listed on the table attribute, every DatabasePrimaryKey property is used in
        /// GetProperties order. With one listed column, the property whose key attribute names it
        /// is used, or else the first key property. With several, each listed column is matched by
        /// name and must have such a property.
        /// </summary>
        private List<DatabaseColumnPropertyValue> GetPrimaryKeys(Type entityRuntimeType, object entity, object Id)
        {
            List<DatabaseColumnPropertyValue> primaryKeys = new List<DatabaseColumnPropertyValue>();

            DatabaseTableAttribute databaseTableAttribute = MetadataManager.GetAttribute<DatabaseTableAttribute>(entityRuntimeType);

            if (databaseTableAttribute == null)
                throw new Exception("You must define DatabaseTable attribute. " + entityRuntimeType.FullName);

            PropertyInfo[] properties = entityRuntimeType.GetProperties();

            var primaryKeyColumns = databaseTableAttribute.PrimaryKeyColumns();

            object primaryKeyValue = null;

            int i = 0;


            if (primaryKeyColumns == null || primaryKeyColumns.Count == 0)
            {
                i = 0;
                foreach (PropertyInfo property in properties)
                {
                    DatabasePrimaryKeyAttribute databasePrimaryKeyAttribute =
                                    MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(property);

                    if (databasePrimaryKeyAttribute != null)
                    {
                        // A non-blank Id wins over the entity: it is split on ':' and part i is
                        // cast to the property type, so Id "3:7" gives 3 to the first key and 7 to
                        // the second. Id must hold at least as many parts as there are keys.
                        if (Id != null
                            && Id.ToString().Trim() != "")
                        {
                            primaryKeyValue = Convert.Cast(Id.ToString().Split(new char[] { ':' })[i], property.PropertyType);
                        }
                        else if (entity != null)
                        {
                            primaryKeyValue = Convert.Cast(property.GetValue(entity, null), property.PropertyType);
                        }
                        else
                        {
                            // With neither Id nor entity the value is null; SaveEntity relies on
                            // this to find the key property of a null reference.
                            primaryKeyValue = null;
                        }

                        primaryKeys.Add(new DatabaseColumnPropertyValue()
                        {
                            ColumnName = databasePrimaryKeyAttribute.ColumnName,
                            PropertyName = property.Name,
                            Value = primaryKeyValue
                        });

                        i++;

                    }
                }
            }
            else if (primaryKeyColumns.Count == 1)
            {
                i = 0;

                PropertyInfo concretePrimaryKey = null;
                // Matches the key property whose attribute names the table's single key column.
                concretePrimaryKey = properties.Where(item => MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(item) != null && MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(item).ColumnName == primaryKeyColumns[0]).FirstOrDefault();
                
                if(concretePrimaryKey == null)
                {
                    // Falls back to the first property with any DatabasePrimaryKey attribute when
                    // no attribute names that column.
                    concretePrimaryKey = properties.Where(item => MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(item) != null).FirstOrDefault();
                }

                if (Id != null
                    && Id.ToString().Trim() != "")
                {
                    primaryKeyValue = Convert.Cast(Id.ToString().Split(new char[] { ':' })[i], concretePrimaryKey.PropertyType);
                }
                else if (entity != null)
                {
                    primaryKeyValue = Convert.Cast(concretePrimaryKey.GetValue(entity, null), concretePrimaryKey.PropertyType);
                }
                else
                {
                    primaryKeyValue = null;
                }

                primaryKeys.Add(new DatabaseColumnPropertyValue()
                {
                    ColumnName = primaryKeyColumns[0],
                    PropertyName = concretePrimaryKey.Name,
                    Value = primaryKeyValue
                });

            }
            else if (primaryKeyColumns.Count > 1)
            {
                i = 0;
                foreach (string pk in primaryKeyColumns)
                {
                    PropertyInfo concretePrimaryKey = null;
                    // Each listed column must match a property's key attribute by name; the Id
                    // parts are taken in the order the table attribute lists the columns.
                    concretePrimaryKey = properties.Where(item => MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(item) != null && MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(item).ColumnName == pk).FirstOrDefault();

                    if (Id != null
                        && Id.ToString().Trim() != "")
                    {
                        primaryKeyValue = Convert.Cast(Id.ToString().Split(new char[] { ':' })[i], concretePrimaryKey.PropertyType);
                    }
                    else if (entity != null)
                    {
                        primaryKeyValue = Convert.Cast(concretePrimaryKey.GetValue(entity, null), concretePrimaryKey.PropertyType);
                    }
                    else
                    {
                        primaryKeyValue = null;
                    }

                    primaryKeys.Add(new DatabaseColumnPropertyValue()
                    {
                        ColumnName = pk,
                        PropertyName = concretePrimaryKey.Name,
                        Value = primaryKeyValue
                    });

                    i++;

                }
            }

            return primaryKeys;
        }

        #endregion
    }
}

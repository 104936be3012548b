// The other half of BaseDataAccess: SaveEntity(entity, transaction), taken from the older
// BaseDataAccess (042_GalviNorCore), which stays out of the build.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using GalviNor.Core.Data;

namespace GalviNor.Core.DataAccess
{
    public partial class BaseDataAccess
    {
        /// <summary>
        /// Writes one entity to the table named by its DatabaseTable attribute and returns the
        /// saved object. The key values decide the statement. A single key with no value, or a
        /// single integer key of -1, leads to an INSERT; composite keys cannot be inserted.
        /// Anything else leads to an UPDATE matched on every key column. Afterwards each
        /// List&lt;T&gt; property marked as a foreign-key binding is saved, child by child, through
        /// this same method in the same transaction.
        /// </summary>
        public EntityType SaveEntity<EntityType>(EntityType entity, IDbTransaction transaction)
        {
            // From here on the method works on the object CloneObject returns for the caller's
            // entity and a fresh EntityType. The generated key and the rebuilt child lists land on
            // that object, so callers must use the return value to see them.
            entity = (EntityType)MetadataManager.CloneObject(entity, Activator.CreateInstance<EntityType>());

            Type entityType = typeof(EntityType);

            DatabaseTableAttribute databaseTableAttribute =
                MetadataManager.GetAttribute<DatabaseTableAttribute>(entityType);

            if (entity == null) throw new Exception("Null entity cannot be saved. " + entityType.FullName);
            // Both checks run before any command is created, so a type without DatabaseTable fails
            // without touching the connection.
            if (databaseTableAttribute == null) throw new Exception("DatabaseTable attribute must be defined. " + entityType.FullName);

            string databaseNameSchema = "";

            // The attribute's Schema wins when set; otherwise the schema field is used. Both are
            // trimmed, so a schema of " sales " becomes [sales] in the generated SQL.
            if (string.IsNullOrEmpty(databaseTableAttribute.Schema))
                databaseNameSchema = schema.Trim();
            else
                databaseNameSchema = databaseTableAttribute.Schema.Trim();

            IDbCommand command = null;


            // True only when this call began the transaction itself. In that case it also commits
            // or rolls back and closes the command; with a caller's transaction all three are left
            // to the caller.
            bool autoCommit = false;

            int i = 0;
            try
            {

                // Without a transaction, a new command is opened and a transaction begun on its
                // connection. The row and all child rows then commit together or not at all.
                if (transaction == null)
                {
                    command = CreateCommand();
                    if (command.Connection.State == ConnectionState.Closed) command.Connection.Open();
                    command.Transaction = command.Connection.BeginTransaction();
                    autoCommit = true;
                }
                else
                {
                    command = CreateCommand(transaction);
                    if (command.Connection.State == ConnectionState.Closed) command.Connection.Open();
                    autoCommit = false;
                }

                // Key values are joined with ':' to tell new rows from existing ones. A null part
                // adds nothing, but the separators are still added. A single null key leaves
                // primaryKeyValue null, so the entity is inserted; two null keys give ":", so it
                // goes the update way.
                List<DatabaseColumnPropertyValue> primaryKeys = GetPrimaryKeys(entity, null);

                object primaryKeyValue = null;

                i = 0;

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

                // An entity whose type yields no key columns is rejected here, before any SQL
                // runs.
                if (primaryKeys == null || primaryKeys.Count == 0)
                    throw new Exception("Primary key must be defined. " + entityType.FullName);

                PropertyInfo[] properties = entityType.GetProperties();

                // Starts as the first key's property. The generated-key branch of the insert may
                // point it at the property that received the new key, and that property is the one
                // written back after the INSERT.
                PropertyInfo primaryKeyPropertyInfo = entityType.GetProperty(primaryKeys[0].PropertyName);

                // A single key of type Int16, Int32 or Int64 holding -1 counts as unsaved. For
                // example, Id = -1 first gives "-1", which is reset to null here, so the entity is
                // inserted. The test compares the type's full name, so only these three
                // non-nullable types qualify.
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

                if (primaryKeyValue == null)
                {

                    // Inserting needs exactly one key column, since only primaryKeys[0] is
                    // generated or read back and written onto the entity.
                    if (primaryKeys.Count != 1)
                        throw new Exception("Primary key with more than one column cannot be inserted using this data access. " + entityType.FullName);

                    /* INSERT Entity */

                    string columnNamesClause = "";
                    string columnValuesClause = "";

                    foreach (PropertyInfo property in properties)
                    {
                        if (property.CanRead)
                        {
                            DatabaseColumnAttribute databaseColumnAttribute =
                                MetadataManager.GetAttribute<DatabaseColumnAttribute>(property);
                            
                            // Each readable, non-computed DatabaseColumn property adds a column;
                            // computed columns are never written.
                            if (databaseColumnAttribute != null && !databaseColumnAttribute.ComputedValue)
                            {
                                if (!databaseColumnAttribute.GetObjectBinding)
                                {
                                    columnNamesClause = columnNamesClause + "[" + databaseColumnAttribute.ColumnName + "],";

                                    columnValuesClause = columnValuesClause + ValueToSqlCommandText(property.GetValue(entity, null)) + ",";
                                }
                                else if (databaseColumnAttribute.GetObjectBinding)
                                {
                                    // An object-bound column stores the referenced entity's key,
                                    // not the object. Its single key property is read from the
                                    // referenced entity, or NULL is written when the property is
                                    // null.
                                    columnNamesClause = columnNamesClause + "[" + databaseColumnAttribute.ColumnName + "],";

                                    object foreinEntity = property.GetValue(entity, null);
                                    Type foreinEntityType = property.PropertyType;

                                    List<DatabaseColumnPropertyValue> foreinEntityPrimaryKeys = null;

                                    // With no referenced object, the keys are looked up from its
                                    // declared type, so the single-key rule is still enforced
                                    // before NULL is written.
                                    if(foreinEntity != null)
                                        foreinEntityPrimaryKeys = GetPrimaryKeys(foreinEntity, null);
                                    else
                                        foreinEntityPrimaryKeys = GetPrimaryKeys(foreinEntityType, foreinEntity, null);

                                    if (foreinEntityPrimaryKeys == null || foreinEntityPrimaryKeys.Count == 0)
                                        throw new Exception("Primary key must be defined. " + foreinEntityType.FullName);

                                    if (foreinEntityPrimaryKeys.Count != 1)
                                        throw new Exception("Primary key with more than one column cannot be inserted using this data access. " + foreinEntityType.FullName);

                                    PropertyInfo foreinEntityPrimaryKeyProperty = foreinEntityType.GetProperty(foreinEntityPrimaryKeys[0].PropertyName);

                                    if (foreinEntity != null)
                                        columnValuesClause = columnValuesClause + ValueToSqlCommandText(foreinEntityPrimaryKeyProperty.GetValue(foreinEntity, null)) + ",";
                                    else
                                        columnValuesClause += "NULL,";

                                }

                            }
                            else
                            {
                                // Reached for a property without a usable DatabaseColumn
                                // attribute. When it carries DatabasePrimaryKey and the table is
                                // not marked PrimaryKeyAuto, the key is generated here and added
                                // to the column list.
                                DatabasePrimaryKeyAttribute databasePrimaryKeyAttribute = MetadataManager.GetAttribute<DatabasePrimaryKeyAttribute>(property);

                                if (databasePrimaryKeyAttribute != null && !databaseTableAttribute.PrimaryKeyAuto)
                                {
                                    // A nullable key such as int? is judged by its underlying
                                    // type, so it also gets the next number rather than NEWID().
                                    Type nullableType = Nullable.GetUnderlyingType(property.PropertyType);

                                    Type primaryKeyType = null;

                                    if(nullableType == null)
                                        primaryKeyType = property.PropertyType;
                                    else
                                        primaryKeyType = nullableType;

                                    if (primaryKeyType.FullName == "System.Int16"
                                        || primaryKeyType.FullName == "System.Int32"
                                        || primaryKeyType.FullName == "System.Int64")
                                    {
                                        // Integer keys take the current maximum plus one: a
                                        // largest Id of 41 gives 42, and an empty table gives
                                        // ISNULL(NULL, 0) + 1 = 1. UPDLOCK and HOLDLOCK keep the
                                        // range locked inside the open transaction, so another
                                        // transaction reading the maximum waits until this one
                                        // ends.
                                        command.CommandText = "SELECT (ISNULL(Max(" + primaryKeys[0].ColumnName + "), 0) + 1) " +
                                                              " FROM [" + databaseNameSchema + "].[" + databaseTableAttribute.Name + "] WITH (UPDLOCK, HOLDLOCK) ";
                                    }
                                    else
                                        command.CommandText = "SELECT NewId(); ";

                                    // The scalar (the next number, or NEWID() for other key types)
                                    // is converted to the property's own type with Convert.Cast
                                    // and becomes the key in the INSERT. Pointing
                                    // primaryKeyPropertyInfo at this property makes the write-back
                                    // after the INSERT use it.
                                    primaryKeyValue = Convert.Cast(command.ExecuteScalar(), property.PropertyType);

                                    columnNamesClause = columnNamesClause + "[" + primaryKeys[0].ColumnName + "],";

                                    columnValuesClause = columnValuesClause + ValueToSqlCommandText(primaryKeyValue) + ",";

                                    primaryKeyPropertyInfo = property;
                                }
                            }
                        }
                    }

                    // Every appended column and value ends with a comma, so only the last one is
                    // removed.
                    columnNamesClause = columnNamesClause.TrimEnd(new char[] { ',' });
                    columnValuesClause = columnValuesClause.TrimEnd(new char[] { ',' });

                    command.CommandText =
                                    "INSERT INTO  [" + databaseNameSchema + "].[" + databaseTableAttribute.Name + "] (" +
                                                        columnNamesClause +
                                                        ") VALUES (" +
                                                        columnValuesClause + ") ";


                    // For PrimaryKeyAuto tables the key comes from the database. SCOPE_IDENTITY()
                    // in the same batch returns the identity value this INSERT created, converted
                    // to the key property's type.
                    if (databaseTableAttribute.PrimaryKeyAuto)
                    {
                        command.CommandText = command.CommandText + "; SELECT SCOPE_IDENTITY();";
                        primaryKeyValue = Convert.Cast(command.ExecuteScalar(), primaryKeyPropertyInfo.PropertyType);
                    }
                    else
                        command.ExecuteNonQuery();

                    // The key, however it was obtained, is set on the working entity; the child
                    // loop below also uses primaryKeyValue as the foreign key.
                    primaryKeyPropertyInfo.SetValue(entity, primaryKeyValue, null);

                }
                else
                {

                    // Updates an existing row. SET lists every readable, non-computed
                    // DatabaseColumn property, with object-bound ones written as their referenced
                    // key or NULL; WHERE matches all key columns joined by AND.
                    command.CommandText =
                                    "UPDATE  [" + databaseNameSchema + "].[" + databaseTableAttribute.Name + "] ";

                    //###### SET

                    string setClause = "";

                    // Properties without a DatabaseColumn attribute, such as a key declared only
                    // with DatabasePrimaryKey, never appear in SET.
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

                    if (primaryKeys != null)
                    {
                        if (primaryKeys.Count > 0)
                        {

                            i = 0;

                            // For keys A and B the clause reads WHERE [A] = a AND [B] = b, each
                            // value formatted by ValueToSqlCommandText; the separator goes only
                            // between keys.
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

                    command.CommandText = command.CommandText + " SET " + setClause + whereClause;

                    command.ExecuteNonQuery();

                }

                // Runs after both INSERT and UPDATE. Each List<T> property whose
                // DatabaseForeignKey has SetObjectBinding is saved element by element, and the
                // property is replaced by a new list holding what each child save returned.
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

                            // The child's foreign-key property is the one whose DatabaseColumn
                            // name equals the attribute's ColumnName.
                            var fkPkProperty = fkEntityProperties.Where(item => GalviNor.Core.Data.MetadataManager.GetAttribute<DatabaseColumnAttribute>(item) != null && GalviNor.Core.Data.MetadataManager.GetAttribute<DatabaseColumnAttribute>(item).ColumnName == fkAttribute.ColumnName).FirstOrDefault();

                            IList entityCollection = (IList)Activator.CreateInstance(typeof(List<>).MakeGenericType(underlyingTypes));

                            foreach(object fkEntity in (IList)fkEntityCollection)
                            {
                                // After an insert, the parent key here is the typed generated key.
                                // After an update it is the joined key text, such as "5", which is
                                // passed to Convert.Cast with the child property's type.
                                object primaryKeyValue2 = Convert.Cast(primaryKeyValue, fkPkProperty.PropertyType);

                                fkPkProperty.SetValue(fkEntity, primaryKeyValue2, null);

                                MethodInfo methodInfo = null;
                               
                                ParameterInfo[] parameters;
                               
                                Type[] types = { typeof(EntityType), typeof(IDbTransaction) };

                                // SaveEntity<T> is found by reflection for the child's element
                                // type, so a child's own child lists are saved the same way,
                                // recursively.
                                MetadataManager.FindMethod(GetType(), "SaveEntity", underlyingTypes, types, out methodInfo, out parameters);

                                // command.Transaction is either this call's own transaction or the
                                // caller's, so every child joins the parent's transaction and
                                // commits or rolls back with it.
                                object[] concreteMethodParameters = { fkEntity, command.Transaction };

                                object output = methodInfo.Invoke(this, concreteMethodParameters);

                                entityCollection.Add(output);
                            }

                            property.SetValue(entity, entityCollection, null);

                        }
                    }
                }

                // Committed only when this call began the transaction; with a caller's transaction
                // nothing is committed here.
                if ((command.Transaction != null) && autoCommit)
                    command.Transaction.Commit();

            }
            catch (Exception ex)
            {
                // On any failure an own transaction is rolled back, undoing the parent and any
                // children already saved, and the exception is thrown on. A caller's transaction
                // is left to the caller.
                if ((command.Transaction != null) && autoCommit)
                    command.Transaction.Rollback();

                throw ex;
            }
            finally
            {
                // Runs on success and failure alike. With a caller's transaction the command is
                // not closed here, so the connection stays usable for the rest of that
                // transaction.
                if (autoCommit)
                    CloseCommand(command);
            }

            return entity;

        }
    }
}

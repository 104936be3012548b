using System;
using System.Linq;
using System.Reflection;
using GalviNor.Core.Data;

namespace GalviNor.Core.Data
{
    /// <summary>
    /// This class provide same utility methods in order to gather arbitrary info
    /// from an entity's metadata
    /// </summary>
    public static class MetadataManager
    {
        /// <summary>
        /// Gets a declared attribute by the attribute's provider object
        /// </summary>
        /// <typeparam name="AttributeType"></typeparam>
        /// <param name="attributeProvider"></param>
        /// <returns></returns>
        public static AttributeType GetAttribute<AttributeType>(ICustomAttributeProvider attributeProvider)
        {
            // check out the attributes
            object[] attributes = attributeProvider.GetCustomAttributes(typeof(AttributeType), false);
            
            // classes can define once it
            AttributeType attribute = attributes == null || attributes.Length == 0 ?
                default(AttributeType) :
                (AttributeType)attributes[0];

            // Releases the array reference; the returned attribute does not depend on it.
            attributes = null;

            // Default of AttributeType, null for a reference type, when the provider does not
            // declare it; inherited attributes are not searched.
            return attribute;
        }

        /// <summary>
        /// Gets an object primary key value by checking out the property that contains the attribute
        /// </summary>
        /// <param name="entity"></param>
        /// <returns></returns>
        public static object GetDatabasePrimaryKeyPropertyValue(object entity)
        {
            // A null entity throws NullReferenceException here.
            Type entityType = entity.GetType();
            object retValue = null;

            // checks out the entity's property that define the primary key attribute
            foreach (PropertyInfo property in entityType.GetProperties())
            {
                object[] attributes = property.GetCustomAttributes(typeof(DatabasePrimaryKeyAttribute), false);
                if (attributes != null && attributes.Length > 0)
                {
                    // get the first attribute only
                    DatabasePrimaryKeyAttribute primaryKeyDefined = (DatabasePrimaryKeyAttribute)attributes[0];
                    // Without a break, when several properties carry the attribute the last one
                    // enumerated wins; null when none do.
                    retValue = property.GetValue(entity, null);
                }
            }

            return retValue;
        }

        /// <summary>
        /// This method tries to retrieve the primary key column gathering information from the provided attributes
        /// </summary>
        /// <param name="primaryKey"></param>
        /// <param name="table"></param>
        /// <returns></returns>
        public static string GetPrimaryKeyColumnName(DatabasePrimaryKeyAttribute primaryKey, DatabaseTableAttribute table)
        {
            // Table attribute columns take priority; the property attribute's ColumnName is used
            // only with zero table columns or to pick one of several.
            string primaryKeyColumn = null;

            // begin by checking out the table definition, gives priority to it!
            if (table.PrimaryKeyColumnsCount() == 0)
            {
                // no primary key defined by using the DatabaseTable attribute, lets use
                // this data then
                if (string.IsNullOrEmpty(primaryKey.ColumnName))
                    throw new Exception("You must define primary key column by using DatabaseTable or DatabasePrimaryKey attribute.");

                primaryKeyColumn = primaryKey.ColumnName;
            }
            else
            {
                // Example: table lists one column, that name is returned even if
                // primaryKey.ColumnName differs.
                if (table.PrimaryKeyColumnsCount() == 1)
                {
                    if (string.IsNullOrEmpty(table.PrimaryKeyColumns()[0]))
                        throw new Exception("DatabaseTable.PrimaryKey property does not accept null or empty values.");

                    primaryKeyColumn = table.PrimaryKeyColumns()[0];
                }
                else
                {
                    if (table.PrimaryKeyColumnsCount() > 1)
                    {
                        // Composite key: the table lists several columns, so the property
                        // attribute must name which one this is.
                        if (string.IsNullOrEmpty(primaryKey.ColumnName))
                            throw new Exception("For multiple column primary key entity you must define column name by using DatabasePrimaryKey attribute.");

                        primaryKeyColumn = primaryKey.ColumnName;
                    }
                }
            }

            // A null table or primaryKey throws NullReferenceException before this point.
            return primaryKeyColumn;
        }

        /// <summary>
        /// Clone a source object into target object
        /// </summary>
        /// <param name="source"></param>
        /// <param name="target"></param>
        /// <returns></returns>
        public static object CloneObject(object source, object target)
        {
            Type sourceType = source.GetType();
            Type targetType = target.GetType();

            foreach (PropertyInfo sourceProperty in sourceType.GetProperties())
            {
                // Each property is copied on its own; a failed get, type mismatch or setter error
                // skips that property and the rest still copy.
                try
                {
                    // Matched by name only; an ambiguous name throws AmbiguousMatchException,
                    // which the catch swallows.
                    PropertyInfo targetProperty = targetType.GetProperty(sourceProperty.Name);
                    if (targetProperty != null && targetProperty.CanWrite)
                    {
                        // use the source value to set the target object
                        targetProperty.SetValue(target, sourceProperty.GetValue(source, null), null);
                    }
                }
                catch { }
            }
            
            // Returns the same target instance, so calls can be chained.
            return target;
        }
        
        /// <summary>
        /// Finds a method based on the method name and parameter types
        /// </summary>
        /// <param name="type">The dao type.</param>
        /// <param name="methodName">The method name.</param>
        /// <param name="typeArguments">The type arguments.</param>
        /// <param name="parameterTypes">The parameter types. null if you only have one method without parameters</param>
        /// <param name="methodInfo">The return method info</param>
        /// <param name="parameters">The return parameters info</param>
        public static void FindMethod(Type type, string methodName, Type[] typeArguments, Type[] parameterTypes, out MethodInfo methodInfo, out ParameterInfo[] parameters)
        {
            methodInfo = null;
            parameters = null;

            // Null parameterTypes means the name must identify one public instance method; it is
            // made generic without checking its parameters.
            if(null == parameterTypes)
            {
                // Throws AmbiguousMatchException for overloads and NullReferenceException if the
                // name is absent.
                methodInfo = type.GetMethod(methodName, BindingFlags.Instance | BindingFlags.Public);
                methodInfo = methodInfo.MakeGenericMethod(typeArguments);
                parameters = methodInfo.GetParameters();
            }
            else
            {
                MethodInfo[] methodArray = type.GetMethods(BindingFlags.Instance | BindingFlags.Public);
                foreach (MethodInfo metInf in methodArray)
                {
                    if (metInf.Name == methodName)
                    {
                        // Every method with that name is made generic first, so a same-named
                        // non-generic or different-arity overload throws ArgumentException here.
                        MethodInfo mtInf = metInf.MakeGenericMethod(typeArguments);
                        parameters = mtInf.GetParameters();
                        // Types are compared after substituting typeArguments, so parameterTypes
                        // must hold closed types, e.g. List<Customer> rather than List<T>.
                        if(parameters.Length == parameterTypes.Length)
                        {
                            bool matches = true;
                            for(int ictr = 0; ictr < parameters.Length; ictr ++)
                            {
                                // Exact equality; a base type or interface does not match.
                                if(parameters[ictr].ParameterType != parameterTypes[ictr])
                                {
                                    matches = false;
                                    break;
                                }
                            }
                            if (matches)
                            {
                                methodInfo = mtInf;
                                // The first match in GetMethods order is kept.
                                break;
                            }
                        }
                    }
                }

                // If no match, parameters still holds the last inspected overload's parameters,
                // but the throw means callers never see it.
                if(null == methodInfo)
                {
                    throw new InvalidOperationException("Method not found");
                }
            }
        }
    }
}

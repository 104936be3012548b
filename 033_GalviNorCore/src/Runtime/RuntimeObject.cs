using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace GalviNor.Core.Runtime
{
    /// <summary>
    /// Creates an object from its type name ("Type, Assembly"), or wraps an existing one, and
    /// calls it by reflection.
    /// </summary>
    public class RuntimeObject
    {
        object m_Object;

        #region Constructors

        public RuntimeObject(object objectInstance)
        {
            m_Object = objectInstance;
        }

        public RuntimeObject(string typeName)
            : this(typeName, (object[])null)
        {
        }

        /// <summary>
        /// Positional constructor arguments, matched by the default binder.
        /// </summary>
        public RuntimeObject(string typeName, object[] arguments)
        {
            System.Type type = GetType(typeName);
            m_Object = Activator.CreateInstance(type, arguments);
        }

        /// <summary>
        /// Constructor arguments matched by parameter name; each value is cast to the parameter
        /// type with Convert.Cast when it is not already of that type.
        /// </summary>
        public RuntimeObject(string typeName, Dictionary<string, object> namedArguments)
        {
            System.Type type = GetType(typeName);

            if (namedArguments == null || namedArguments.Count == 0)
            {
                m_Object = Activator.CreateInstance(type);
                return;
            }

            foreach (ConstructorInfo constructor in type.GetConstructors().OrderBy(c => c.GetParameters().Length))
            {
                ParameterInfo[] parameters = constructor.GetParameters();
                // Every named argument must fit a parameter; a parameter left out must be optional.
                if (!namedArguments.Keys.All(name => parameters.Any(p => p.Name == name)) || !parameters.All(p => namedArguments.ContainsKey(p.Name) || p.IsOptional))
                    continue;

                object[] arguments = parameters.Select(p => namedArguments.ContainsKey(p.Name) ? CastArgument(namedArguments[p.Name], p.ParameterType) : p.DefaultValue).ToArray();
                m_Object = constructor.Invoke(arguments);
                return;
            }

            throw new Exception("GalviNor.Core.Runtime.RuntimeObject Exception. Type '" + typeName + "' has no constructor with parameters named " + string.Join(", ", namedArguments.Keys) + ".");
        }

        /// <summary>
        /// A class description: named parameters when it has any, else the parameterless
        /// constructor.
        /// </summary>
        public RuntimeObject(IClass classDefinition)
            : this(classDefinition.Type, classDefinition.NamedParameters)
        {
        }

        #endregion

        #region Properties

        public object Object { get { return m_Object; } }

        #endregion

        #region Public functions

        public object GetPropertyValue(string propertyName)
        {
            PropertyInfo property = m_Object.GetType().GetProperty(propertyName);
            return property == null ? null : property.GetValue(m_Object, null);
        }

        public object InvokeMethod(string methodName, object[] arguments)
        {
            return m_Object.GetType().InvokeMember(methodName, BindingFlags.InvokeMethod | BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static, null, m_Object, arguments);
        }

        /// <summary>
        /// Calls a generic method with the given type arguments.
        /// </summary>
        public object InvokeMethod(string methodName, System.Type[] genericArguments, object[] arguments)
        {
            if (genericArguments == null || genericArguments.Length == 0)
                return InvokeMethod(methodName, arguments);

            int count = arguments == null ? 0 : arguments.Length;
            MethodInfo method = m_Object.GetType().GetMethods()
                .Where(m => m.Name == methodName && m.IsGenericMethodDefinition
                    && m.GetGenericArguments().Length == genericArguments.Length
                    && m.GetParameters().Length == count)
                .FirstOrDefault();

            if (method == null)
                throw new MissingMethodException(m_Object.GetType().FullName, methodName);

            return method.MakeGenericMethod(genericArguments).Invoke(m_Object, arguments);
        }

        #endregion

        #region Public statics functions

        /// <summary>
        /// "Namespace.Type, Assembly" of the value's type, which Type.GetType resolves; null for
        /// null.
        /// </summary>
        public static string GetTypeFullName(object value)
        {
            if (value == null)
                return null;

            System.Type type = value.GetType();
            return type.FullName + ", " + type.Assembly.GetName().Name;
        }

        /// <summary>
        /// Maps a value of one enum onto the member of the same name in another enum.
        /// </summary>
        public static TargetType EnumTranslate<SourceType, TargetType>(SourceType value)
        {
            return (TargetType)Enum.Parse(typeof(TargetType), value.ToString());
        }

        /// <summary>
        /// Creates a TargetType and copies into it every public property of baseObject that it
        /// can write under the same name.
        /// </summary>
        public static TargetType BuildObjectFromBase<TargetType>(object baseObject)
        {
            TargetType target = Activator.CreateInstance<TargetType>();

            foreach (PropertyInfo baseProperty in baseObject.GetType().GetProperties())
            {
                PropertyInfo targetProperty = typeof(TargetType).GetProperty(baseProperty.Name);
                if (targetProperty == null || !targetProperty.CanWrite || baseProperty.GetIndexParameters().Length > 0
                    || !targetProperty.PropertyType.IsAssignableFrom(baseProperty.PropertyType))
                    continue;

                targetProperty.SetValue(target, baseProperty.GetValue(baseObject, null), null);
            }

            return target;
        }

        #endregion

        #region Private functions

        private static System.Type GetType(string typeName)
        {
            return System.Type.GetType(typeName, true);
        }

        private static object CastArgument(object value, System.Type parameterType)
        {
            if (value == null || parameterType.IsInstanceOfType(value))
                return value;

            return Convert.Cast(value, parameterType);
        }

        #endregion
    }
}

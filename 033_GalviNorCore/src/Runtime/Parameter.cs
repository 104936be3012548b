/*
 * Describes one parameter as a name, a type name string, an untyped value, flags for serialized
 * and encrypted values, and a direction. Static helpers build parameters from reflection
 * ParameterInfo or Type objects, resolve their type names back to Type, extract their values, and
 * serialize or deserialize values through an ISerializer. The serialize and deserialize helpers
 * change the given Parameter in place and flip SerializedValue. The list helpers apply the
 * single-item helpers in order, and each returns null for a null list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

using GalviNor.Core.Data;

namespace GalviNor.Core.Runtime
{
    public class Parameter : IParameter, IDataValue, INameable
    {

        #region Private members

        string m_Name;
        string m_Type;
        object m_Value;
        bool m_SerializedValue;
        bool m_EncryptedValue;
        ParameterDirection m_Direction;

        #endregion

        #region Constructors

        /// <summary>
        /// Direction defaults to Input; EncryptedValue keeps the bool default of false.
        /// </summary>
        public Parameter()
        {

            this.Name = null;
            this.Type = null;
            this.Value = null;
            this.SerializedValue = false;
            this.Direction = ParameterDirection.Input;

        }

        /// <summary>
        /// Copies every field; Value is assigned as is, so a reference-type value is shared by both
        /// instances. A null argument throws NullReferenceException.
        /// </summary>
        public Parameter(Parameter parameter)
        {

            this.Name = parameter.Name;
            this.Type = parameter.Type;
            this.Value = parameter.Value;
            this.SerializedValue = parameter.SerializedValue;
            this.EncryptedValue = parameter.EncryptedValue;
            this.Direction = parameter.Direction;

        }

        #endregion

        #region Properties

        public string Name { get { return m_Name; } set { m_Name = value; } }

        public string Type { get { return m_Type; } set { m_Type = value; } }

        public object Value { get { return m_Value; } set { m_Value = value; } }

        public bool SerializedValue { get { return m_SerializedValue; } set { m_SerializedValue = value; } }

        public bool EncryptedValue { get { return m_EncryptedValue; } set { m_EncryptedValue = value; } }

        public ParameterDirection Direction { get { return m_Direction; } set { m_Direction = value; } }

        #endregion

        #region Overrided functions

        /// <summary>
        /// EncryptedValue and Direction are not printed; for example, Name "x", Type
        /// "System.Int32", Value 5 gives "{ Name: x,Type: System.Int32,Value: 5,Serialized: False
        /// }".
        /// </summary>
        public override string ToString()
        {
            string print = "{ ";
            print += "Name: " + Name + ",";
            print += "Type: " + Type + ",";
            print += "Value: " + (Value != null ? Value.ToString() : "null") + ",";
            print += "Serialized: " + SerializedValue.ToString();
            print += " }";
            return print;

        }

        #endregion

        #region Public statics functions

        /// <summary>
        /// The assembly-qualified name lets System.Type.GetType resolve the type later even outside
        /// the current assembly; Value stays null for the caller to fill.
        /// </summary>
        public static Parameter BuildParameter(ParameterInfo paramInfo)
        {
            return paramInfo == null
                ? null
                : new Parameter()
                {

                    Name = paramInfo.Name,
                    Type = paramInfo.ParameterType.AssemblyQualifiedName,
                    Value = null

                };
        }

        /// <summary>
        /// Here the Type object itself becomes the Value, and Name is the type's simple name.
        /// </summary>
        public static Parameter BuildParameter(System.Type paramType)
        {
            return paramType == null
                ? null
                : new Parameter()
                {

                    Name = paramType.Name,
                    Type = paramType.AssemblyQualifiedName,
                    Value = paramType

                };
        }

        /// <summary>
        /// A null entry in the list yields a null element rather than an exception, because
        /// BuildParameter returns null for null.
        /// </summary>
        public static List<Parameter> BuildParameters(List<ParameterInfo> paramsInfo)
        {

            List<Parameter> parameters;
            if (paramsInfo == null)
                parameters = null;
            else
            {

                // build parameter
                parameters = new List<Parameter>();
                foreach (ParameterInfo paramInfo in paramsInfo)
                    parameters.Add(BuildParameter(paramInfo));

            }

            // result
            return parameters;

        }

        public static List<Parameter> BuildParameters(List<System.Type> paramsType)
        {

            List<Parameter> parameters;
            if (paramsType == null)
                parameters = null;
            else
            {

                // build parameter
                parameters = new List<Parameter>();
                foreach (System.Type paramType in paramsType)
                    parameters.Add(BuildParameter(paramType));

            }

            // result
            return parameters;

        }

        /// <summary>
        /// System.Type.GetType(string) returns null for a name it cannot resolve; a null param
        /// throws NullReferenceException.
        /// </summary>
        public static System.Type BuildType(Parameter param)
        {
            return System.Type.GetType(param.Type);
        }

        /// <summary>
        /// Unlike BuildParameters, a null element here throws, because BuildType dereferences it.
        /// </summary>
        public static List<System.Type> BuildTypes(List<Parameter> parameters)
        {

            List<System.Type> paramsType;
            if (parameters == null)
                paramsType = null;
            else
            {
                paramsType = new List<System.Type>();
                foreach (Parameter paramInfo in parameters)
                    paramsType.Add(BuildType(paramInfo));
            }

            return paramsType;
        }

        /// <summary>
        /// Values keep the list order and are the same object references held by the parameters.
        /// </summary>
        public static List<object> BuildObjectValues(List<Parameter> parameters)
        {

            List<object> paramValues;

            if (parameters == null)
                paramValues = null;
            else
            {

                paramValues = new List<object>();

                foreach (Parameter param in parameters)
                    paramValues.Add(param.Value);

            }

            return paramValues;

        }

        /// <summary>
        /// SerializedValue is not checked first, so calling this on a value that is already
        /// deserialized passes it through the serializer again.
        /// </summary>
        public static Parameter DeserializeValue(Parameter parameter, ISerializer serializer)
        {

            if (parameter == null)
                throw new Exception("GalviNor.Core.Runtime.Parameter.DeserializeValue Exception. Parameter argument could not be null value.");

            if (serializer == null)
                throw new Exception("GalviNor.Core.Runtime.Parameter.DeserializeValue Exception. Serializer argument could not be null value." + "\n" + parameter.ToString());

            if (String.IsNullOrWhiteSpace(parameter.Type))
                throw new Exception("GalviNor.Core.Runtime.Parameter.DeserializeValue Exception. Parameter.Type property could not be empty nor null value Parameter." + "\n" + parameter.ToString());

            // The false argument makes an unknown type name return null instead of throwing, so
            // the check below can report it with the parameter's details.
            System.Type type = System.Type.GetType(parameter.Type, false);
            if (type == null)
                throw new Exception("GalviNor.Core.Runtime.Parameter.DeserializeValue Exception. Parameter.Type property is not a valid type." + "\n" + parameter.ToString());

            parameter.Value = serializer.Deserialize(parameter.Value, type);
            parameter.SerializedValue = false;

            return parameter;

        }

        public static Parameter SerializeValue(Parameter parameter, ISerializer serializer)
        {

            if (parameter == null)
                throw new Exception("GalviNor.Core.Runtime.Parameter.SerializeValue Exception. Parameter argument could not be null value.");

            if (serializer == null)
                throw new Exception("GalviNor.Core.Runtime.Parameter.SerializeValue Exception. Serializer argument could not be null value." + "\n" + parameter.ToString());

            // An empty Type is filled from the original value's type (from the serialized form's
            // only when the value is null).
            string valueType = RuntimeObject.GetTypeFullName(parameter.Value);
            // The type name is read on the previous line because this assignment replaces Value
            // with the serialized form; like DeserializeValue, the SerializedValue flag is not
            // checked first.
            parameter.Value = serializer.Serialize(parameter.Value);
            parameter.SerializedValue = true;
            if (String.IsNullOrWhiteSpace(parameter.Type))
                parameter.Type = valueType ?? RuntimeObject.GetTypeFullName(parameter.Value);

            return parameter;

        }

        /// <summary>
        /// The returned list is new, but its elements are the same instances changed in place, so
        /// the caller's items are deserialized too; an exception stops the loop and leaves earlier
        /// items already converted.
        /// </summary>
        public static List<Parameter> DeserializeValues(List<Parameter> parameters, ISerializer serializer)
        {

            List<Parameter> deserParams = null;

            if (parameters != null)
            {

                deserParams = new List<Parameter>();
                foreach (Parameter param in parameters)
                    deserParams.Add(DeserializeValue(param, serializer));

            }

            return deserParams;

        }

        /// <summary>
        /// As with DeserializeValues, the input items themselves are serialized; only the list
        /// object is new.
        /// </summary>
        public static List<Parameter> SerializeValues(List<Parameter> parameters, ISerializer serializer)
        {

            List<Parameter> serParams = null;

            if (parameters != null)
            {

                serParams = new List<Parameter>();
                foreach (Parameter param in parameters)
                    serParams.Add(SerializeValue(param, serializer));

            }

            return serParams;

        }

        /// <summary>
        /// Each item is wrapped again in braces, so two items print as "{ { { Name: a,... } }, { {
        /// Name: b,... } } }"; a null list prints "{ null }", an empty one "{  }", and a null item
        /// throws.
        /// </summary>
        public static string ToString(List<Parameter> parameters)
        {

            string print = "{ ";

            if (parameters == null)
            {

                print += "null";

            }
            else
            {

                int index = 0;
                foreach (Parameter param in parameters)
                {

                    index++;

                    print += "{ " + param.ToString() + " }";
                    // The separator is skipped after the last item, which is found by comparing
                    // the running index to Count.
                    if (index != parameters.Count)
                        print += ", ";

                }

            };

            print += " }";

            return print;

        }

        #endregion

    }

}

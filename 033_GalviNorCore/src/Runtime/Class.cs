/*
 * Describes a named type with a list of parameters, each carrying a value and a type name string.
 * NamedParameters and Arguments both convert each parameter's Value to the type resolved from its
 * Type string via Convert.Cast. NamedParameters keys the converted values by parameter name, while
 * Arguments keeps them in list order. Each result is built on the first read and cached, so later
 * changes to Parameters are not reflected. When Parameters is null, both return null and nothing
 * is cached.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using GalviNor.Core.Data;

namespace GalviNor.Core.Runtime
{
    public class Class : IClass, INameable
    {

        string m_Name;
        string m_Type;
        List<IParameter> m_Parameters;
        List<IParameter> m_GenericParameters;

        /// <summary>
        /// Caches for the two lazy properties; null means not built yet.
        /// </summary>
        Dictionary<string, object> namedParameters = null;
        object[] arguments = null;

        #region Properties

        public string Name { get { return m_Name; } set { m_Name = value; } }
        public string Type { get { return m_Type; } set { m_Type = value; } }
        public List<IParameter> Parameters { get { return m_Parameters; } set { m_Parameters = value; } }
        public List<IParameter> GenericParameters { get { return m_GenericParameters; } set { m_GenericParameters = value; } }

        public Dictionary<string, object> NamedParameters
        {
            get
            {
                if (namedParameters != null) return namedParameters;
                else
                {
                    if (Parameters != null)
                    {
                        // Dictionary.Add throws ArgumentException if two parameters share a Name.
                        namedParameters = new Dictionary<string, object>();
                        foreach (IParameter param in Parameters)
                        {
                            object paramValue = Convert.Cast(param.Value, System.Type.GetType(param.Type));
                            namedParameters.Add(param.Name, paramValue);
                        }
                        return namedParameters;
                    }
                    else
                        return null;
                }
            }
        }

        public object[] Arguments
        {
            get
            {
                if (arguments != null)
                    return arguments;
                else
                {
                    if (Parameters != null)
                    {
                        // Array positions follow the Parameters list order, so the result can be
                        // passed as positional arguments.
                        arguments = new object[Parameters.Count];
                        int i = 0;
                        foreach (IParameter param in Parameters)
                        {
                            object paramValue = Convert.Cast(param.Value, System.Type.GetType(param.Type));
                            arguments[i] = paramValue;
                            i++;
                        }
                        return arguments;
                    }
                    else
                        return null;
                }
            }
        }

        #endregion

    }

}

using System.Collections.Generic;
using GalviNor.Core.Data;

namespace GalviNor.Core.Runtime
{
    /// <summary>
    /// A class described by its type name and constructor parameters, from code or configuration.
    /// </summary>
    public interface IClass : INameable
    {
        string Type { get; }

        List<IParameter> Parameters { get; }

        Dictionary<string, object> NamedParameters { get; }

        object[] Arguments { get; }
    }
}

using GalviNor.Core.Data;

namespace GalviNor.Core.Runtime
{
    /// <summary>
    /// A named value with a type name (resolved with Type.GetType) and a direction.
    /// </summary>
    public interface IParameter : INameable
    {
        string Type { get; }

        object Value { get; }

        ParameterDirection Direction { get; }
    }
}

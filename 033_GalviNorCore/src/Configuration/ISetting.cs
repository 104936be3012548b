using GalviNor.Core.Data;

namespace GalviNor.Core.Configuration
{
    /// <summary>
    /// A named setting value.
    /// </summary>
    public interface ISetting : INameable
    {
        object Value { get; set; }
    }
}

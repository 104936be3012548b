using GalviNor.Core.Runtime;

namespace GalviNor.Core.Configuration
{
    /// <summary>
    /// Builds the container of settings an application reads.
    /// </summary>
    public interface ISettingContainerFactory
    {
        IObjectContainer<ISetting> Create();
    }
}

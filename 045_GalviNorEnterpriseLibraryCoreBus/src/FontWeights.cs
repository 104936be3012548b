// The weight of FontDescriptor.Weight.
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing
{
    /// <summary>
    /// The level of a font's stroke.
    /// </summary>
    public enum FontWeights
    {
        Normal
    }
}

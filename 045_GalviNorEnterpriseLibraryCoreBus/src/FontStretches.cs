// The stretch of FontDescriptor.Stretch.
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing
{
    /// <summary>
    /// The relative aspect of the glyphs in a font.
    /// </summary>
    public enum FontStretches
    {
        Normal
    }
}

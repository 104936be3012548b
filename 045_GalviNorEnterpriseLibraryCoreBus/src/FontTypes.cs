// The type of Font.Type, set by 053.
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing
{
    /// <summary>
    /// The kind of a font.
    /// </summary>
    public enum FontTypes
    {
        TrueType
    }
}

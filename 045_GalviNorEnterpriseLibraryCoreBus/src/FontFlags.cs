// The flags of FontDescriptor.Flags, set by 053.
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing
{
    using System;

    /// <summary>
    /// Flags to be used when a font is selected.
    /// </summary>
    [Flags]
    public enum FontFlags
    {
        Normal = 0
    }
}

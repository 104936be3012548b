using System;

namespace GalviNor.Core.Data
{
    /// <summary>
    /// Apply this attribute in order to have a column/property to be tracked
    /// by the data provider
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
    public class TrackChangesAttribute : Attribute
    {
    }
}

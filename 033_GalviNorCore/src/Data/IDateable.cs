using System;

namespace GalviNor.Core.Data
{
    /// <summary>
    /// An object that records when it was created, in local and UTC time.
    /// </summary>
    public interface IDateable
    {
        DateTime CreationDate { get; set; }

        DateTime CreationUtcDate { get; set; }
    }
}

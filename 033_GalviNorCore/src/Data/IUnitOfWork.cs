using System;

namespace GalviNor.Core.Data
{
    /// <summary>
    /// Interface for the Unit of Work Pattern
    /// </summary>
    public interface IUnitOfWork : IDisposable
    {
        /// <summary>
        /// Calls SaveChanges in the Entity Manager
        /// </summary>
        void Save();
    }
}

/*
 * Adds raw SQL execution (typed queries and int-returning commands) to a disposable unit of work.
 */
using System;
using System.Collections.Generic;

namespace GalviNor.Core.Data
{
    public interface ISqlUnitOfWork : IUnitOfWork, IDisposable
    {
        IEnumerable<EntityType> ExecuteQuery<EntityType>(string sqlQuery, params object[] parameters);

        int ExecuteSqlCommand(string sqlCommand, params object[] parameters);
    }
}

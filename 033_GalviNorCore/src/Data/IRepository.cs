using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;

namespace GalviNor.Core.Data
{
    public interface IRepository<EntityType> where EntityType : class
    { 
        /// <summary>
        /// Returns the UnitOfWork shared between all repositories
        /// </summary>
        IUnitOfWork UnitOfWork { get; }

        /// <summary>
        /// Given a primary Key value (or multiple values in case of compound keys), gets the value from the database
        /// </summary>
        /// <param name="keyValues">PK values</param>
        /// <returns>The entity we are looking for</returns>
        EntityType Find(object[] keyValues);

        /// <summary>
        /// Given a primary Key value (or multiple values in case of compound keys), gets the value from the database, including the desired elements
        /// </summary>
        /// <param name="keyValues">PK values</param>
        /// <param name="includes">Properties to include</param>
        /// <returns>The entity we are looking for, including the desired included properties</returns>
        EntityType Find(object[] keyValues, IList<string> includes);

        /// <summary>
        /// Adds an item to the database (the item will be saved when the Commit is done)
        /// </summary>
        /// <param name="item">Item to add</param>
        void Add(EntityType item);

        /// <summary>
        /// Removes an item from the database (the item will be deleted when the Unit of Work is Committed)
        /// </summary>
        /// <param name="item">Item to erase</param>
        void Remove(EntityType item);

        /// <summary>
        /// Makes the Object "known" and "attached" by the the EF Entity Manager. From now one, it's changes and state will be tracked
        /// </summary>
        /// <param name="item">Item to attach</param>
        void Register(EntityType item);

        /// <summary>
        /// Registers and modifies the given item
        /// </summary>
        /// <param name="item">Item to modify</param>
        void Update(EntityType item);

        /// <summary>
        /// Makes the object modified (concurrency checks will be made looking at the original value for each/the modified field)
        /// </summary>
        /// <param name="item">Object to modify</param>
        void Modify(EntityType item);

        /// <summary>
        /// De-attaches the item from the Entity Framework Entity Manager
        /// </summary>
        /// <param name="item">Item to detach</param>
        void Detach(EntityType item);

        /// <summary>
        /// De-attaches all given items from the Entiy Framework Entity Manager
        /// </summary>
        /// <param name="items">Items to detach</param>
        void Detach(IList<EntityType> items);

        /// <summary>
        /// Given the set name (Actually the table name, the Database mapped name) and the Object, returns the version of the object
        /// as it was WHEN IT WAS REGISTERED on the state manager. Useful for concurrency checks
        /// </summary>
        EntityType GetOriginal(string setName, EntityType item);
        
        /// <summary>
        /// Gets all the elements of the set
        /// </summary>
        /// <returns>All table values</returns>
        IEnumerable<EntityType> GetAll();

        /// <summary>
        /// Gets all the elements of the set, including the given includes
        /// </summary>
        /// <param name="includes">Properties to include</param>
        /// <returns>All table values</returns>
        IEnumerable<EntityType> GetAll(IList<string> includes);

        /// <summary>
        /// Gets all the elements from the given set that match the given expression
        /// </summary>
        /// <param name="filter">Filter expression</param>
        /// <returns>Selected items</returns>
        IEnumerable<EntityType> GetFilteredElements(Expression<Func<EntityType, bool>> filter);

        /// <summary>
        /// Gets all the elements from the given set that match the given expression, and includes the given properties
        /// </summary>
        /// <param name="filter">Filter expression</param>
        /// <param name="includes">Properties to include</param>
        /// <returns>Selected items</returns>
        IEnumerable<EntityType> GetFilteredElements(Expression<Func<EntityType, bool>> filter, IList<string> includes);

        /// <summary>
        /// Gets all the elements from the given set that match the given expression, orders them in the given order and includes the given properties
        /// </summary>
        /// <param name="filter">Filter Expression</param>
        /// <param name="orderByExpression">Order Expression</param>
        /// <param name="ascending">True for Ascending, False for Descending</param>
        /// <param name="includes">Properties to Include</param>
        /// <returns>Selected items</returns>
        IEnumerable<EntityType> GetFilteredElements<S>(Expression<Func<EntityType, bool>> filter, Expression<Func<EntityType, S>> orderByExpression, bool ascending, IList<string> includes);

        /// <summary>
        /// Gets all the elements from the given set that match the given expression paginated, ordered by the given expression direction
        /// </summary>
        /// <param name="filter">Filter expression</param>
        /// <param name="pageIndex">Current page</param>
        /// <param name="pageCount">Tota pages</param>
        /// <param name="orderByExpression">Order Expression</param>
        /// <param name="ascending">True for Ascending, False for Descending</param>
        /// <returns>Selected items</returns>
        IEnumerable<EntityType> GetFilteredElements<S>(Expression<Func<EntityType, bool>> filter, int pageIndex, int pageCount, Expression<Func<EntityType, S>> orderByExpression, bool ascending);
    }
}

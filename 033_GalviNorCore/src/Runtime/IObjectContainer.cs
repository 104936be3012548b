/*
 * Keeps named objects in lists grouped under container names, exposed through Containers. Lookups
 * take a container name or none and return either the first object or the one matching a name.
 * Setters add one object or replace a whole list. Which group the overloads without a container
 * name use is left to the implementation.
 */
using System.Collections.Generic;
using GalviNor.Core.Data;

namespace GalviNor.Core.Runtime
{
    /// <summary>
    /// Named objects kept in named groups; ObjectContainer implements it.
    /// </summary>
    public interface IObjectContainer<ObjectType> where ObjectType : INameable
    {
        int ContainersNumber { get; }

        Dictionary<string, List<ObjectType>> Containers { get; }

        ObjectType GetFirst();

        ObjectType GetFirst(string containerName);

        ObjectType GetObject(string objectName);

        ObjectType GetObject(string containerName, string objectName);

        List<ObjectType> GetObjectContainerContent();

        List<ObjectType> GetObjectContainerContent(string containerName);

        void SetObject(ObjectType objectInstance);

        void SetObject(string containerName, ObjectType objectInstance);

        void SetObjectContainerContent(List<ObjectType> objectInstances);

        void SetObjectContainerContent(string containerName, List<ObjectType> objectInstances);
    }
}

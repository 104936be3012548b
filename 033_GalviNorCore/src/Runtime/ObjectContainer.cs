/*
 * Stores named objects in named lists (containers), keyed by container name, and keeps one object
 * per Name in each list. Each method without a container name first allows only the case of no
 * container or the default one alone (Default.Container), then acts on the default. With two or
 * more containers, or one container that is not the default, it throws, so callers must pass a
 * name. Reading a missing container returns default values or an empty list rather than throwing,
 * while SetObject creates a container on first use.
 */
using GalviNor.Core.Data;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GalviNor.Core.Runtime
{
    public class ObjectContainer<ObjectType> : IObjectContainer<ObjectType>
        where ObjectType : INameable
    {
        /// <summary>
        /// Maps a container name to its objects. Each list stays unique by Name only while it is
        /// filled through SetObject, since SetObjectContainerContent stores a given list as is.
        /// </summary>
        private Dictionary<string, List<ObjectType>> containers = new Dictionary<string, List<ObjectType>>();

        public int ContainersNumber
        {
            get
            {
                int result = 0;

                if (this.containers != null)
                    result = this.containers.Count;

                return result;
            }
        }

        /// <summary>
        /// Exposes the live dictionary, so changes made through it skip the Name checks done in
        /// SetObject.
        /// </summary>
        public Dictionary<string, List<ObjectType>> Containers
        {
            get
            {
                return this.containers;
            }
        }

        public ObjectType GetFirst()
        {
            // With containers "A" and "B", or with "A" alone, this throws. With none, or with only
            // the default, it reads the default, which yields default(ObjectType) when that
            // container is empty or missing.
            if (this.ContainersNumber > 1)
                throw new Exception(this.GetType().FullName + " Exception. You must specify container name, there are more than one container.");

            if (this.ContainersNumber == 1 && !this.containers.ContainsKey(Default.Container))
                throw new Exception(this.GetType().FullName + " Exception. You must specify container name, there is only one container but is not default.");

            return this.GetFirst(Default.Container);
        }

        public ObjectType GetFirst(string containerName)
        {
            ObjectType result = default(ObjectType);

            // A missing container comes back as an empty list, so the result is then
            // default(ObjectType) rather than an exception.
            List<ObjectType> content = this.GetObjectContainerContent(containerName);

            if (content != null && content.Count > 0)
                result = content[0];

            return result;
        }

        public ObjectType GetObject(string objectName)
        {
            if (this.ContainersNumber > 1)
                throw new Exception(this.GetType().FullName + " Exception. You must specify container name, there are more than one container.");

            if (this.ContainersNumber == 1 && !this.containers.ContainsKey(Default.Container))
                throw new Exception(this.GetType().FullName + " Exception. You must specify container name, there is only one container but is not default.");

            return this.GetObject(Default.Container, objectName);
        }

        public ObjectType GetObject(string containerName, string objectName)
        {
            ObjectType result = default(ObjectType);

            if (this.containers.ContainsKey(containerName))
            {
                List<ObjectType> container = this.containers[containerName];
                // The Name comparison is ordinal and case-sensitive. With no match, or no such
                // container, the result is default(ObjectType).
                result = container.Where(item => item.Name == objectName).FirstOrDefault();
            }

            return result;
        }

        public List<ObjectType> GetObjectContainerContent()
        {
            if (this.ContainersNumber > 1)
                throw new Exception(this.GetType().FullName + " Exception. You must specify container name, there are more than one container.");

            if (this.ContainersNumber == 1 && !this.containers.ContainsKey(Default.Container))
                throw new Exception(this.GetType().FullName + " Exception. You must specify container name, there is only one container but is not default.");

            return this.GetObjectContainerContent(Default.Container);
        }

        public List<ObjectType> GetObjectContainerContent(string containerName)
        {
            List<ObjectType> result = new List<ObjectType>();

            // Returns the stored list itself, not a copy, so a caller that modifies it changes the
            // container.
            if (this.containers.ContainsKey(containerName))
                result = this.containers[containerName];

            return result;
        }

        public void SetObject(ObjectType objectInstance)
        {
            if (this.ContainersNumber > 1)
                throw new Exception(this.GetType().FullName + " Exception. You must specify container name, there are more than one container.");

            if (this.ContainersNumber == 1 && !this.containers.ContainsKey(Default.Container))
                throw new Exception(this.GetType().FullName + " Exception. You must specify container name, there is only one container but is not default.");

            SetObject(Default.Container, objectInstance);
        }

        public void SetObject(string containerName, ObjectType objectInstance)
        {
            INameable objectNameable = objectInstance;

            // Objects are keyed by Name, so a blank name is refused before any container is
            // created.
            if (string.IsNullOrWhiteSpace(objectNameable.Name))
            {
                throw new Exception(this.GetType().FullName + " Exception. SetObject() objectInstance.Name could not be null, empty or white space.");
            }

            if (!this.containers.ContainsKey(containerName))
            {
                this.containers.Add(containerName, new List<ObjectType>());
            }

            var container = this.containers[containerName];

            // An existing object with the same Name is replaced at its index, which keeps the list
            // order; otherwise the new object is appended. Storing two instances named "x" leaves
            // one entry, the second instance.
            var objectExists = container.Where(item => item.Name == objectNameable.Name).FirstOrDefault();

            if (objectExists == null)
            {
                container.Add(objectInstance);
            }
            else
            {
                int index = container.IndexOf(objectExists);
                container[index] = objectInstance;
            }
        }

        public void SetObjectContainerContent(List<ObjectType> objectInstances)
        {
            if (this.ContainersNumber > 1)
                throw new Exception(this.GetType().FullName + " Exception. You must specify container name, there are more than one container.");

            if (this.ContainersNumber == 1 && !this.containers.ContainsKey(Default.Container))
                throw new Exception(this.GetType().FullName + " Exception. You must specify container name, there is only one container but is not default.");

            this.SetObjectContainerContent(Default.Container, objectInstances);
        }

        public void SetObjectContainerContent(string containerName, List<ObjectType> objectInstances)
        {
            // Replaces the whole list by reference, without checking for blank or duplicate names.
            if (this.containers.ContainsKey(containerName))
                this.containers[containerName] = objectInstances;
            else
                this.containers.Add(containerName, objectInstances);
        }
    }
}

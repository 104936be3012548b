/*
 * Base for serializers. Subclasses supply the three conversion methods and inherit a settable list
 * of types, with two helpers that report whether an instance's runtime type, or a given type, is
 * in that list. Matching uses exact type equality, so subclasses or implemented interfaces of a
 * listed type do not count as listed.
 */
using System;
using System.Collections.Generic;

namespace GalviNor.Core.Runtime
{
    public abstract class BaseSerializer : ISerializer
    {
        public abstract object Serialize(object objectInstance);

        public abstract ObjectType Deserialize<ObjectType>(object objectSerialized);

        public abstract object Deserialize(object objectSerialized, Type objectType);

        public IEnumerable<Type> excludingTypes
        {
            get;
            set;
        }

        protected bool ExistsExcludingType(object objectInstance)
        {
            bool exists = false;
            
            // A null list means nothing is excluded, so both helpers then return false.
            if (this.excludingTypes != null)
            {
                foreach (var item in this.excludingTypes)
                {
                    if (item == objectInstance.GetType())
                        exists = true;
                }
            }

            return exists;
        }

        protected bool ExistsExcludingType(Type objectType)
        {
            bool exists = false;

            if (this.excludingTypes != null)
            {
                foreach (var item in this.excludingTypes)
                {
                    if (item == objectType)
                        exists = true;
                }
            }

            return exists;
        }
    }
}

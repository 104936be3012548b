/*
 * Base for the entities here: an Id, a build flag and creation timestamps with offset and
 * time-zone data. It also has two reflection helpers that copy public property values by matching
 * name, either into a new instance of a given type or into an existing object.
 */
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities
{
    using System;
    using System.Reflection;

    public class BusinessObject
    {
        public string Id { get; set; }

        public bool IsBuilt { get; set; }

        private DateTime? _creationUtcDate;
        public DateTime? CreationUtcDate
        {
            get { return _creationUtcDate; }
            set
            {
                _creationUtcDate = value;
            }
        }

        private DateTimeOffset? _creationDate;
        public DateTimeOffset? CreationDate
        {
            get { return _creationDate; }
            set
            {
                _creationDate = value;

            }
        }

        public double DateOffset { get; set; }

        public string DateTimeZone { get; set; }

        public bool Rebuild { get; set; }

        /// <summary>
        /// Creates targetType through its parameterless constructor outside the try, so a type
        /// without one throws. Then, for each public property of baseObject, it sets the same-named
        /// writable property on the new object. Example: copying a Device into a MeasureUnit fills
        /// Id, Name and Code, and skips Model, Brand and Set.
        /// </summary>
        public static object BuildObjectFromBase(object baseObject, System.Type targetType)
        {
            // System.Type is written out because the Type class in this namespace would otherwise
            // be chosen.
            System.Type baseType = baseObject.GetType();
            object targetObject = Activator.CreateInstance(targetType);

            PropertyInfo childProperty;
            PropertyInfo basePropertyInfo;

            PropertyInfo[] basePropertyInfoList = baseType.GetProperties();

            for (int i = 0; i < basePropertyInfoList.Length; i++)
            {
                basePropertyInfo = basePropertyInfoList[i];

                // A property that fails, such as on a type mismatch or an indexer, is skipped
                // silently and copying goes on.
                try
                {
                    childProperty = targetType.GetProperty(basePropertyInfo.Name);
                    if (childProperty == null || !childProperty.CanWrite)
                        continue;

                    childProperty.SetValue(targetObject, basePropertyInfo.GetValue(baseObject, null), null);
                }
                catch
                {
                }

            }
            return targetObject;

        }

        /// <summary>
        /// Does the same copy as BuildObjectFromBase but into an existing target, which is changed
        /// in place and returned; target properties the source lacks keep their values.
        /// </summary>
        public static object CloneObject(object source, object target)
        {

            System.Type typeSource = source.GetType();
            System.Type typeTarget = target.GetType();

            PropertyInfo targetPropertyInfo;
            PropertyInfo sourcePropertyInfo;

            PropertyInfo[] sourcePropertyInfoList = typeSource.GetProperties();

            for (int i = 0; i < sourcePropertyInfoList.Length; i++) 
            {
                sourcePropertyInfo = sourcePropertyInfoList[i];

                try
                {
                    targetPropertyInfo = typeTarget.GetProperty(sourcePropertyInfo.Name);
                    if (targetPropertyInfo == null || !targetPropertyInfo.CanWrite)
                        continue;

                    targetPropertyInfo.SetValue(target, sourcePropertyInfo.GetValue(source, null), null);
                }
                catch
                {
                }

            }
            return target;
        }

    }

}

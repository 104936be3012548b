namespace GalviNor.Core.Runtime
{
    /// <summary>
    /// Creates an object from its type name ("Type, Assembly") as the type the caller expects.
    /// </summary>
    public static class TypeFactory
    {
        public static ObjectType Create<ObjectType>(string typeName)
        {
            if (!typeof(ObjectType).IsAssignableFrom(System.Type.GetType(typeName, true)))
                throw new System.InvalidCastException("Type '" + typeName + "' is not a " + typeof(ObjectType).FullName + ".");

            return (ObjectType)new RuntimeObject(typeName).Object;
        }
    }
}

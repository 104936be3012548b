namespace GalviNor.Core.Runtime
{
    /// <summary>
    /// Creates an object from its type name ("Type, Assembly") as the type the caller expects.
    /// </summary>
    public static class TypeFactory
    {
        public static ObjectType Create<ObjectType>(string typeName)
        {
            return (ObjectType)new RuntimeObject(typeName).Object;
        }
    }
}

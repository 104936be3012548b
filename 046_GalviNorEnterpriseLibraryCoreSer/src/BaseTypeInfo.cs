/*
 * Stores the fields shared by every serialized type entry in plain get/set properties with no
 * checks: parent id, type and property names, an instance-creation flag, constructor argument
 * count and index, dictionary part and collection index.
 */
namespace GalviNor.EnterpriseLibrary.Core.Serialization
{
    public class BaseTypeInfo
    {
        /// <summary>
        /// Every field starts at its type's default (0, null or false) until set, so an unset
        /// ParentId reads as 0.
        /// </summary>
        private int _parentId;

        public int ParentId
        {
            get { return _parentId; }
            set { _parentId = value; }
        }
        private string _typeName;

        public string TypeName
        {
            get { return _typeName; }
            set { _typeName = value; }
        }
        private string _propertyName;

        public string PropertyName
        {
            get { return _propertyName; }
            set { _propertyName = value; }
        }
        private bool _createInstance;

        public bool CreateInstance
        {
            get { return _createInstance; }
            set { _createInstance = value; }
        }
        /// <summary>
        /// Count and index are stored separately; nothing here checks that the index is
        /// non-negative or lies within the count.
        /// </summary>
        private int _constructorArgsCount;

        public int ConstructorArgsCount
        {
            get { return _constructorArgsCount; }
            set { _constructorArgsCount = value; }
        }
        private int _constructorArgsIndex;

        public int ConstructorArgsIndex
        {
            get { return _constructorArgsIndex; }
            set { _constructorArgsIndex = value; }
        }
        private DictionaryPartTypes _dictionaryPartType;

        public DictionaryPartTypes DictionaryPartType
        {
            get { return _dictionaryPartType; }
            set { _dictionaryPartType = value; }
        }

        private int _collectionIndex;

        public int CollectionIndex
        {
            get { return _collectionIndex; }
            set { _collectionIndex = value; }
        }
    }
}

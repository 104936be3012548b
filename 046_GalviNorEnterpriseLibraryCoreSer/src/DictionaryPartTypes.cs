namespace GalviNor.EnterpriseLibrary.Core.Serialization
{
    /// <summary>
    /// Specify what type of part of
    /// the dictionary we are supporting.
    /// </summary>
    public enum DictionaryPartTypes
    {
        /// <summary>
        /// Zero default means a part that is neither key nor value.
        /// </summary>
        None = 0,
        Key = 1,
        Value = 2
    }
}

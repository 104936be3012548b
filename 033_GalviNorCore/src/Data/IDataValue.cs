namespace GalviNor.Core.Data
{
    /// <summary>
    /// An object that carries one value.
    /// </summary>
    public interface IDataValue
    {
        object Value { get; set; }
    }
}

namespace GalviNor.Core.Runtime
{
    /// <summary>
    /// Direction of a Parameter. Names and values are those of System.Data.ParameterDirection, so
    /// RuntimeObject.EnumTranslate maps one onto the other.
    /// </summary>
    public enum ParameterDirection
    {
        Input = 1,
        Output = 2,
        InputOutput = 3,
        ReturnValue = 6,
        // A service request argument read and written by the service; it has no database
        // counterpart.
        ValueRW = 7
    }
}

/*
 * How values of a custom data type are entered: free or from a fixed list.
 */
namespace GalviNor.Core.Data
{
    public enum CustomDataTypeEntryModes
    {
        FreeValue = 0,
        FixedListSingleSelection = 1,
        FixedListMultiSelection = 2
    }
}

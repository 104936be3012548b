/*
 * Kinds of collection change: add, remove or insert, numbered 0 to 2.
 */
namespace GalviNor.Core.Data
{
    public enum CollectionChangedAction
    {
        Add = 0,
        Remove = 1,
        Insert = 2
    }
}

/*
 * Pairs an untyped key with an untyped value; both can be given to the constructor or set later,
 * and the properties store and return them unchanged.
 */
namespace GalviNor.Core.Data
{
    public class KeyValueItem
    {

        #region Private members

        object m_Key;
        object m_Value;

        #endregion

        #region Constructors

        public KeyValueItem() { }

        public KeyValueItem(object key, object value)
        {

            this.Key = key;
            this.Value = value;

        }

        #endregion

        #region Properties

        public object Key { get { return m_Key; } set { m_Key = value; } }

        public object Value { get { return m_Value; } set { m_Value = value; } }

        #endregion

    }

}

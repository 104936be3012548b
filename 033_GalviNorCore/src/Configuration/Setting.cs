/*
 * Holds a named setting whose value is an untyped object, stored and returned exactly as assigned,
 * without conversion.
 */
using GalviNor.Core.Data;
using GalviNor.Core.Runtime;

namespace GalviNor.Core.Configuration
{
    public class Setting : ISetting, INameable
    {

        string m_Name;
        object m_Value;

        public string Name { get { return m_Name; } set { m_Name = value; } }

        public object Value { get { return m_Value; } set { m_Value = value; } }

    }

}

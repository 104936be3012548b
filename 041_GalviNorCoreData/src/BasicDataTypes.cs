/*
 * Filter data types; ColumnFilterScript uses them to choose how values are quoted and compared in
 * SQL.
 */
using System;

namespace GalviNor.Core.Data
{
    public enum BasicDataTypes
    {
        Text = 0,
        Number = 1,
        Boolean = 2,
        Date = 3
    }
}

' Column lookups by name on a reader, for the loaders whose callers' queries return different
' column sets (tblCustomers has CustomerGroupId, the group listings give GroupId, and so on).
Friend Module DataReaderColumns

    ''' <summary>The value of a column, or Nothing when the reader has no such column.</summary>
    Friend Function ReaderValue(ByVal DataReader As IDataReader, ByVal ColumnName As String) As Object
        For i As Integer = 0 To DataReader.FieldCount - 1
            If String.Equals(DataReader.GetName(i), ColumnName, StringComparison.OrdinalIgnoreCase) Then
                Return DataReader.GetValue(i)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>Whether the reader has the column, whatever its value.</summary>
    Friend Function HasColumn(ByVal DataReader As IDataReader, ByVal ColumnName As String) As Boolean
        Return ReaderValue(DataReader, ColumnName) IsNot Nothing
    End Function

End Module

''' <summary>
''' Checks DBManagerGeneral's number, GUID and date helpers and its private ORDER BY builder, all on
''' one shared manager whose connection string is never opened. Digit conversion, hex output and day
''' arithmetic are each pinned to worked values, including the empty results for an unsupported base
''' or an unreadable GUID.
''' </summary>
Public Class DBManagerGeneralTests

    ' Never opened: the members below need no database.
    Private ReadOnly _manager As New DBManagerGeneral("Data Source=127.0.0.1;Initial Catalog=JalriNo")

    <Fact>
    Public Sub ConvertToBaseWritesDigitsOfAnyBaseUpTo36()
        ' Digits run 0 to 9 and then A to Z, so 35 is "Z" and 36 is "10"; a base above 36 returns
        ' "".
        Assert.Equal("0", _manager.ConvertToBase(0, 36))
        Assert.Equal("Z", _manager.ConvertToBase(35, 36))
        Assert.Equal("10", _manager.ConvertToBase(36, 36))
        Assert.Equal("FF", _manager.ConvertToBase(255, 16))
        Assert.Equal("101", _manager.ConvertToBase(5, 2))
        Assert.Equal("", _manager.ConvertToBase(5, 37))
    End Sub

    <Fact>
    Public Sub ConvertToHexaWritesUtf8BytesAndGuidBytes()
        ' "ñ" takes two UTF-8 bytes, so two characters give three bytes in uppercase hex.
        Assert.Equal("41C3B1", _manager.ConvertToHexa("Añ"))
        ' The bytes follow Guid.ToByteArray: the first three groups are reversed and the last
        ' eight bytes stay as written. Text that is not a GUID gives "".
        Assert.Equal("33221100554477668899AABBCCDDEEFF", _manager.ConvertGuidToHexa("00112233-4455-6677-8899-aabbccddeeff"))
        Assert.Equal("", _manager.ConvertGuidToHexa("not a guid"))
    End Sub

    <Fact>
    Public Sub GetNextDateForDayMovesForwardWithinAWeek()
        Dim wednesday As New Date(2024, 3, 6)
        Assert.Equal(New Date(2024, 3, 8), _manager.GetNextDateForDay(wednesday, DayOfWeek.Friday))
        Assert.Equal(New Date(2024, 3, 11), _manager.GetNextDateForDay(wednesday, DayOfWeek.Monday))
        ' The result is the next date on or after the start, so the start's own weekday returns
        ' the start itself.
        Assert.Equal(wednesday, _manager.GetNextDateForDay(wednesday, DayOfWeek.Wednesday))
    End Sub

    <Fact>
    Public Sub GetJulianDayCountsFromTheFirstOfJanuary()
        Assert.Equal(1, _manager.GetJulianDay(New Date(2024, 1, 1)))
        ' The count starts at 1, and 2024 is a leap year, so March 1 is day 61.
        Assert.Equal(61, _manager.GetJulianDay(New Date(2024, 3, 1)))
        Assert.Equal(365, _manager.GetJulianDay(New Date(2023, 12, 31)))
    End Sub

    <Fact>
    Public Sub OrderByIsLeftOutWhenNoSortColumnIsGiven()
        Dim Build As MethodInfo = GetType(DBManagerGeneral).GetMethod("BuildOrderByClause", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' An empty column leaves the clause out entirely, and a lowercase mode is written in
        ' uppercase.
        Assert.Equal("", Build.Invoke(_manager, New Object() {"", "DESC"}))
        Assert.Equal(" ORDER BY [Name] DESC", Build.Invoke(_manager, New Object() {"[Name]", "desc"}))
    End Sub

End Class

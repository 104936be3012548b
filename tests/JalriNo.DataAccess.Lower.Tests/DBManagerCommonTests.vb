''' <summary>
''' Checks DBManagerCommon's shared conversion helpers: SQL literal and UI string formatting, typed
''' casts with their defaults for nulls, copying properties between objects by reflection, week
''' bounds, and the password hash. The three nested classes feed FillFromThinObject a source, a
''' subclass with extra properties, and an unrelated type whose Name has a different type.
''' Culture-dependent output is checked by switching the thread culture and restoring it in Finally.
''' The connection string is only given to the constructor and no database is opened.
''' </summary>
Public Class DBManagerCommonTests

    ' Never opened: the pure members below need no database.
    Private Const ConnectionString As String = "Data Source=127.0.0.1;Initial Catalog=JalriNo;Integrated Security=False"

    Public Class ThinItem
        Public Property Id As Integer
        Public Property Name As String
        Public Property Price As Decimal
    End Class

    Public Class FullItem
        Inherits ThinItem
        Public Property Price2 As Decimal
        Public Property Name2 As Integer
    End Class

    Public Class Other
        Public Property Id As Integer
        Public Property Name As Integer
    End Class

    <Fact>
    Public Sub FormatSQLStringWritesSqlLiterals()
        ' Nothing, DBNull and the empty string all become the unquoted SQL NULL.
        Assert.Equal("NULL", DBManagerCommon.FormatSQLString(Nothing))
        Assert.Equal("NULL", DBManagerCommon.FormatSQLString(DBNull.Value))
        Assert.Equal("NULL", DBManagerCommon.FormatSQLString(""))
        ' The text is trimmed, each single and double quote becomes a backtick, and the result is
        ' wrapped in single quotes.
        Assert.Equal("'O`Hara ``Rose``'", DBManagerCommon.FormatSQLString(" O'Hara ""Rose"" "))
        Assert.Equal("'2024-03-05 14:07:09'", DBManagerCommon.FormatSQLString(New Date(2024, 3, 5, 14, 7, 9)))
        ' Both of these dates are written as NULL instead of as literals.
        Assert.Equal("NULL", DBManagerCommon.FormatSQLString(New Date(1800, 1, 1)))
        Assert.Equal("NULL", DBManagerCommon.FormatSQLString(New Date(2039, 12, 31)))
        Assert.Equal("1", DBManagerCommon.FormatSQLString(True))
        Assert.Equal("0", DBManagerCommon.FormatSQLString(False))
        ' An enum is written as its underlying number; Tuesday is 2.
        Assert.Equal("2", DBManagerCommon.FormatSQLString(DayOfWeek.Tuesday))
        Assert.Equal("42", DBManagerCommon.FormatSQLString(42))
    End Sub

    <Fact>
    Public Sub FormatSQLStringWritesDecimalsWithAPointUnderACommaCulture()
        Dim Saved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' German culture uses a comma as its decimal separator, so "12.5" here proves the
        ' invariant point is used.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("12.5", DBManagerCommon.FormatSQLString(12.5D))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Saved
        End Try
    End Sub

    <Fact>
    Public Sub FormatUIStringTrimsFormatsAndReplacesNulls()
        ' FormatUIString trims text, applies an optional format (7 with "000" gives "007") and
        ' returns the given replacement, or "", for a null.
        Assert.Equal("", DBManagerCommon.FormatUIString(DBNull.Value))
        Assert.Equal("Rose", DBManagerCommon.FormatUIString(" Rose "))
        Assert.Equal("007", DBManagerCommon.FormatUIString(7, "000"))
        Assert.Equal("n/a", DBManagerCommon.FormatUIString(Nothing, "000", "n/a"))
    End Sub

    <Fact>
    Public Sub CastConvertsTrimsAndGivesDefaultsForNulls()
        Assert.Equal("Rose", DBManagerCommon.Cast(" Rose  ", TypeCode.String))
        Assert.Equal(12, DBManagerCommon.Cast("12", TypeCode.Int32))
        ' For DBNull, Cast returns a default per type: -1 for Int32, "" for String, False for
        ' Boolean, and for DateTime the same date FormatSQLString writes as NULL.
        Assert.Equal(-1, DBManagerCommon.Cast(DBNull.Value, TypeCode.Int32))
        Assert.Equal("", DBManagerCommon.Cast(DBNull.Value, TypeCode.String))
        Assert.Equal(False, DBManagerCommon.Cast(DBNull.Value, TypeCode.Boolean))
        Assert.Equal(New Date(1800, 1, 1), DBManagerCommon.Cast(DBNull.Value, TypeCode.DateTime))
        ' With the third argument True, a null gives Nothing instead of the type's default.
        Assert.Null(DBManagerCommon.Cast(DBNull.Value, TypeCode.Int32, True))
    End Sub

    <Fact>
    Public Sub TryParseTrimsAndDefaultsNumbersToZero()
        Assert.Equal("Rose", DBManagerCommon.TryParse(" Rose ", TypeCode.String))
        ' Unlike Cast's -1, TryParse defaults a null Int32 to 0.
        Assert.Equal(0, DBManagerCommon.TryParse(DBNull.Value, TypeCode.Int32))
        Assert.Null(DBManagerCommon.TryParse(Nothing, TypeCode.Int32, True))
    End Sub

    <Fact>
    Public Sub FillFromThinObjectCopiesPropertiesOfSameNameAndType()
        Dim thin As New ThinItem With {.Id = 5, .Name = "Rose", .Price = 1.25D}
        Dim full As Object = New FullItem With {.Name2 = 9}
        ' Id, Name and Price are copied to the subclass, and Name2, which the source lacks, keeps
        ' its 9.
        DBManagerCommon.FillFromThinObject(thin, full)
        Assert.Equal(5, full.Id)
        Assert.Equal("Rose", full.Name)
        Assert.Equal(1.25D, full.Price)
        Assert.Equal(9, full.Name2)

        Dim other As Object = New Other With {.Name = 3}
        ' Id matches by name and type and is copied. Name is an Integer on Other but a String on
        ' ThinItem, so it is skipped and keeps its 3.
        DBManagerCommon.FillFromThinObject(thin, other)
        Assert.Equal(5, other.Id)
        Assert.Equal(3, other.Name)
    End Sub

    <Fact>
    Public Sub GetFirstAndLastDayOfWeekGivesSundayToSaturday()
        Dim first, last As Date
        Dim week As Integer = 0
        ' A Wednesday gives the Sunday before it, the Saturday after it, and week 10.
        DBManagerCommon.GetFirstAndLastDayOfWeek(New Date(2024, 3, 6), first, last, week)
        Assert.Equal(New Date(2024, 3, 3), first)
        Assert.Equal(New Date(2024, 3, 9), last)
        Assert.Equal(10, week)

        Dim untouched As Integer = -1
        ' A Sunday is its own first day, and a week passed in as -1 comes back unchanged.
        DBManagerCommon.GetFirstAndLastDayOfWeek(New Date(2024, 3, 3), first, last, untouched)
        Assert.Equal(New Date(2024, 3, 3), first)
        Assert.Equal(-1, untouched)
    End Sub

    <Fact>
    Public Sub EncryptPasswordHashIsLowerHexSha1OfUnicodeText()
        Dim manager As New DBManagerCommon(ConnectionString)
        ' The expected value is the lowercase hex of SHA-1 over the text's UTF-16 bytes, 40
        ' characters long.
        Assert.Equal("9a99487c6a7672bec616473f346643a7bcc1ea65", manager.EncryptPasswordHash("secret"))
    End Sub

End Class

Imports System.Data.SqlClient
Imports GalviNor.Core.DataAccess
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.IO
Imports JalriNo.Common.BusinessEntities
Imports System.Web.UI.HtmlControls

''' <summary>
''' Provides a SQL Server data-access layer: generic helpers that run SQL text and turn values into
''' and out of SQL, plus event-log, adjustment, external-interface, printer-job, encryption and
''' document-storage operations built on them. Most methods open their own SqlConnection from
''' ConnString, run one command and close it in Finally, while the overloads taking a SqlCommand
''' reuse the caller's command and leave its connection alone. Values enter SQL text through
''' FormatSQLString and come back through Cast, and the two share sentinels: -1 for a missing
''' integer, 1 January 1800 for a missing date, and the empty string. Event-log queries build SQL
''' text, pass sort input through BuildOrderBy, and map rows with LoadEventLogItem and
''' LoadEventLogRecipient. The encryption methods read MenuMode from the settings table to choose
''' between a one-way SHA-1 hash and reversible TripleDES.
''' </summary>
Public Class DBManagerCommon
    Inherits BaseDataAccess

#Region "Constants and Variables"
    ''' <summary>
    ''' Connection string for every method here that opens its own connection; it is set once in the
    ''' constructor and never changed.
    ''' </summary>
    Protected ConnString As String
    ''' <summary>
    ''' Second connection string from the constructor; it is empty when the caller leaves the
    ''' optional argument out.
    ''' </summary>
    Protected GlobalConnString As String
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Hands the "dbo" schema and the connection string to BaseDataAccess and keeps its own copies
    ''' for the helpers below.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String, Optional ByVal GlobalConnectionString As String = "")
        MyBase.New("dbo", ConnectionString)
        ConnString = ConnectionString
        GlobalConnString = GlobalConnectionString
    End Sub
#End Region

#Region "Base Functions"

    ''' <summary>
    ''' Date sentinel for "no value"; Cast, TryParse and SetValue put the same 1 January 1800 in
    ''' place of NULL dates, and FormatSQLString writes any year at or below 1900 back as NULL, so
    ''' the sentinel survives a save and reload.
    ''' </summary>
    Public Shared Function GetDateNullValue() As Date
        Return #1/1/1800#
    End Function

    ''' <summary>
    ''' Integer sentinel for "no value"; Cast returns the same -1 for NULL numbers, and the save
    ''' methods treat an Id of -1 as a record that is not yet stored.
    ''' </summary>
    Public Shared Function GetIntegerNullValue() As Integer
        Return -1
    End Function

    ''' <summary>
    ''' Base function to open a connection and return a Scalar from the SQLString sent.
    ''' </summary>
    Public Function GetScalar(ByVal SQLString As String) As Object
        ' A new connection is opened for each call. ExecuteScalar returns the first column of the
        ' first row: Nothing when there are no rows and DBNull.Value when that cell is NULL, so
        ' callers test for both. Open runs before the Try, so a failed open reaches the caller
        ' directly.
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim returnObject As Object

        Conn.Open()
        Try
            Command.Connection = Conn
            Command.CommandText = SQLString
            returnObject = Command.ExecuteScalar
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        Return returnObject
    End Function

    ''' <summary>
    ''' Base function to execute a SQLString.
    ''' </summary>
    Protected Function GetScalar(ByVal SQLString As String, ByVal Command As SqlCommand) As Object
        ' Runs on the caller's command, so it uses that command's connection, transaction and
        ' parameters. Only CommandText is replaced, and the caller sees the new text afterwards.
        Dim returnObject As Object
        Try
            Command.CommandText = SQLString
            returnObject = Command.ExecuteScalar
        Catch ex As Exception
            Throw ex
        Finally
        End Try

        Return returnObject
    End Function

    ''' <summary>
    ''' Base function to open a connection and execute a SQLString.
    ''' </summary>
    Public Overloads Sub ExecuteNonQuery(ByVal SQLString As String)
        ' Same open-run-close pattern as GetScalar; the affected-row count from ExecuteNonQuery is
        ' discarded.
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Conn.Open()
        Try
            Command.Connection = Conn
            Command.CommandText = SQLString
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Base function to get the next identity value from the table sent.
    ''' </summary>
    Protected Function GetNextID(ByVal TableName As String, ByVal IDColumnName As String) As Long
        Dim nextID As Long = 0

        ' The next id is computed in SQL as MAX + 1 and read on its own connection. For example,
        ' ids 1, 2 and 7 give 8. An empty table makes MAX NULL, so the result is 0, not 1. CType
        ' to String followed by Long.Parse turns the numeric scalar into a Long.
        Dim o As Object = GetScalar("SELECT MAX(" + IDColumnName + ") + 1 AS MaxID FROM " + TableName)
        If o Is Nothing OrElse o Is System.DBNull.Value Then
            nextID = 0
        Else
            nextID = Long.Parse(CType(o, String))
        End If

        Return nextID
    End Function

    ''' <summary>
    ''' Base function to get the next identity value from the table sent.
    ''' </summary>
    Protected Function GetNextID(ByVal TableName As String, ByVal IDColumnName As String, ByVal FilterColumn As String, ByVal FilterCondition As String, ByVal Command As SqlCommand) As Long
        Dim nextID As Long = 0

        ' FilterCondition is appended as is after "=", so the caller must pass it in SQL literal
        ' form. For example, FilterColumn "OrderId" with FilterCondition "42" gives "... WHERE
        ' OrderId = 42", and a text value needs FormatSQLString to quote it.
        Command.CommandText = "SELECT MAX(" + IDColumnName + ") + 1 AS MaxId FROM " + TableName + " WHERE " + FilterColumn + " = " + FilterCondition

        ' Each ExecuteScalar call runs the query again: the first two check for no row or a NULL,
        ' and the third supplies the value that is parsed.
        If Command.ExecuteScalar() Is Nothing OrElse Command.ExecuteScalar Is System.DBNull.Value Then
            nextID = 0
        Else
            nextID = Long.Parse(CType(Command.ExecuteScalar, String))
        End If

        Return nextID
    End Function

    ''' <summary>
    ''' Base function to get the next identity value from the table sent.
    ''' </summary>
    Protected Function GetNextID(ByVal TableName As String, ByVal IDColumnName As String, ByVal FilterColumn As String, ByVal FilterCondition As String) As Long
        Dim nextID As Long = 0

        ' Same filtered MAX + 1 query as the overload above, run through GetScalar on a new
        ' connection instead of on the caller's command.
        Dim o As Object = GetScalar("SELECT MAX(" + IDColumnName + ") + 1 AS MaxId FROM " + TableName + " WHERE " + FilterColumn + " = " + FilterCondition)
        If o Is Nothing OrElse o Is System.DBNull.Value Then
            nextID = 0
        Else
            nextID = Long.Parse(CType(o, String))
        End If

        Return nextID
    End Function

    ''' <summary>
    ''' Base function to get the next identity value from the table sent.
    ''' </summary>
    Protected Function GetNextID(ByVal TableName As String, ByVal IDColumnName As String, ByVal Command As SqlCommand) As Long
        Dim nextID As Long = 0

        ' Runs on the caller's command, so the MAX is read on that command's connection and inside
        ' its transaction, if it has one.
        Command.CommandText = "SELECT MAX(" + IDColumnName + ") + 1 AS MaxId FROM " + TableName

        If Command.ExecuteScalar() Is Nothing OrElse Command.ExecuteScalar Is System.DBNull.Value Then
            nextID = 0
        Else
            nextID = Long.Parse(CType(Command.ExecuteScalar, String))
        End If

        Return nextID
    End Function

    ''' <summary>
    ''' Base function to get a datatable from the sql sent.
    ''' </summary>
    Protected Function GetDataTable(ByVal SQLString As String) As DataTable
        ' Fill loads every row the SQL returns into a new DataTable. The connection is opened
        ' before Fill, so the adapter leaves it open and the Finally block closes it.
        Dim returnTable As New DataTable
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Conn.Open()
        Dim adapter As SqlDataAdapter
        Try
            adapter = New SqlDataAdapter(SQLString, Conn)
            adapter.Fill(returnTable)
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            adapter.Dispose()
            Conn.Dispose()
        End Try


        Conn.Close()
        adapter.Dispose()
        Conn.Dispose()

        Return returnTable
    End Function

    ''' <summary>
    ''' Base function to get a datatable from the sql sent.
    ''' </summary>
    Protected Function GetDataTable(ByVal SQLString As String, ByVal TimeOut As Integer) As DataTable
        Dim returnTable As New DataTable
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Conn.Open()
        Dim adapter As SqlDataAdapter
        Try
            adapter = New SqlDataAdapter(SQLString, Conn)
            ' CommandTimeout is in seconds and applies only to this select; 0 lets the query run
            ' with no time limit.
            adapter.SelectCommand.CommandTimeout = TimeOut
            adapter.Fill(returnTable)
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            adapter.Dispose()
            Conn.Dispose()
        End Try


        Conn.Close()
        adapter.Dispose()
        Conn.Dispose()

        Return returnTable
    End Function

    ''' <summary>
    ''' Base function to get a datatable from the sql sent.
    ''' </summary>
    Protected Function GetDataTable(ByVal SQLString As String, ByVal Command As SqlCommand) As DataTable
        ' The adapter wraps the caller's command. Fill opens that command's connection if it is
        ' closed and closes it again afterwards; if the connection is already open, Fill leaves it
        ' open for the caller.
        Dim returnTable As New DataTable

        Dim adapter As SqlDataAdapter
        Try
            Command.CommandText = SQLString
            adapter = New SqlDataAdapter(Command)
            adapter.Fill(returnTable)
        Catch ex As Exception
            Throw ex
        Finally
            adapter.Dispose()
        End Try

        Return returnTable
    End Function

#End Region

#Region "DBManagerCommonDataTypeFunctions"
    ''' <summary>
    ''' Nothing and DBNull both display as an empty string. Any other value is shown by ToString
    ''' with the ends trimmed, so "  abc " becomes "abc".
    ''' </summary>
    Public Shared Function FormatUIString(ByVal Value As Object) As String
        Dim returnString As String

        If Value Is Nothing Then
            returnString = ""
        ElseIf Value Is DBNull.Value Then
            returnString = ""
        Else
            returnString = Value.ToString.Trim
        End If

        Return returnString
    End Function

    ''' <summary>
    ''' Formats with the VB Format function, then turns backticks back into apostrophes, reversing
    ''' the apostrophe-to-backtick swap FormatSQLString makes on write. A stored "O`Brien" therefore
    ''' displays as "O'Brien".
    ''' </summary>
    Public Shared Function FormatUIString(ByVal Value As Object, ByVal FormatString As String) As String
        Dim returnString As String

        If Value Is Nothing Then
            returnString = ""
        ElseIf Value Is DBNull.Value Then
            returnString = ""
        Else
            returnString = Format(Value, FormatString).Replace("`", "'").Trim
        End If

        Return returnString
    End Function

    ''' <summary>
    ''' Returns NullFormatString untouched for Nothing or DBNull. For example,
    ''' FormatUIString(DBNull.Value, "N2", "-") gives "-". Other values are formatted,
    ''' backtick-restored and trimmed as in the overload above.
    ''' </summary>
    Public Shared Function FormatUIString(ByVal Obj As Object, ByVal FormatString As String, ByVal NullFormatString As String) As String
        Dim UIString As String

        If Obj Is System.DBNull.Value OrElse Obj Is Nothing Then
            UIString = NullFormatString
        Else
            If Obj Is DBNull.Value Then
                UIString = NullFormatString
            Else
                UIString = Format(Obj, FormatString).Replace("`", "'").Trim
            End If
        End If

        Return UIString
    End Function

    ''' <summary>
    ''' Used to return an SqlFormated Value.
    ''' </summary>
    Public Shared Function FormatSQLString(ByVal Value As Object) As Object
        ' Produces text to paste straight into SQL. The return type is Object, but the value is
        ' always a String. Nothing, DBNull and "" become the unquoted keyword NULL. Enums become
        ' their numeric value, strings are quoted, dates are quoted or NULL, Booleans become 1 or
        ' 0, and anything else uses invariant-culture text.
        Dim returnString As String = "NULL"

        If Value Is Nothing Then
            returnString = "NULL"
        ElseIf Value Is DBNull.Value Then
            returnString = "NULL"
        ElseIf Value.ToString = "" Then
            returnString = "NULL"
        Else
            Dim t As Type = Value.GetType()
            If t.IsEnum Then
                ' An enum is written as its underlying number, so a member whose value is 3 is
                ' stored as 3 rather than by name.
                returnString = CType(Value, Integer).ToString
            Else
                If t Is Type.GetType("System.String") Then
                    ' Inside the quotes, each apostrophe becomes a backtick and each double quote
                    ' becomes two backticks, so the value cannot close the SQL literal. For
                    ' example, "O'Neil " becomes 'O`Neil'. FormatUIString undoes the apostrophe
                    ' swap when the value is shown.
                    returnString = "'" & Value.ToString.Replace("'", "`").Replace("""", "``").Trim & "'"
                ElseIf t Is Type.GetType("System.DateTime") Then

                    ' Years at or below 1900 or at or above 2300, and the two listed end-of-year
                    ' dates, are written as NULL. This covers the 1800 sentinel from
                    ' GetDateNullValue and Cast, and the DateTime.MinValue that
                    ' FormatLoadEntitieDate uses.
                    If CType(Value, DateTime).Year <= 1900 OrElse CType(Value, DateTime).Year >= 2300 OrElse Format(CType(Value, DateTime), "MM/dd/yyyy") = "12/31/2139" OrElse Format(CType(Value, DateTime), "MM/dd/yyyy") = "12/31/2039" Then
                        returnString = "NULL"
                    ElseIf Value = New Date(0) Then
                        returnString = "NULL"
                    ElseIf Value = New Date(100, 1, 1) Then
                        returnString = "NULL"
                    ElseIf Value = New Date(1800, 1, 1) Then
                        returnString = "NULL"
                    Else
                        ' Other dates are written quoted as year-month-day with a 24-hour time, so
                        ' SQL Server reads them the same way whatever the server's day/month
                        ' order.
                        returnString = "'" & Format(Value, "yyyy-MM-dd HH:mm:ss") & "'"
                    End If

                ElseIf t Is Type.GetType("System.Boolean") Then
                    ' The Integer 1 or 0 is stored in the String variable, so True is written as
                    ' the literal 1 and False as 0, which suits a bit column.
                    If CType(Value, Boolean) Then
                        returnString = 1
                    Else
                        returnString = 0
                    End If
                Else
                    ' Numbers and other types are converted with the invariant culture, so 12.5 is
                    ' always written as 12.5 with a point, whatever the machine's regional
                    ' settings.
                    returnString = System.Convert.ToString(Value, System.Globalization.CultureInfo.InvariantCulture)
                End If
            End If
        End If

        Return returnString
    End Function

    ''' <summary>
    ''' Returns True when Open succeeds and False for any exception, so a bad connection string and
    ''' an unreachable server give the same answer.
    ''' </summary>
    Public Shared Function TestDataBaseConnection(ByVal ConnectionString As String) As Boolean
        Dim Connection As SqlConnection = New SqlConnection(ConnectionString)
        Try
            Connection.Open()
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Only DBNull is replaced, by ""; any other value is cast to String and trimmed.
    ''' </summary>
    Public Function FormatLoadEntitieString(ByVal Value As Object) As String
        If Value Is DBNull.Value Then
            Value = ""
        End If

        Return CType(Value, String).Trim
    End Function

    ''' <summary>
    ''' A NULL bit maps to 1, the same as True, and False maps to 0. The comparison with True is
    ''' late-bound, because Value is an Object.
    ''' </summary>
    Public Function FormatLoadEntitieBoolean(ByVal Value As Object) As Integer
        If Value Is DBNull.Value Then
            Value = 1
        Else
            If Value = True Then
                Value = 1
            Else
                Value = 0
            End If
        End If

        Return CType(Value, Integer)
    End Function

    ''' <summary>
    ''' A NULL becomes the -1 integer sentinel from GetIntegerNullValue.
    ''' </summary>
    Public Function FormatLoadEntitieInteger(ByVal Value As Object) As Integer
        If Value Is DBNull.Value Then
            Value = -1
        End If

        Return CType(Value, Integer)
    End Function

    ''' <summary>
    ''' A NULL becomes 0, so a missing value cannot be told apart from a stored zero.
    ''' </summary>
    Public Function FormatLoadEntitieDouble(ByVal Value As Object) As Double
        If Value Is DBNull.Value Then
            Value = 0
        End If

        Return CType(Value, Double)
    End Function

    ''' <summary>
    ''' A NULL becomes New Date(0), which is DateTime.MinValue in year 1. FormatSQLString writes
    ''' that back as NULL because of its year check.
    ''' </summary>
    Public Function FormatLoadEntitieDate(ByVal Value As Object) As Date
        If Value Is DBNull.Value Then
            Value = New Date(0)
        End If

        Return CType(Value, Date)
    End Function

#End Region

    ''' <summary>
    ''' Non-null values go through Convert.ChangeType with the current culture, and strings are also
    ''' trimmed. A null gives Nothing when IsNullable is set. Otherwise it gives a sentinel by
    ''' target type: 1 January 1800 for DateTime, "" for String, False for Boolean, and -1 for
    ''' everything else. So Cast(DBNull.Value, TypeCode.Int32) gives -1. In VB, assigning the
    ''' nullable Nothing to an Integer property stores 0.
    ''' </summary>
    Public Shared Function Cast(ByVal Expression As Object, ByVal ExpectedType As TypeCode, Optional ByVal IsNullable As Boolean = False) As Object
        Dim returnValue As Object

        If Not Expression Is Nothing AndAlso Not Expression Is DBNull.Value Then
            returnValue = Convert.ChangeType(Expression, ExpectedType)

            If ExpectedType = TypeCode.String Then
                returnValue = returnValue.ToString.Trim()
            End If
        Else
            If IsNullable Then
                returnValue = Nothing
            Else
                If ExpectedType = TypeCode.DateTime Then
                    returnValue = New Date(1800, 1, 1)
                ElseIf ExpectedType = TypeCode.String Then
                    returnValue = ""
                ElseIf ExpectedType = TypeCode.Boolean Then
                    returnValue = False
                Else
                    ' The -1 is a boxed Integer even when Decimal or Double was requested, so it
                    ' is widened when assigned to such a property, as with Amount in
                    ' LoadOrderLineAdjustment.
                    returnValue = -1
                End If
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' To be used on LoadEntity() functions.
    ''' </summary>
    Public Sub SetValue(ByRef [Property] As Object, ByVal Value As Object)
        ' The property's current value decides the type, so GetType needs that value to be
        ' non-Nothing. Reference types, including String, are rejected. For a value type with a
        ' null Value, DateTime gets the 1800 sentinel, Boolean gets False, and other types get
        ' Nothing, which becomes the type's default when copied back through ByRef.
        Dim t As Type = [Property].GetType()

        If t.IsClass Then
            Throw New Exception("SetValue() function cannot be used for properties Class type.")
        Else
            If Value Is Nothing OrElse Value Is DBNull.Value Then
                Select Case Type.GetTypeCode(t)
                    Case TypeCode.DateTime
                        [Property] = New Date(1800, 1, 1)
                    Case TypeCode.Boolean
                        [Property] = False
                    Case Else
                        [Property] = Nothing
                End Select
            Else
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies each public property of the source onto the target property that has the same name
    ''' and the same type name, found by FindEqualsProperty. For example, a source with Id As
    ''' Integer and Name As String, copied to a target with Id As Long and Name As String, copies
    ''' only Name. Unmatched properties are skipped, and a matching target property without a setter
    ''' makes SetValue throw.
    ''' </summary>
    Public Shared Sub FillFromThinObject(ByVal ThinObject As Object, ByRef ResultantObject As Object)
        Dim ThinObjectType As Type = ThinObject.GetType
        Dim ResultantObjectType As Type = ResultantObject.GetType

        Dim ThinProperties As PropertyInfo() = ThinObjectType.GetProperties
        Dim ResultantProperties As PropertyInfo() = ResultantObjectType.GetProperties

        For Each ThinProperty As PropertyInfo In ThinProperties
            Dim tempObjProp As PropertyInfo
            tempObjProp = FindEqualsProperty(ThinProperty, ResultantProperties)

            If Not tempObjProp Is Nothing Then
                Dim tempObjVal As Object = ThinProperty.GetValue(ThinObject, Nothing)
                tempObjProp.SetValue(ResultantObject, tempObjVal, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Linear search that returns the first property whose type name and name both match exactly
    ''' (case-sensitive), or Nothing when none does.
    ''' </summary>
    Private Shared Function FindEqualsProperty(ByVal ObjectProperty As PropertyInfo, ByVal PropertiesCollection As PropertyInfo()) As PropertyInfo
        Dim tempObjProp As PropertyInfo

        For Each tempObjProp In PropertiesCollection
            If tempObjProp.PropertyType.ToString = ObjectProperty.PropertyType.ToString And tempObjProp.Name = ObjectProperty.Name Then
                Return tempObjProp
            End If
        Next

        Return Nothing
    End Function

#Region "Object Diff Function"
    Public Function GetDifferences(ByVal OldThinObject As Object, ByVal NewThinObject As Object)
        Dim difference As Object
        Dim OldThinObjectType As Type = OldThinObject.GetType
        Dim NewThinObjectType As Type = NewThinObject.GetType

        Dim OldThinObjectProp As PropertyInfo() = OldThinObjectType.GetProperties
        Dim NewThinObjectProp As PropertyInfo() = NewThinObjectType.GetProperties

        Dim Ind As Integer

        For Each singleProp As PropertyInfo In OldThinObjectProp

            Dim IsPrimitiveNewAuctionReportStatus As Boolean = NewThinObjectProp(Ind).DeclaringType.IsPrimitive
            Dim IsValueType As Boolean = NewThinObjectProp(Ind).DeclaringType.IsValueType

            Dim IsPrimitiveOldAuctionReportStatus As Boolean = OldThinObjectProp(Ind).DeclaringType.IsPrimitive
            Dim IsClass As Boolean = OldThinObjectProp(Ind).DeclaringType.IsPrimitive

            If Not IsPrimitiveOldAuctionReportStatus Then
                Dim Value As Object = singleProp.GetValue(OldThinObject, Nothing)
            End If

            Ind += 1
        Next

        Return difference
    End Function
#End Region


    ''' <summary>
    ''' Looks up the module by the text of its enum member name, quoted through FormatSQLString. A
    ''' missing row or a NULL IsGlobal gives False. A bit value converts to the text "True" or
    ''' "False", which Boolean.Parse accepts.
    ''' </summary>
    Public Function IsGlobalModule(ByVal ModuleName As JalriNoModule) As Boolean
        Dim sql As String = ""
        sql = " SELECT IsGlobal FROM tblJalriNoModules " & _
        " WHERE Name = " + FormatSQLString(ModuleName.ToString)

        Dim o As Object = GetScalar(sql)
        If o Is Nothing Then
            Return False
        ElseIf o Is DBNull.Value Then
            Return False
        Else
            Return Boolean.Parse(CType(o, String))
        End If
    End Function


    ''' <summary>
    ''' The returned range runs Sunday to Saturday and keeps the time of day of WeekDate. WeekNumber
    ''' is computed only when the caller passes something other than the default -1. It uses Monday
    ''' as the first day of the week, unlike the Sunday-based range.
    ''' </summary>
    Public Shared Sub GetFirstAndLastDayOfWeek(ByVal WeekDate As Date, ByRef FirstDayOfWeek As Date, ByRef LastDayOfWeek As Date, Optional ByRef WeekNumber As Integer = -1)
        If Not WeekNumber = -1 Then
            WeekNumber = DatePart(DateInterval.WeekOfYear, WeekDate, Microsoft.VisualBasic.FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1)
        End If
        ' Weekday runs from 1 for Sunday to 7 for Saturday. For a Wednesday, Day is 4, so
        ' FirstDayOfWeek is 3 days earlier (Sunday) and LastDayOfWeek is 3 days later (Saturday).
        Dim Day As Integer = DatePart(DateInterval.Weekday, WeekDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        FirstDayOfWeek = WeekDate.Subtract(New TimeSpan(Day - 1, 0, 0, 0))
        LastDayOfWeek = WeekDate.AddDays(7 - Day)
    End Sub
    ''' <summary>
    ''' Returns the Connection String from the GlobalCompany
    ''' </summary>
    Public Function GetConnectionString(ByVal GlobalCompanyId As Integer) As String
        ' Reads the company's stored connection string from tblGlobalCompanies through ConnString.
        ' The conversion of the scalar to String happens inside the Try, so a missing row gives
        ' Nothing, and a query error or a NULL value that cannot become a String also returns
        ' Nothing.
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = "SELECT ConnString FROM tblGlobalCompanies WHERE GlobalCompanyId = " & GlobalCompanyId.ToString
        Try
            Return Command.ExecuteScalar()
        Catch
            Return Nothing
        Finally
            Conn.Close()
            Command.Dispose()
        End Try

    End Function

#Region "Event Log"
    ''' <summary>
    ''' Returns the recipient for the id, or Nothing when there is no such row or anything fails.
    ''' Exit Function returns the function's unassigned result, which is Nothing, and Finally still
    ''' closes the reader and connection.
    ''' </summary>
    Public Function GetEventLogRecipient(ByVal EvenLogRecipientId As Integer) As EventLogRecipient

        Dim parameter As New EventLogRecipient

        'Connection to SQL
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SQLString As String = "SELECT *  FROM tblEventLogRecipients  WHERE EventLogRecipientId=" & EvenLogRecipientId.ToString

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLString
        Try
            Reader = Command.ExecuteReader
            If Reader.Read Then
                parameter = LoadEventLogRecipient(Reader)
            Else
                parameter = Nothing
                Exit Function
            End If
        Catch
            parameter = Nothing
            Exit Function
        Finally
            If Not Reader Is Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        Return parameter
    End Function

    ''' <summary>
    ''' Same lookup, keyed by name and passed as a parameter; a Nothing name is searched as the
    ''' empty string. SaveEventLogItem(RecipientName, ...) uses it to decide whether to create a
    ''' recipient.
    ''' </summary>
    Public Function GetEventLogRecipientByName(ByVal Name As String) As EventLogRecipient

        Dim parameter As New EventLogRecipient

        'Connection to SQL
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SQLString As String = "SELECT *  FROM tblEventLogRecipients  WHERE Name=@Name"

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLString
        Command.Parameters.AddWithValue("@Name", If(Name, ""))
        Try
            Reader = Command.ExecuteReader
            If Reader.Read Then
                parameter = LoadEventLogRecipient(Reader)
            Else
                parameter = Nothing
                Exit Function
            End If
        Catch
            parameter = Nothing
            Exit Function
        Finally
            If Not Reader Is Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        Return parameter
    End Function

    ''' <summary>
    ''' Returns every recipient. Any failure returns Nothing instead of a partial list, so callers
    ''' must tell Nothing apart from an empty list.
    ''' </summary>
    Public Function GetEventLogRecipients() As List(Of EventLogRecipient)

        Dim List As New List(Of EventLogRecipient)

        'Connection to SQL
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SQLString As String = "SELECT * FROM tblEventLogRecipients "

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLString

        Try

            Reader = Command.ExecuteReader
            While Reader.Read
                List.Add(LoadEventLogRecipient(Reader))
            End While

        Catch
            List = Nothing
            Exit Function
        Finally
            If Not Reader Is Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        Return List
    End Function

    ''' <summary>
    ''' Single-item lookup with the same Nothing-on-no-row-or-error contract as
    ''' GetEventLogRecipient.
    ''' </summary>
    Private Function GetEventLogItem(ByVal EventLogItemId As Integer) As EventLogItem

        Dim parameter As New EventLogItem

        'Connection to SQL
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SQLString As String = "SELECT *  FROM tblEventLogItems  WHERE EventLogItemId = " & EventLogItemId.ToString

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLString
        Try
            Reader = Command.ExecuteReader
            If Reader.Read Then
                parameter = LoadEventLogItem(Reader)
            Else
                parameter = Nothing
                Exit Function
            End If
        Catch
            parameter = Nothing
            Exit Function
        Finally
            If Not Reader Is Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        Return parameter
    End Function

    ''' <summary>
    ''' Loads all items. LoadEventLogItem runs a separate recipient query on a new connection for
    ''' each row while this reader is still open.
    ''' </summary>
    Private Function GetEventLogItems() As List(Of EventLogItem)

        Dim List As New List(Of EventLogItem)

        'Connection to SQL
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SQLString As String = "SELECT *  FROM tblEventLogItems "

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLString
        Try

            Reader = Command.ExecuteReader
            While Reader.Read
                List.Add(LoadEventLogItem(Reader))
            End While

        Catch
            List = Nothing
            Exit Function
        Finally
            If Not Reader Is Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        Return List
    End Function

    ''' <summary>
    ''' NULL columns follow Cast's sentinels: a missing id becomes -1 and a missing name becomes "".
    ''' </summary>
    Private Function LoadEventLogRecipient(ByVal DataReader As IDataReader) As EventLogRecipient
        Dim parameter As New EventLogRecipient

        parameter.Id = Cast(DataReader("EventLogRecipientId"), TypeCode.Int32)
        parameter.Name = Cast(DataReader("Name"), TypeCode.String)

        Return parameter
    End Function

    ''' <summary>
    ''' The recipient is fetched by its own query for each row. If that recipient row is missing,
    ''' the property is left as Nothing.
    ''' </summary>
    Private Function LoadEventLogItem(ByVal DataReader As IDataReader) As EventLogItem
        Dim parameter As New EventLogItem
        parameter.Id = Cast(DataReader("EventLogItemId"), TypeCode.Int32)
        parameter.EventLogRecipient = GetEventLogRecipient(DataReader("EventLogRecipientId"))
        parameter.EventType = Cast(DataReader("EventType"), TypeCode.Int32)

        ' A NULL LogDateTime becomes the 1800 sentinel, and below, a NULL Read becomes False.
        parameter.LogDateTime = Cast(DataReader("LogDateTime"), TypeCode.DateTime)
        parameter.User = Cast(DataReader("User"), TypeCode.String)
        parameter.Category = Cast(DataReader("Category"), TypeCode.String)
        parameter.Source = Cast(DataReader("Source"), TypeCode.String)
        parameter.Message = Cast(DataReader("Message"), TypeCode.String)
        parameter.Read = Cast(DataReader("Read"), TypeCode.Boolean)
        parameter.Entity = Cast(DataReader("Entity"), TypeCode.String)
        parameter.Value = Cast(DataReader("Value"), TypeCode.String)

        Return parameter
    End Function

#End Region

    ''' <summary>
    ''' An Id of -1 means the item is new: it is inserted, and the generated identity is read back
    ''' into Id. Any other Id updates that row. The object passed in is changed in place and
    ''' returned. On failure the exception is rethrown, so the caller never receives the Nothing set
    ''' in the Catch. EventLogRecipient must be set, because its Id is read unguarded.
    ''' </summary>
    Public Function SaveEventLogItem(ByVal EventLogItem As EventLogItem) As EventLogItem


        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Err As Boolean = False
        Dim SQLString As String

        Conn.Open()
        Command.Connection = Conn

        Try
            If EventLogItem.Id = -1 Then
                SQLString = "INSERT INTO tblEventLogItems (" & _
                                              "EventLogRecipientId," & _
                                                "EventType," & _
                                                "LogDateTime," & _
                                                 "[User]," & _
                                                  "Category," & _
                                                "Source," & _
                                                 "Entity," & _
                                                 "Value," & _
                                                 "Message" & _
                                                ") VALUES (" & _
                                             FormatSQLString(EventLogItem.EventLogRecipient.Id) & ", " & _
                                             FormatSQLString(EventLogItem.EventType) & ", " & _
                                             FormatSQLString(EventLogItem.LogDateTime) & ", " & _
                                             FormatSQLString(EventLogItem.User) & ", " & _
                                             FormatSQLString(EventLogItem.Category) & ", " & _
                                             FormatSQLString(EventLogItem.Source) & ", " & _
                                             FormatSQLString(EventLogItem.Entity) & "," & _
                                             FormatSQLString(EventLogItem.Value) & "," & _
                                             FormatSQLString(EventLogItem.Message) & ")"

                Command.CommandText = SQLString
                Command.ExecuteNonQuery()
                ' @@IDENTITY holds the last identity value created on this connection, so it has
                ' to run on the same open connection right after the insert.
                Command.CommandText = "SELECT @@IDENTITY"
                ' @@IDENTITY comes back as a Decimal and is converted implicitly into the Id
                ' property.
                EventLogItem.Id = Command.ExecuteScalar

            Else
                SQLString = "UPDATE tblEventLogItems SET  " & _
                                       "EventLogRecipientId=" & FormatSQLString(EventLogItem.EventLogRecipient.Id) & _
                                       ", EventType=" & FormatSQLString(EventLogItem.EventType) & _
                                       ", LogDateTime=" & FormatSQLString(EventLogItem.LogDateTime) & _
                                       ", [User]=" & FormatSQLString(EventLogItem.User) & _
                                       ", Category=" & FormatSQLString(EventLogItem.Category) & _
                                       ", Source=" & FormatSQLString(EventLogItem.Source) & _
                                       ", Entity=" & FormatSQLString(EventLogItem.Entity) & _
                                       ", Value=" & FormatSQLString(EventLogItem.Value) & _
                                       ", Message=" & FormatSQLString(EventLogItem.Message) & _
                                       " WHERE EventLogItemId = " & EventLogItem.Id.ToString
                Command.CommandText = SQLString
                Command.ExecuteNonQuery()
            End If


        Catch ex As Exception
            EventLogItem = Nothing
            Throw (ex)

        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try
        Return EventLogItem
    End Function

    ''' <summary>
    ''' Finds the recipient by name or creates it, attaches it to the item and saves the item. The
    ''' result is always Nothing. Callers read the new Id from the EventLogItem they passed in,
    ''' which the inner SaveEventLogItem updates in place.
    ''' </summary>
    Public Function SaveEventLogItem(ByVal RecipientName As String, ByVal EventLogItem As EventLogItem) As EventLogRecipient
        Dim EventLogRecipient As EventLogRecipient = GetEventLogRecipientByName(RecipientName)
        If EventLogRecipient Is Nothing Then
            EventLogRecipient = New EventLogRecipient
            EventLogRecipient.Name = RecipientName
            EventLogRecipient = SaveEventLogRecipient(EventLogRecipient)
        End If

        EventLogItem.EventLogRecipient = EventLogRecipient
        EventLogItem = SaveEventLogItem(EventLogItem)
        Return Nothing
    End Function

    ''' <summary>
    ''' Recipient ids are assigned here rather than by the database. An Id of -1 takes GetNextID's
    ''' MAX + 1, read on a separate connection before the insert. For example, existing ids 0 to 4
    ''' give 5, and an empty table gives the first recipient Id 0.
    ''' </summary>
    Public Function SaveEventLogRecipient(ByVal EventLogRecipient As EventLogRecipient) As EventLogRecipient


        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Err As Boolean = False
        Dim SQLString As String

        Conn.Open()
        Command.Connection = Conn

        Try
            If EventLogRecipient.Id = -1 Then
                EventLogRecipient.Id = GetNextID("tblEventLogRecipients", "EventLogRecipientId")
                SQLString = "INSERT INTO tblEventLogRecipients (" & _
                                             "EventLogRecipientId," & _
                                              "Name" & _
                                                ") VALUES (" & _
                                             FormatSQLString(EventLogRecipient.Id) & "," & _
                                              FormatSQLString(EventLogRecipient.Name) & ")"
                Command.CommandText = SQLString
                Command.ExecuteNonQuery()

            Else
                SQLString = "UPDATE tblEventLogRecipients SET Name=" & FormatSQLString(EventLogRecipient.Name) & _
                                       " WHERE EventLogRecipientId=" & EventLogRecipient.Id.ToString
                Command.CommandText = SQLString
                Command.ExecuteNonQuery()
            End If


        Catch ex As Exception
            EventLogRecipient = Nothing
            Throw (ex)

        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try
        Return EventLogRecipient
    End Function

    ''' <summary>
    ''' Convert.ToInt16 turns True into 1 and False into 0 for the [Read] column, which only this
    ''' item's row receives.
    ''' </summary>
    Public Sub UpdateEventLogItems(ByVal EventLogItemId As Integer, ByVal Read As Boolean)
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim sql As String = ""

        Conn.Open()
        Command.Connection = Conn
        Try
            sql += " UPDATE tblEventLogItems "
            sql += " SET [Read] = " + Convert.ToInt16(Read).ToString
            sql += " WHERE "
            sql += " EventLogItemId = " + EventLogItemId.ToString + " "

            Command.CommandText = sql
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a single batch of SQL statements for one page. It copies the filtered, ordered rows
    ''' into a temp table whose identity IndexId records their order, stores the total match count
    ''' on the page's first row, selects that page's IndexId range, and drops the temp table.
    ''' GetDataTable runs the batch on this method's command so that the date and read parameters go
    ''' with it.
    ''' </summary>
    Public Function GetEventLogItems(ByVal listRecipient As List(Of String), ByVal listEventLogType As List(Of String), ByVal LogDateTimeTo As String, ByVal LogDateTimeFrom As String, ByVal SortBy As String, ByVal SortMode As String, _
                                     ByVal txtSearch As String, ByVal Read As String, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, DateFromTime As String, DateToTime As String) As DataTable

        Dim sql As String = ""

        Dim EventLogRecipientId As String = ""
        For Each item In listRecipient
            ' Each id is parsed as an Integer before it joins the list, so only numbers reach the
            ' IN clause, and a non-numeric entry throws. The list must hold at least one item; an
            ' empty one makes the Substring below get length -1. For example, "3" and "5" give
            ' "3,5".
            EventLogRecipientId = EventLogRecipientId + Integer.Parse(item.ToString).ToString + ","
        Next
        EventLogRecipientId = EventLogRecipientId.Substring(0, EventLogRecipientId.Length - 1)

        Dim EventType As String = ""
        For Each item In listEventLogType
            EventType = EventType + Integer.Parse(item.ToString).ToString + ","
        Next
        ' A list holding only "-1" gives the text "-1", which the IN filters below treat as "no
        ' filter".
        EventType = EventType.Substring(0, EventType.Length - 1)

        ' IndexId is IDENTITY(1, 1), so rows are numbered in insert order. That order follows the
        ' ORDER BY that BuildOrderBy appends to the INSERT...SELECT, so IndexId is the row's
        ' position in the sorted result.
        sql += " CREATE TABLE #tempTblEventLogItems (IndexId int IDENTITY (1, 1) NOT NULL, TotalItems int NULL, "
        sql += " [EventLogItemId] [int], "
        sql += " [EventLogRecipientId] [int], "
        sql += " [Name] [varchar] (50), "
        sql += " [EventType] [int], "
        sql += " [LogDateTime] [smalldatetime], "
        sql += " [User] [varchar] (100), "
        sql += " [Category] [varchar] (100), "
        sql += " [Source] [varchar] (100), "
        sql += " [Message] [varchar] (2000), "
        sql += " [Read] [varchar] (100), "
        sql += " [Entity] [varchar] (100), "
        sql += " [Value] [varchar] (100) "
        sql += " ) "

        sql += " INSERT INTO #tempTblEventLogItems"
        sql += " SELECT "
        sql += " NULL AS TotalItems,"
        sql += " [EventLogItemId], "
        sql += " [t1].[EventLogRecipientId], "
        sql += " [t2].[Name], "
        sql += " [EventType], "
        ' LogDateTime is passed through the database's time-zone offset function and cast to
        ' smalldatetime, so the page shows adjusted times to the minute.
        sql += " CAST(dbo.GetDateApplyingOffsetTimeZone([LogDateTime]) as smalldatetime), "
        sql += " [User], "
        sql += " [Category], "
        sql += " [Source], "
        sql += " [Message], "
        sql += " [Read], "
        sql += " [Entity], "
        sql += " [Value] "
        sql += " FROM tblEventLogItems t1 "
        sql += " INNER JOIN tblEventLogRecipients t2 ON t1.EventLogRecipientId = t2.EventLogRecipientId "
        sql += " WHERE 1=1 "

        ' The first filter compares whole days only, on the raw stored LogDateTime. The later
        ' filter compares full date-times on the adjusted values, so a row must pass both.
        sql += " AND CAST(LogDateTime as date) >= CAST(@DateFrom as date)"

        sql += IIf(LogDateTimeTo <> "", " AND CAST(LogDateTime as date) <= CAST(@DateTo as date)", "")

        ' A single "-1" means all event types, and the recipient filter below follows the same
        ' rule.
        sql += IIf(EventType <> "-1", " AND EventType IN (" & EventType & ")", "")

        sql += IIf(EventLogRecipientId <> "-1", " AND [t1].[EventLogRecipientId] IN (" & EventLogRecipientId & ")", "")

        ' "-1" means any read state; any other value is compared through the @Read parameter.
        sql += IIf(Read <> "-1", " AND [Read] = @Read", "")

        If txtSearch.CompareTo("") <> 0 Then
            ' Doubling apostrophes keeps the search text inside the quoted LIKE literal. Any % or
            ' _ typed by the user still act as LIKE wildcards.
            Dim searchText As String = txtSearch.Replace("'", "''")
            sql += " AND "
            sql += " ("
            sql += " [User] LIKE '%" + searchText + "%' OR"
            sql += " Source LIKE '%" + searchText + "%' OR"
            sql += " Category LIKE '%" + searchText + "%' OR"
            sql += " [Message] LIKE '%" + searchText + "%' OR"
            sql += " Entity LIKE '%" + searchText + "%' OR"
            sql += " Value LIKE '%" + searchText + "%' "
            sql += " ) "
        End If

        ' BuildOrderBy checks SortBy and SortMode before they are added, and this ORDER BY sets
        ' the IndexId numbering.
        sql += BuildOrderBy(SortBy, SortMode)

        sql += " UPDATE #tempTblEventLogItems SET "
        sql += " TotalItems = (SELECT MAX(IndexId) FROM #tempTblEventLogItems) "
        ' MAX(IndexId) equals the number of matched rows and is written only on the page's first
        ' row. For PageNumber 3 and ItemsPerPage 20 that is IndexId 41. A page past the end
        ' updates no row.
        sql += " WHERE IndexId = " + ((((PageNumber - 1) * ItemsPerPage) + 1).ToString)

        sql += " SELECT * FROM #tempTblEventLogItems WHERE "

        sql += " LogDateTime >= @DateFrom"

        ' The second date check uses the time-of-day parts sent in the parameters, against the
        ' adjusted times in the temp table.
        sql += IIf(LogDateTimeTo <> "", " AND LogDateTime <= @DateTo", "")

        ' Page bounds are (P - 1) * N + 1 through (P - 1) * N + N. PageNumber 3 with 20 items per
        ' page selects IndexId 41 to 60, and PageNumber 1 selects 1 to N.
        sql += " AND IndexId >= " & (((PageNumber - 1) * ItemsPerPage) + 1).ToString
        sql += " AND IndexId <= " & (((PageNumber - 1) * ItemsPerPage) + ItemsPerPage).ToString

        sql += " DROP TABLE #tempTblEventLogItems"

        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Conn.Open()
        Command.Connection = Conn
        ' The date and time texts are joined with a space and sent as a string parameter, which
        ' SQL Server converts where the batch casts or compares it.
        Command.Parameters.AddWithValue("@DateFrom", LogDateTimeFrom + " " & DateFromTime.ToString)
        If LogDateTimeTo <> "" Then
            Command.Parameters.AddWithValue("@DateTo", LogDateTimeTo + " " & DateToTime.ToString)
        End If
        If Read <> "-1" Then
            Command.Parameters.AddWithValue("@Read", If(Read, ""))
        End If
        Try
            ' The Return inside the Try runs GetDataTable to completion before Finally closes the
            ' connection. Because the connection is already open, the adapter's Fill leaves it
            ' open for this Finally to close.
            Return GetDataTable(sql, Command)
        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads one recipient's items logged at or after StartDate, using typed parameters. The
    ''' 360-second timeout replaces SqlCommand's default for this query.
    ''' </summary>
    Public Function GetEventLogItems(ByVal EventLogRecipient As EventLogRecipient, ByVal StartDate As Date) As List(Of EventLogItem)

        Dim List As New List(Of EventLogItem)

        'Connection to SQL
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SQLString As String = "SELECT * FROM tblEventLogItems WHERE EventLogRecipientId = @EventLogRecipientId AND LogDateTime >= @StartDate "

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLString
        Command.CommandTimeout = 360
        Command.Parameters.Add(New SqlParameter("@StartDate", StartDate))
        Command.Parameters.Add(New SqlParameter("@EventLogRecipientId", EventLogRecipient.Id))
        Try
            Reader = Command.ExecuteReader
            While Reader.Read
                List.Add(LoadEventLogItem(Reader))
            End While

        Catch
            List = Nothing
            Exit Function
        Finally
            If Not Reader Is Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
        Return List
    End Function

    ''' <summary>
    ''' Unpaged version of the filtered list. It compares raw, unadjusted LogDateTime values and has
    ''' no text search or read filter. The same rules apply: non-empty numeric lists, and "-1" for
    ''' no filter.
    ''' </summary>
    Public Function GetEventLogItems(ByVal listRecipient As List(Of String), ByVal listEventLogType As List(Of String), ByVal LogDateTimeTo As String, ByVal LogDateTimeFrom As String, ByVal SortBy As String, ByVal SortMode As String) As List(Of EventLogItem)

        Dim List As New List(Of EventLogItem)
        Dim sql As String

        'Connection to SQL
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim General1 As String = "SELECT *  FROM tblEventLogItems " & _
                                  " WHERE LogDateTime >= @DateFrom " & _
                                  IIf(LogDateTimeTo <> "", " AND LogDateTime <= @DateTo", "")


        Dim EventLogRecipientId As String = ""
        For Each item In listRecipient
            EventLogRecipientId = EventLogRecipientId + Integer.Parse(item.ToString).ToString + ","
        Next
        EventLogRecipientId = EventLogRecipientId.Substring(0, EventLogRecipientId.Length - 1)

        Dim EventType As String = ""
        For Each item In listEventLogType
            EventType = EventType + Integer.Parse(item.ToString).ToString + ","
        Next
        EventType = EventType.Substring(0, EventType.Length - 1)

        sql = General1 & _
              IIf(EventType <> "-1", " AND EventType IN (" & EventType & ")", "") & _
              IIf(EventLogRecipientId <> "-1", " AND EventLogRecipientId IN (" & EventLogRecipientId & ")", "") & _
              BuildOrderBy(SortBy, SortMode)

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = sql
        ' " 00:00" and " 23:59" are appended so the range covers the whole From day and the To day
        ' up to 23:59.
        Command.Parameters.AddWithValue("@DateFrom", LogDateTimeFrom & " 00:00")
        If LogDateTimeTo <> "" Then
            Command.Parameters.AddWithValue("@DateTo", LogDateTimeTo & " 23:59")
        End If
        Try
            Reader = Command.ExecuteReader
            While Reader.Read
                List.Add(LoadEventLogItem(Reader))
            End While

        Catch
            List = Nothing
            Exit Function
        Finally
            If Not Reader Is Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
        Return List
    End Function

    ''' <summary>
    ''' Searches four columns only, not Entity and Value as the paged query does. The text is a
    ''' parameter joined to % in SQL, so % and _ inside it still act as wildcards.
    ''' </summary>
    Public Function GetEventLogItemsBySearchText(ByVal txtSearch As String, ByVal SortBy As String, ByVal SortMode As String) As List(Of EventLogItem)

        Dim List As New List(Of EventLogItem)
        Dim sql As String

        'Connection to SQL
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader

        sql = "SELECT * "
        sql += "FROM tblEventLogItems "
        sql += " WHERE "
        sql += "([User] LIKE '%' + @Search + '%' OR Source LIKE '%' + @Search + '%' OR Category LIKE '%' + @Search + '%' OR [Message] LIKE '%' + @Search + '%')"
        sql += BuildOrderBy(SortBy, SortMode)

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = sql
        Command.Parameters.AddWithValue("@Search", If(txtSearch, ""))
        Try
            Reader = Command.ExecuteReader
            While Reader.Read
                List.Add(LoadEventLogItem(Reader))
            End While

        Catch
            List = Nothing
            Exit Function
        Finally
            If Not Reader Is Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
        Return List
    End Function

    ''' <summary>
    ''' SortBy must be a comma-separated list of column names. Each name may carry dotted qualifiers
    ''' of [bracketed] or word parts and an optional ASC or DESC; anything else throws
    ''' ArgumentException. For example, "t1.[LogDateTime] DESC, Name" passes, but "Name + 1" fails.
    ''' SortMode must be empty, ASC or DESC in any case. SortBy "LogDateTime" with "desc" gives "
    ''' ORDER BY LogDateTime desc".
    ''' </summary>
    Private Shared Function BuildOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        ' Matches one sort term: any number of "part." prefixes, then a final part, where each
        ' part is either a [bracketed] name or word characters, followed optionally by whitespace
        ' and ASC or DESC.
        Dim term As String = "(?:(?:\[[^\]]+\]|\w+)\.)*(?:\[[^\]]+\]|\w+)(?:\s+(?:ASC|DESC))?"
        If SortBy Is Nothing OrElse Not Regex.IsMatch(SortBy, "^\s*" & term & "(?:\s*,\s*" & term & ")*\s*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort column.", "SortBy")
        End If
        Dim mode As String = If(SortMode, "").Trim
        If mode <> "" AndAlso Not mode.Equals("ASC", StringComparison.OrdinalIgnoreCase) AndAlso Not mode.Equals("DESC", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        Return " ORDER BY " & SortBy & " " & mode
    End Function

    ''' <summary>
    ''' Works like Cast, except that a non-nullable null of any other type gives 0 instead of -1.
    ''' Conversion failures from ChangeType are not caught and reach the caller.
    ''' </summary>
    Public Shared Function TryParse(ByVal Expression As Object, ByVal ExpectedType As TypeCode, Optional ByVal IsNullable As Boolean = False) As Object
        Dim returnValue As Object

        If Not Expression Is Nothing AndAlso Not Expression Is DBNull.Value Then
            returnValue = Convert.ChangeType(Expression, ExpectedType)

            If ExpectedType = TypeCode.String Then
                returnValue = returnValue.ToString.Trim()
            End If
        Else
            If IsNullable Then
                returnValue = Nothing
            Else
                If ExpectedType = TypeCode.DateTime Then
                    returnValue = New Date(1800, 1, 1)
                ElseIf ExpectedType = TypeCode.String Then
                    returnValue = ""
                ElseIf ExpectedType = TypeCode.Boolean Then
                    returnValue = False
                Else
                    returnValue = 0
                End If
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Runs on the caller's command and overwrites its CommandText. Each ExecuteScalar generates a
    ''' fresh GUID, and the one returned comes from the last call.
    ''' </summary>
    Protected Function GetNewID(ByVal Command As SqlCommand) As String
        Command.CommandText = "SELECT NEWID()"
        If Command.ExecuteScalar() Is Nothing OrElse Command.ExecuteScalar Is System.DBNull.Value Then
            Return ""
        Else
            Return Command.ExecuteScalar.ToString
        End If
    End Function

    ''' <summary>
    ''' Returns an empty list when the line has no adjustments, and Nothing when the query or
    ''' mapping fails; the Catch falls through to Return List.
    ''' </summary>
    Public Function GetOrderLineAdjustments(ByVal FlowerOrderShipmentLineId As Integer) As List(Of OrderLineAdjustment)

        Dim List As New List(Of OrderLineAdjustment)
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SQLString As String

        SQLString = "SELECT *  FROM tblFlowerOrderShipmentLinesAdjustments " + _
                    "WHERE FlowerOrderShipmentLineId = " + FlowerOrderShipmentLineId.ToString

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLString
        Try
            Reader = Command.ExecuteReader

            While Reader.Read
                List.Add(LoadOrderLineAdjustment(Reader))
            End While

        Catch ex As Exception
            List = Nothing
        Finally
            If Not Reader Is Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        Return List
    End Function

    ''' <summary>
    ''' A NULL Amount becomes Cast's -1 fallback, and NULL ids become -1.
    ''' </summary>
    Public Function LoadOrderLineAdjustment(ByVal DataReader As IDataReader) As OrderLineAdjustment
        Dim order As New OrderLineAdjustment
        order.Id = Cast(DataReader("FlowerOrderShipmentLinesAdjustmentId"), TypeCode.Int32)
        order.AdjustmentId = Cast(DataReader("FlowerOrderShipmentAdjustmentId"), TypeCode.Int32)
        order.LineId = Cast(DataReader("FlowerOrderShipmentLineId"), TypeCode.Int32)
        order.Amount = Cast(DataReader("Amount"), TypeCode.Decimal)

        Return order
    End Function

    ''' <summary>
    ''' With a ContextCommand, the query runs on the caller's command, connection and transaction,
    ''' overwrites its CommandText and leaves the connection open. Without one, it opens and closes
    ''' its own. A missing row returns an empty, newly created object rather than Nothing, and an
    ''' error returns Nothing.
    ''' </summary>
    Public Function GetAdjustmentModeProviderType(ByVal Name As String, Optional ByVal ContextCommand As SqlCommand = Nothing) As AdjustmentModeProviderType
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SQLString As String
        Dim parameter As New AdjustmentModeProviderType

        If Not ContextCommand Is Nothing Then
            Command = ContextCommand
        Else
            Conn = New SqlConnection(ConnString)
            Command = New SqlCommand

            Conn.Open()
            Command.Connection = Conn
            Command.CommandType = CommandType.Text
        End If

        Try
            SQLString = "SELECT *  " & _
                        "FROM tblAdjustmentModeProviderTypes " & _
                        "WHERE Name = " + FormatSQLString(Name)
            Command.CommandText = SQLString
            Reader = Command.ExecuteReader
            If Reader.Read Then
                parameter = LoadAdjustmentModeProviderType(Reader)
            End If

        Catch ex As Exception
            parameter = Nothing
        Finally
            If ContextCommand Is Nothing Then
                Conn.Close()
                Command.Dispose()
                Conn.Dispose()
            End If
            ' The reader is closed even on the caller's command, so that connection is free for
            ' the caller's next command.
            If Not Reader Is Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
        End Try

        Return parameter
    End Function

    Public Function LoadAdjustmentModeProviderType(ByVal DataReader As IDataReader) As AdjustmentModeProviderType
        Dim parameter As New AdjustmentModeProviderType
        ' The key column AdjustmentApplicationModeId fills Id.
        parameter.Id = Cast(DataReader("AdjustmentApplicationModeId"), TypeCode.Int32)
        parameter.Name = Cast(DataReader("Name"), TypeCode.String)
        parameter.ApplicationModeProviderType = Cast(DataReader("ApplicationModeProviderType"), TypeCode.String)

        Return parameter
    End Function


    ''' <summary>
    ''' Reads MenuMode from the settings table. No row or a read failure counts as 0. In mode 1 the
    ''' value gets the one-way SHA-1 hash from EncryptPasswordHash. Otherwise it is
    ''' TripleDES-encrypted with a key derived from Key and returned as Base64, which
    ''' DecryptPassword can reverse with the same Key.
    ''' </summary>
    Public Function EncryptPassword(ByVal value As String, ByVal Key As String) As String

        'Get Menu Mode

        Dim ReturnValue As String = ""

        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Dim SQLString As String

        Dim MenuMode As Integer = 0

        Try
            Conn.Open()
            Command.Connection = Conn
            SQLString = "SELECT MenuMode FROM [dbo].[Settings.General]"
            Command.CommandText = SQLString
            ' CType turns a missing row (Nothing) into 0, the same as a failed read.
            MenuMode = CType(Command.ExecuteScalar, Integer)
        Catch ex As Exception
            MenuMode = 0

        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        'Menu mode = 1 = Local Authentication
        'Menu mode = 0 = AD Authentication

        If MenuMode = 1 Then
            ReturnValue = EncryptPasswordHash(value)
            Return ReturnValue
        End If


        Dim objDESCryptoServiceProvider As New TripleDESCryptoServiceProvider

        objDESCryptoServiceProvider.IV = New Byte(0 To 7) {}

        Dim objPasswordDeriveBytes As New PasswordDeriveBytes(Key, New Byte(-1) {})

        ' The key is derived only from the Key text, with an empty salt and fixed arrays for the
        ' IV, so the same value and key always give the same ciphertext, and DecryptPassword
        ' rebuilds the identical key.
        objDESCryptoServiceProvider.Key = objPasswordDeriveBytes.CryptDeriveKey("TripleDES", "MD5", 168, New Byte(0 To 7) {})

        Dim objMemoryStream As New MemoryStream(value.Length * 2 - 1)

        Dim objCryptoStream As New CryptoStream(objMemoryStream, objDESCryptoServiceProvider.CreateEncryptor(), CryptoStreamMode.Write)

        Dim arValue() As Byte = System.Text.Encoding.UTF8.GetBytes(value)
        Try
            objCryptoStream.Write(arValue, 0, arValue.Length)
            objCryptoStream.FlushFinalBlock()

            Dim arReturnValue() As Byte
            ' The output length is the padded ciphertext length, a multiple of the 8-byte
            ' TripleDES block. A 5-byte UTF-8 value gives 8 bytes, or 12 Base64 characters. An
            ' 8-byte value gives 16 bytes, because a full padding block is added.
            ReDim arReturnValue(0 To (CInt(objMemoryStream.Length) - 1))

            objMemoryStream.Position = 0

            objMemoryStream.Read(arReturnValue, 0, CInt(objMemoryStream.Length))

            Return Convert.ToBase64String(arReturnValue)

        Catch ex As Exception
            Throw ex
        Finally
            objCryptoStream.Close()
        End Try


    End Function


    ''' <summary>
    ''' Same as EncryptPassword, except that IsUserEncription forces the TripleDES path even in
    ''' MenuMode 1, so values such as user names stay decryptable with DecryptPassword.
    ''' </summary>
    Public Function EncryptUser(ByVal value As String, ByVal Key As String, Optional ByVal IsUserEncription As Boolean = False) As String

        'Get Menu Mode

        Dim ReturnValue As String = ""

        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Dim SQLString As String

        Dim MenuMode As Integer = 0

        Try
            Conn.Open()
            Command.Connection = Conn
            SQLString = "SELECT MenuMode FROM [dbo].[Settings.General]"
            Command.CommandText = SQLString
            MenuMode = CType(Command.ExecuteScalar, Integer)
        Catch ex As Exception
            MenuMode = 0

        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        'Menu mode = 1 = Local Authentication
        'Menu mode = 0 = AD Authentication

        If MenuMode = 1 And Not IsUserEncription Then
            ReturnValue = EncryptPasswordHash(value)
            Return ReturnValue
        End If


        Dim objDESCryptoServiceProvider As New TripleDESCryptoServiceProvider

        objDESCryptoServiceProvider.IV = New Byte(0 To 7) {}

        Dim objPasswordDeriveBytes As New PasswordDeriveBytes(Key, New Byte(-1) {})

        objDESCryptoServiceProvider.Key = objPasswordDeriveBytes.CryptDeriveKey("TripleDES", "MD5", 168, New Byte(0 To 7) {})

        Dim objMemoryStream As New MemoryStream(value.Length * 2 - 1)

        Dim objCryptoStream As New CryptoStream(objMemoryStream, objDESCryptoServiceProvider.CreateEncryptor(), CryptoStreamMode.Write)

        Dim arValue() As Byte = System.Text.Encoding.UTF8.GetBytes(value)
        Try
            objCryptoStream.Write(arValue, 0, arValue.Length)
            objCryptoStream.FlushFinalBlock()

            Dim arReturnValue() As Byte
            ReDim arReturnValue(0 To (CInt(objMemoryStream.Length) - 1))

            objMemoryStream.Position = 0

            objMemoryStream.Read(arReturnValue, 0, CInt(objMemoryStream.Length))

            Return Convert.ToBase64String(arReturnValue)

        Catch ex As Exception
            Throw ex
        Finally
            objCryptoStream.Close()
        End Try


    End Function

    ''' <summary>
    ''' Hashes the UTF-16 bytes from UnicodeEncoding, not the UTF-8 bytes used by the TripleDES
    ''' path, into 20 bytes written as 40 lowercase hex digits. It cannot be reversed, so a check
    ''' must hash the candidate the same way and compare.
    ''' </summary>
    Public Function EncryptPasswordHash(ByVal value As String) As String

        Dim EncodingALG As New UnicodeEncoding
        Dim ByteSource() As Byte = EncodingALG.GetBytes(value)

        Try
            Dim Sha1 As SHA1CryptoServiceProvider
            Sha1 = New SHA1CryptoServiceProvider

            Dim ByteHash() As Byte = Sha1.ComputeHash(ByteSource)

            Dim objBuilder As New StringBuilder
            Dim intCounter As Integer
            For intCounter = 0 To ByteHash.Length - 1
                objBuilder.Append(ByteHash(intCounter).ToString("x2"))
            Next

            Return objBuilder.ToString

        Catch ex As Exception

            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Reverses only the TripleDES branch. It decodes Base64, decrypts with a key derived exactly
    ''' as in EncryptPassword, and reads the result as UTF-8. A wrong key or damaged input normally
    ''' fails the padding check in FlushFinalBlock and throws.
    ''' </summary>
    Public Function DecryptPassword(ByVal Value As String, ByVal Key As String) As String

        Dim objDESCryptoServiceProvider As New TripleDESCryptoServiceProvider

        objDESCryptoServiceProvider.IV = New Byte(0 To 7) {}

        Dim objPasswordDeriveBytes As New PasswordDeriveBytes(Key, New Byte(-1) {})

        objDESCryptoServiceProvider.Key = objPasswordDeriveBytes.CryptDeriveKey("TripleDES", "MD5", 168, New Byte(0 To 7) {})

        Dim arrValue() As Byte = Convert.FromBase64String(Value)

        Dim objMemoryStream As New MemoryStream(Value.Length)

        Dim objCryptoStream As New CryptoStream(objMemoryStream, objDESCryptoServiceProvider.CreateDecryptor(), CryptoStreamMode.Write)
        Try

            objCryptoStream.Write(arrValue, 0, arrValue.Length)

            objCryptoStream.FlushFinalBlock()

            Dim arReturnValue() As Byte

            ReDim arReturnValue(0 To (CInt(objMemoryStream.Length) - 1))

            objMemoryStream.Position = 0

            objMemoryStream.Read(arReturnValue, 0, CInt(objMemoryStream.Length))

            Return System.Text.Encoding.UTF8.GetString(arReturnValue)

        Catch ex As Exception
            Throw ex
        Finally
            objCryptoStream.Close()
        End Try

    End Function

    ''' <summary>
    ''' No row makes ExecuteScalar return Nothing, and the ToString call then fails into the Catch.
    ''' A NULL Code turns into "". So missing data and errors both return "".
    ''' </summary>
    Public Function GetAdjustmentCode(ByVal AdjustmentTypeId As Integer) As String
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Conn.Open()
        Try
            Command.Connection = Conn
            Command.CommandText = "  SELECT Code FROM tblMonetaryAdjustmentTypes" & _
                                  " WHERE MonetaryAdjustmentTypeId = " & AdjustmentTypeId.ToString
            Return Command.ExecuteScalar.ToString
        Catch ex As Exception
            Return ""
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the code for the adjustment type under the code type whose Code matches, quoted
    ''' through FormatSQLString, with the same "" result for a missing row, a NULL or an error.
    ''' </summary>
    Public Function GetAdjustmentCodeByCodeType(ByVal AdjustmentTypeId As Integer, ByVal CodeType As String) As String
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim sql As String = ""

        Conn.Open()
        Try
            Command.Connection = Conn
            sql = " SELECT tblMonetaryAdjustmentTypesCodes.Code "
            sql += " FROM tblCodeTypes INNER JOIN "
            sql += " tblMonetaryAdjustmentTypesCodes ON tblCodeTypes.CodeTypeId = tblMonetaryAdjustmentTypesCodes.CodeTypeId "
            sql += " WHERE tblMonetaryAdjustmentTypesCodes.MonetaryAdjustmentTypeId = " + AdjustmentTypeId.ToString + " AND tblCodeTypes.Code = " + FormatSQLString(CodeType)
            Command.CommandText = sql
            Return Command.ExecuteScalar.ToString
        Catch ex As Exception
            Return ""
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Item 0 is the "all" entry: if it is selected, the result is Nothing. Otherwise the values of
    ''' the selected items from index 1 on are returned, or an empty list if none are selected. The
    ''' select must contain at least one item.
    ''' </summary>
    Public Function FillList(ByVal Combobox As HtmlSelect) As List(Of Object)
        Dim ctrList As New List(Of Object)

        If Combobox.Items(0).Selected Then
            Return Nothing
        End If

        For idx As Integer = 1 To Combobox.Items.Count - 1
            If Combobox.Items(idx).Selected Then
                ctrList.Add(Combobox.Items(idx).Value)
            End If
        Next
        Return ctrList
    End Function
    ''' <summary>
    ''' Returns "-1" when the first item is selected, the same all-values marker the event-log
    ''' filters check for. Otherwise it returns the selected values joined by commas. For example,
    ''' selected values "7" and "9" give "7,9", and no selection gives "".
    ''' </summary>
    Public Function GetValuesStringArray(ByVal Combobox As HtmlSelect) As String
        Dim [cstr] As String = ""

        If Combobox.Items(0).Selected Then
            Return "-1"
        End If

        For idx As Integer = 1 To Combobox.Items.Count - 1
            If Combobox.Items(idx).Selected Then
                [cstr] = [cstr] + Combobox.Items(idx).Value + ","
            End If
        Next
        If [cstr].Length > 0 Then
            [cstr] = [cstr].Substring(0, [cstr].Length - 1)
        End If

        Return [cstr].Trim
    End Function

    ''' <summary>
    ''' Nothing gives "". Otherwise the items' ToString values are joined with commas and the
    ''' trailing comma is dropped, so "3" and 8 give "3,8".
    ''' </summary>
    Public Function GetValuesStringArray(ByVal List As List(Of Object)) As String
        Dim [cstr] As String = ""
        If List Is Nothing Then
            Return ""
        End If

        Dim ctr As Object
        For Each ctr In List
            [cstr] = [cstr] + ctr.ToString + ","
        Next

        If [cstr].Length > 1 Then
            [cstr] = [cstr].Substring(0, [cstr].Length - 1)
        End If

        Return [cstr].Trim
    End Function

#Region "ExternalInterfaces Layer"

    Public Sub SaveExternalInterfacesFiles(ByVal ExternalInterfaceType As String, ByVal FileInfo As FileInfo, ByVal UserName As String, Optional ByVal Message As String = Nothing)
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Conn.Open()
        Command.Connection = Conn

        Try

            ' FileDateRead and DateCreated both take the server's GETDATE(). A Nothing Message is
            ' written as NULL, and ExistExternalInterfaceFile counts only the records whose
            ' Message is NULL. FileInfo dates pass through FormatSQLString's year check.
            Command.CommandText = _
            " INSERT INTO tblExternalInterfacesFiles (" & _
            "  ExternalInterfaceType, FileName, FileExtension, FileDateCreated, " & _
            "FileDateModified, Size, FileDateRead, DateCreated, CreatedBy, Message" & _
            "  ) VALUES ( " & _
                    FormatSQLString(ExternalInterfaceType) & "," & _
                    FormatSQLString(FileInfo.Name) & "," & _
                    FormatSQLString(FileInfo.Extension) & "," & _
                    FormatSQLString(FileInfo.CreationTime) & "," & _
                    FormatSQLString(FileInfo.LastWriteTime) & "," & _
                    FormatSQLString(FileInfo.Length) & "," & _
                    "GETDATE()," & _
                    "GETDATE()," & _
                    FormatSQLString(UserName) & "," & _
                    FormatSQLString(Message) & ")"
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try


    End Sub

    ''' <summary>
    ''' Returns how many records of this type and file name have no Message, so a record saved with
    ''' a message does not count. Callers treat a result above zero as "already exists".
    ''' </summary>
    Public Function ExistExternalInterfaceFile(ByVal ExternalInterfaceType As String, ByVal FileName As String) As Integer
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim sql As String

        Conn.Open()
        Command.Connection = Conn

        Try
            sql = _
            " SELECT COUNT(*) FROM tblExternalInterfacesFiles " & _
            " WHERE ExternalInterfaceType = @ExternalInterfaceType " & _
            " AND FileName = @FileName" & _
            " AND Message IS NULL "

            Command.CommandText = sql
            Command.Parameters.AddWithValue("@ExternalInterfaceType", If(ExternalInterfaceType, ""))
            Command.Parameters.AddWithValue("@FileName", If(FileName, ""))
            Return Command.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first matching row, still attached to its DataTable, or Nothing when no row
    ''' matches.
    ''' </summary>
    Public Function GetIntegratorConnectionsDataRow(ByVal IntegrationCodeTypeCode As String) As DataRow
        Dim sql As String
        Dim dtb As New DataTable
        sql = "SELECT * FROM tblIntegratorConnections WHERE IntegrationCodeTypeCode = " & _
               FormatSQLString(IntegrationCodeTypeCode)
        dtb = GetDataTable(sql)
        If Not dtb.Rows.Count > 0 Then
            Return Nothing
        Else
            Return dtb.Rows(0)
        End If
    End Function
    Public Function GetIntegratorConnectionsParametersDataTable(ByVal IntegratorConnectionId As Integer) As DataTable
        Dim sql As String

        sql = " SELECT * FROM tblIntegratorConnectionsParameters " & _
                " WHERE IntegratorConnectionId = " & IntegratorConnectionId.ToString


        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' IntegratorTypeId is pasted into the SQL without quotes, so it must be numeric text.
    ''' </summary>
    Public Function GetIntegratorTypesDataRow(ByVal IntegratorTypeId As String) As DataRow
        Dim sql As String
        Dim dtb As New DataTable
        sql = "SELECT * FROM tblIntegratorTypes " & _
              "WHERE IntegratorTypeId = " & IntegratorTypeId.ToString

        dtb = GetDataTable(sql)
        If Not dtb.Rows.Count > 0 Then
            Return Nothing
        Else
            Return dtb.Rows(0)
        End If
    End Function

    ''' <summary>
    ''' The server turns the current UTC time into local time through its offset function. Only the
    ''' parse and row access are inside the Try. A NULL or unparseable result falls back to UTC
    ''' minus five hours, but a failed query still throws from GetDataTable.
    ''' </summary>
    Public Function GetEnvironmentDate() As Date
        Dim sql As String
        Dim dtb As New DataTable
        sql = "SELECT [dbo].[GetDateApplyingOffsetTimeZone]((GETUTCDATE()))"

        dtb = GetDataTable(sql)
        Dim date1 As Date
        Try
            date1 = Date.Parse(dtb.Rows(0)(0).ToString)
        Catch ex As Exception
            date1 = Date.UtcNow.AddHours(-5)
        End Try
        Return date1
    End Function
#End Region

#Region "Event Log Suscribed Users"
    ''' <summary>
    ''' Runs the named stored procedure with the recipient's id and returns its result set. The
    ''' connection is already open, so Fill leaves it open for the Finally block to close.
    ''' </summary>
    Public Function GetEventLogSuscribedUsersMailList(ByVal EventLogRecipient As EventLogRecipient) As DataTable

        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Adapter As New SqlDataAdapter
        Dim Table As New DataTable
        Conn.Open()
        Command.Connection = Conn
        Command.CommandType = CommandType.StoredProcedure
        Command.Parameters.Clear()
        Try
            Command.CommandText = "GetEventLogSuscribedUsersMailList"
            Command.Parameters.Add(New SqlParameter("@EventLogRecipientId", EventLogRecipient.Id))
            Adapter.SelectCommand = Command
            Adapter.Fill(Table)

        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try

        Return Table
    End Function

    ''' <summary>
    ''' Passes the recipient id, the mail-list text and the starting date to the stored procedure;
    ''' the returned row count is ignored.
    ''' </summary>
    Public Sub RegisterEventLogItemUsersNotifications(ByVal EventLogRecipient As EventLogRecipient, ByVal NotifiedUsersMailList As String, ByVal EventDateFrom As Date)
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Conn.Open()
        Command.Connection = Conn
        Command.CommandType = CommandType.StoredProcedure
        Command.Parameters.Clear()
        Try
            Command.CommandText = "RegisterEventLogItemUsersNotifications"
            Command.Parameters.Add(New SqlParameter("@EventLogRecipientId", EventLogRecipient.Id))
            Command.Parameters.Add(New SqlParameter("@NotifiedUsersMailList", NotifiedUsersMailList))
            Command.Parameters.Add(New SqlParameter("@EventDateFrom", EventDateFrom))
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Records a fault for an entity and id through a stored procedure;
    ''' UnregisterEntityQueueingFault takes the same Entity and EntityId pair.
    ''' </summary>
    Public Sub RegisterEntityQueueingFault(ByVal Entity As String, ByVal EntityId As String, ByVal Exception As String)
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Conn.Open()
        Command.Connection = Conn
        Command.CommandType = CommandType.StoredProcedure
        Command.Parameters.Clear()
        Try
            Command.CommandText = "RegisterEntityQueueingFault"
            Command.Parameters.Add(New SqlParameter("@Entity", Entity))
            Command.Parameters.Add(New SqlParameter("@EntityId", EntityId))
            Command.Parameters.Add(New SqlParameter("@Exception", Exception))
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Removes the fault registered for this Entity and EntityId pair.
    ''' </summary>
    Public Sub UnregisterEntityQueueingFault(ByVal Entity As String, ByVal EntityId As String)
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Conn.Open()
        Command.Connection = Conn
        Command.CommandType = CommandType.StoredProcedure
        Command.Parameters.Clear()
        Try
            Command.CommandText = "UnregisterEntityQueueingFault"
            Command.Parameters.Add(New SqlParameter("@Entity", Entity))
            Command.Parameters.Add(New SqlParameter("@EntityId", EntityId))
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try
    End Sub

#End Region

#Region "PrinterJobs"
    ''' <summary>
    ''' Creates the job with StartDate from the server's GETDATE(). QueuedDate is left out of the
    ''' insert, and UpdatePrinterJobs stamps it later by Identifier.
    ''' </summary>
    Public Sub SavePrinterJobs(ByVal Identifier As String, ByVal Description As String, ByVal FileExtension As String, ByVal UserName As String)
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Conn.Open()
        Command.Connection = Conn

        Try

            Command.CommandText = _
            " INSERT INTO tblPrinterJobs (" & _
            "  Identifier, Description, FileExtension, UserName, StartDate" & _
            "  ) VALUES ( " & _
                    FormatSQLString(Identifier) & "," & _
                    FormatSQLString(Description) & "," & _
                    FormatSQLString(FileExtension) & "," & _
                    FormatSQLString(UserName) & "," & _
                    "GETDATE() )"
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Stamps QueuedDate on every row with this Identifier. A Nothing or empty Identifier gives "=
    ''' NULL", which matches no row under the default ANSI_NULLS setting.
    ''' </summary>
    Public Sub UpdatePrinterJobs(ByVal Identifier As String)
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim sql As String = ""

        Conn.Open()
        Command.Connection = Conn
        Try
            sql += " UPDATE tblPrinterJobs "
            sql += " SET QueuedDate = GETDATE() "
            sql += " WHERE "
            sql += " Identifier = " + FormatSQLString(Identifier)

            Command.CommandText = sql
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try
    End Sub


#End Region

#Region "Blob storage"
    ''' <summary>
    ''' The storage provider that the database's GetStorageProviderConnection function names
    ''' (connection string and class type), read as DBManagerSales.GetStorageProvider reads it.
    ''' </summary>
    Private Function GetStorageProvider() As IStorageProvider
        ' A new provider is built on each call. Type.GetType resolves the ClassType text, which
        ' therefore needs an assembly-qualified name unless the type is in this assembly or the
        ' core library. Activator calls the constructor that takes the connection string as its
        ' only argument. No row, or a NULL in either column, throws ArgumentException.
        Dim dt As DataTable = GetDataTable("SELECT * FROM [dbo].[GetStorageProviderConnection]()")
        If dt.Rows.Count = 0 OrElse dt.Rows(0)("ConnString") Is DBNull.Value OrElse dt.Rows(0)("ClassType") Is DBNull.Value Then
            Throw New ArgumentException("Azure Storage Connection Is Not Defined On DataBase")
        End If
        Return Activator.CreateInstance(Type.GetType(dt.Rows(0)("ClassType").ToString()), {dt.Rows(0)("ConnString").ToString()})
    End Function

    ''' <summary>
    ''' Snapshots are kept per company: blob "CompanyCode/Name.Extension" in container Folder.
    ''' </summary>
    Private Shared Function GetDocumentBlobName(ByVal Name As String, ByVal CompanyCode As String, ByVal Extension As String) As String
        ' Only CompanyCode is trimmed. For example, Name "inv42", CompanyCode " AB " and Extension
        ' "pdf" give "AB/inv42.pdf".
        Return CompanyCode.Trim() & "/" & Name & "." & Extension
    End Function

    Public Sub SaveDocumentToBlob(ByVal Name As String, ByVal CompanyCode As String, ByVal File As Byte(), ByVal Extension As String, ByVal Folder As String)
        ' The content type is "application/" followed by the extension, such as application/pdf,
        ' and the file is stored under the same name DownloadDocumentFromBlob rebuilds.
        GetStorageProvider().Upload(GetDocumentBlobName(Name, CompanyCode, Extension), File, "application/" & Extension, Folder, False)
    End Sub

    Public Function DownloadDocumentFromBlob(ByVal Name As String, ByVal Extension As String, ByVal Folder As String, ByVal CompanyCode As String) As Byte()
        ' Rebuilds the blob name exactly as SaveDocumentToBlob does, so Name, CompanyCode,
        ' Extension and Folder must match the upload. Here CompanyCode comes last in the argument
        ' list, unlike in SaveDocumentToBlob.
        Return GetStorageProvider().Download(GetDocumentBlobName(Name, CompanyCode, Extension), Folder)
    End Function

    Public Function ConvertDataSetToJson(ByVal Data As DataSet) As String
        ' JsonConvert writes the DataSet as one JSON object keyed by table name, each table
        ' holding an array of row objects.
        Return JsonConvert.SerializeObject(Data)
    End Function
#End Region

    ''' <summary>
    ''' Holds a sort-column list and a direction in the same form that the event-log queries take as
    ''' SortBy and SortMode.
    ''' </summary>
    <Serializable()> _
    Public Class SearchParam
        Public SortBy As String
        Public SortMode As String
    End Class
End Class

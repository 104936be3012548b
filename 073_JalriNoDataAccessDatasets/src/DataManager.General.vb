Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Text
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net

Imports System.Text.RegularExpressions
Imports GalviNor.Core.Services
Imports GalviNor.Core.Text
Imports System.Runtime.Serialization.Formatters.Soap
Imports GalviNor.Core.Runtime
Imports GalviNor.Core

''' <summary>
''' Combines shared formatting, calendar, image-sizing and type-conversion helpers with instance
''' methods that read and write lookup, adjustment, city, document and picture data. The instance
''' methods use the connection string passed to the base class, except where a method takes its own
''' connection string.
''' </summary>
Public Class DataManagerGeneral
    Inherits DataManagerCommon

    ''' <summary>
    ''' The connection string goes to the base class together with an empty second argument.
    ''' GetDataTable, GetNextID and ConnectionString, used throughout, all come from that base.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")
    End Sub


#Region "Utility Functions"
    ''' <summary>
    ''' Joins each element's ToString with the separator and then cuts off the trailing separator.
    ''' For example {1,2,3} with ", " first builds "1, 2, 3, " and returns "1, 2, 3". A Nothing or
    ''' empty array gives "".
    ''' </summary>
    Public Shared Function ArrayToString(ByVal objArray As Object, ByVal strSeparator As String) As String
        Dim strReturn As String = ""
        Dim obj As Object

        If Not objArray Is Nothing Then
            ' objArray is typed Object, so For Each binds late at run time. A value that cannot be
            ' enumerated throws here rather than at compile time.
            For Each obj In objArray
                strReturn &= obj.ToString & strSeparator
            Next
        End If

        ' Every element appends one separator, so a non-empty result always ends with a full
        ' separator, and Left can remove exactly its length.
        If strReturn <> "" Then
            strReturn = Left(strReturn, strReturn.Length - strSeparator.Length)
        End If

        Return strReturn
    End Function
#End Region

#Region "Format Functions"
    ''' <summary>
    ''' Turns a possibly-null database value into display text. Nothing and DBNull both become "",
    ''' and anything else is its trimmed ToString.
    ''' </summary>
    Public Shared Function FormatUITextString(ByVal Obj As Object) As String
        Dim strReturn As String

        If Obj Is Nothing Then
            strReturn = ""
        ElseIf Obj Is DBNull.Value Then
            strReturn = ""
        Else
            strReturn = Obj.ToString.Trim
        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' Applies a Visual Basic format string to non-null values, and returns "" for Nothing or
    ''' DBNull.
    ''' </summary>
    Public Shared Function FormatUITextString(ByVal Obj As Object, ByVal FormatString As String) As String
        Dim strReturn As String

        If Obj Is Nothing Then
            strReturn = ""
        ElseIf Obj Is DBNull.Value Then
            strReturn = ""
        Else
            ' FormatSQLString and FormatSQLFieldValue store apostrophes as backticks. Turning
            ' backticks back into apostrophes here restores the typed text for display.
            strReturn = Format(Obj, FormatString).Replace("`", "'").Trim
        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' The same as the two-argument overload, but Nothing and DBNull return NullFormatString
    ''' exactly as given, without formatting or trimming it.
    ''' </summary>
    Public Shared Function FormatUITextString(ByVal Obj As Object, ByVal FormatString As String, ByVal NullFormatString As String) As String
        Dim strReturn As String

        If Obj Is Nothing Then
            strReturn = NullFormatString
        ElseIf Obj Is DBNull.Value Then
            strReturn = NullFormatString
        Else
            strReturn = Format(Obj, FormatString).Replace("`", "'").Trim
        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' Produces a quoted SQL literal for concatenated statements. The parameter is ByRef but is
    ''' never reassigned.
    ''' </summary>
    Public Shared Function FormatSQLString(ByRef Obj As Object) As String
        Dim strReturn As String

        If Obj Is Nothing Then
            strReturn = "NULL"
        ElseIf Obj Is DBNull.Value Then
            strReturn = "NULL"
        ElseIf Obj.ToString = "" Then
            strReturn = "NULL"
        Else
            ' Each apostrophe becomes a backtick, so "O'Brien " is written as 'O`Brien'. The value
            ' is trimmed inside the quotes.
            strReturn = "'" & Obj.ToString.Replace("'", "`").Trim & "'"
        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' Writes a value as a SQL literal chosen by its runtime type. Nothing, DBNull and values whose
    ''' ToString is empty all give NULL.
    ''' </summary>
    Public Shared Function FormatSQLFieldValue(ByVal Value As Object) As String
        Dim strReturn As String = "NULL"

        If Value Is Nothing Then
            strReturn = "NULL"
        ElseIf Value Is DBNull.Value Then
            strReturn = "NULL"
        ElseIf Value.ToString = "" Then
            strReturn = "NULL"
        Else
            ' Only System.String values are quoted with the backtick substitution. Char and other
            ' text-like types take the final invariant-culture branch unquoted.
            If Value.GetType Is System.Type.GetType("System.String") Then
                strReturn = "'" & Value.ToString.Replace("'", "`").Trim & "'"
            ElseIf Value.GetType Is System.Type.GetType("System.DateTime") Then
                ' CDate(Nothing) is the default DateTime, so an unset date is written as NULL
                ' instead of the year-one minimum.
                If Value = CDate(Nothing) Then
                    strReturn = "NULL"
                Else
                    ' The pattern is fixed and the culture is invariant, so the literal does not
                    ' depend on the machine's regional settings.
                    strReturn = "'" & DirectCast(Value, Date).ToString("yyyy-MM-ddTHH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "'"
                End If
            Else
                ' Numbers and other types are converted with the invariant culture. For example,
                ' 1.5 gives "1.5" even where the local decimal separator is a comma.
                strReturn = System.Convert.ToString(Value, System.Globalization.CultureInfo.InvariantCulture)
            End If
        End If

        Return strReturn
    End Function
#End Region

#Region "Test Data Base Connection Functions"
    ''' <summary>
    ''' Reports whether a connection can be opened with the given string. Any exception, including
    ''' one from a malformed connection string in the constructor, makes it return False.
    ''' </summary>
    Public Shared Function TestDataBaseConnection(ByVal ConnectionString As String) As Boolean
        Dim Success As Boolean, oConn As SqlClient.SqlConnection
        Dim ex As Exception

        Try
            oConn = New SqlClient.SqlConnection(ConnectionString)
            oConn.Open()
            Success = True
            oConn.Close()
        Catch ex
            Success = False
        Finally
            ' oConn stays Nothing if the SqlConnection constructor threw, so the check keeps
            ' Dispose from being called on a null reference.
            If Not oConn Is Nothing Then
                oConn.Dispose()
            End If
        End Try

        Return Success
    End Function
#End Region

#Region "Calendar Functions"
    ''' <summary>
    ''' Finds the Sunday-to-Saturday week that contains DateInWeek. The time of day in DateInWeek
    ''' carries through to both outputs, because only whole days are added or subtracted.
    ''' </summary>
    Public Shared Function GetFirstAndLastDayOfWeek(ByVal DateInWeek As Date, ByRef FirstDayOfWeek As Date, ByRef LastDayOfWeek As Date, Optional ByRef WeekNumber As Integer = -1)
        Dim WeekDay As Integer

        If Not WeekNumber = -1 Then
            WeekNumber = DatePart(DateInterval.WeekOfYear, DateInWeek, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        End If

        ' With Sunday as the first day, WeekDay runs from 1 for Sunday to 7 for Saturday.
        WeekDay = DatePart(DateInterval.Weekday, DateInWeek, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        ' For a Wednesday, WeekDay is 4. The first day is then 3 days earlier (Sunday), and the
        ' next line adds 7 - 4 = 3 days to reach Saturday.
        FirstDayOfWeek = DateInWeek.Subtract(New System.TimeSpan(WeekDay - 1, 0, 0, 0))
        LastDayOfWeek = DateInWeek.AddDays(7 - WeekDay)
    End Function

    Public Structure Week
        Dim ct As Integer
        Dim Year As Integer
        Dim DateFrom As Date
        Dim DateTo As Date
    End Structure
#End Region
#Region "Images"
    ''' <summary>
    ''' Scales an image to fill a container while keeping its height-to-width ratio, leaving a
    ''' 3-unit margin on each side of the fitted dimension. Smaller images are scaled up as well as
    ''' larger ones scaled down. The results are written to the ByRef outputs.
    ''' </summary>
    Public Shared Sub GetBestImageBounding(ByVal Image As Image, ByVal ContainerWidth As Long, ByVal ContainerHeight As Long, ByRef BestImageWidth As Long, ByRef BestImageHeight As Long)
        Dim FixWidth As Long, FixHeight As Long
        Dim ImageWidth As Long, ImageHeight As Long
        Dim ImageRatio As Double, ContainerRatio As Double, Margin As Long
        Dim OrgImageHeight As Long, OrgImageWidth As Long

        FixWidth = ContainerWidth
        FixHeight = ContainerHeight
        ImageWidth = Image.Width
        ImageHeight = Image.Height
        ' Both ratios are height divided by width, and are computed as Double because / on Long
        ' values yields Double. An image with zero width gives Infinity rather than an exception.
        ImageRatio = ImageHeight / ImageWidth
        ContainerRatio = FixHeight / FixWidth
        ' The margin is subtracted twice, so the fitted side is the container side minus 6.
        Margin = 3
        OrgImageHeight = ImageHeight
        OrgImageWidth = ImageWidth
        ' Both are landscape or square. In a 200-wide by 100-high container, a 400x300 image has
        ' ratio 0.75, which is at least the container's 0.5. Its height is therefore set to 94 and
        ' its width to 400*94/300 = 125.33, rounded to 125 when stored in a Long.
        If FixHeight <= FixWidth And ImageHeight <= ImageWidth Then
            If ContainerRatio <= ImageRatio Then
                ImageHeight = FixHeight - Margin * 2
                ImageWidth = ImageWidth * ImageHeight / OrgImageHeight
            ElseIf ContainerRatio >= ImageRatio Then
                ImageWidth = FixWidth - Margin * 2
                ImageHeight = ImageHeight * ImageWidth / OrgImageWidth
            End If
        ElseIf FixHeight <= FixWidth And ImageHeight >= ImageWidth Then
            If ContainerRatio <= ImageRatio Then
                ImageHeight = FixHeight - Margin * 2
                ImageWidth = ImageWidth * ImageHeight / OrgImageHeight
            End If
        ElseIf FixHeight >= FixWidth And ImageHeight <= ImageWidth Then
            If ContainerRatio >= ImageRatio Then
                ImageWidth = FixWidth - Margin * 2
                ImageHeight = ImageHeight * ImageWidth / OrgImageWidth
            End If
        ElseIf FixHeight >= FixWidth And ImageHeight >= ImageWidth Then
            If ContainerRatio <= ImageRatio Then
                ImageHeight = FixHeight - Margin * 2
                ImageWidth = ImageWidth * ImageHeight / OrgImageHeight
            End If
        ElseIf ContainerRatio >= ImageRatio Then
            ImageWidth = FixWidth - Margin * 2
            ImageHeight = ImageHeight * ImageWidth / OrgImageWidth
        End If

        BestImageHeight = ImageHeight
        BestImageWidth = ImageWidth
    End Sub

#End Region

#Region "Cast"
    ''' <summary>
    ''' Converts a data value to the requested TypeCode and replaces DBNull with a per-type
    ''' sentinel. DateTime gets a fixed early date, String gets "", and every other type gets the
    ''' Integer -1.
    ''' </summary>
    Public Shared Function Cast(ByVal Expression As Object, ByVal ExpectedType As TypeCode) As Object
        Dim obj As Object

        ' The -1 sentinel is returned as an Integer and is not converted to ExpectedType, so
        ' callers receive a boxed Integer even when asking for Double.
        If Expression Is DBNull.Value Then
            If ExpectedType = TypeCode.DateTime Then
                obj = #1/1/1800#
            ElseIf ExpectedType = TypeCode.String Then
                obj = ""
            Else
                'Si es un double, necesita valor para hacer Math.Round
                obj = -1
            End If
        Else
            ' Convert.ChangeType with a TypeCode uses the current thread culture. Parsing text
            ' such as "1,5" therefore depends on regional settings.
            obj = System.Convert.ChangeType(Expression, ExpectedType)
        End If

        Return obj
    End Function
#End Region
#Region "Adjustments"

    ''' <summary>
    ''' Returns the adjustment application modes sorted by Name, through the base class's
    ''' GetDataTable.
    ''' </summary>
    Public Function GetAdjustmentApplicationModes() As DataTable
        Dim strSQL As String, dt As DataTable

        strSQL = "SELECT AdjustmentApplicationModeId, Name FROM tblAdjustmentApplicationModes "
        strSQL &= " ORDER BY Name"

        dt = Me.GetDataTable(strSQL)

        Return dt
    End Function
    ''' <summary>
    ''' Rewrites a string in place as a SQL literal. Nothing and "" compare equal in Visual Basic,
    ''' so both become an unquoted NULL. Unlike FormatSQLString, the text is not trimmed.
    ''' </summary>
    Private Sub FormatToSQL(ByRef strVar As String)
        If strVar = "" Then
            strVar = "NULL"
        Else
            strVar = "'" & strVar.Replace("'", "`") & "'"
        End If
    End Sub
    ''' <summary>
    ''' Inserts an adjustment type and returns the new key through the ByRef AdjustmentTypeId. All
    ''' exceptions are caught and reported as False.
    ''' </summary>
    Public Function InsertAdjustmentType(ByRef AdjustmentTypeId As Integer, ByVal Name As String, ByVal ApplicationMode As Integer, ByVal DefaultValue As Double, ByVal Comments As String) As Boolean
        Dim strSQL As String
        Dim SuccessSql As Boolean

        Dim oConn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim oCmd As New SqlClient.SqlCommand

        ' Name and Comments are turned into literals before the connection opens, so the later
        ' concatenation can insert them directly, including NULL.
        FormatToSQL(Name)
        FormatToSQL(Comments)

        Try
            oConn.Open()
            oCmd.Connection = oConn
            oCmd.CommandType = CommandType.Text
            ' The key comes from GetNextID before the INSERT runs. If the INSERT then fails, the
            ' caller still receives that number even though the function returns False.
            AdjustmentTypeId = GetNextID("tblAdjustmentTypes", "AdjustmentTypeId")
            strSQL = "INSERT INTO tblAdjustmentTypes (AdjustmentTypeId,Name, AdjustmentApplicationModeId, DefaultValue, Comments) VALUES "
            ' DefaultValue uses the invariant culture so that a comma decimal separator cannot
            ' split the value into two SQL arguments.
            strSQL &= "(" & AdjustmentTypeId.ToString & "," & Name & "," & ApplicationMode.ToString & "," & DefaultValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Comments & ")"

            oCmd.CommandText = strSQL
            oCmd.ExecuteNonQuery()
            SuccessSql = True
        Catch
            SuccessSql = False
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
        End Try

        Return SuccessSql
    End Function
    ''' <summary>
    ''' Passing -1 drops the WHERE clause and returns every adjustment type. Any other value filters
    ''' on that key.
    ''' </summary>
    Public Function GetAdjustmentType(ByVal AdjustmentTypeId As Integer) As DataTable
        Dim strSQL As String, dt As DataTable

        strSQL = "SELECT * FROM tblAdjustmentTypes"
        If AdjustmentTypeId <> -1 Then
            strSQL &= " where AdjustmentTypeId = " & AdjustmentTypeId.ToString
        End If
        dt = Me.GetDataTable(strSQL)

        Return dt
    End Function
    ''' <summary>
    ''' Overwrites every column of one adjustment type. It returns True even when no row has that
    ''' key, because the affected-row count from ExecuteNonQuery is not checked.
    ''' </summary>
    Public Function UpdateAdjustmentType(ByVal AdjustmentTypeId As Integer, ByVal Name As String, ByVal ApplicationMode As Integer, ByVal DefaultValue As Double, ByVal Comments As String) As Boolean
        Dim strSQL As String
        Dim SuccessSql As Boolean

        Dim oConn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim oCmd As New SqlClient.SqlCommand

        FormatToSQL(Name)
        FormatToSQL(Comments)

        Try
            oConn.Open()
            oCmd.Connection = oConn
            oCmd.CommandType = CommandType.Text

            strSQL = "UPDATE tblAdjustmentTypes SET "
            strSQL &= " AdjustmentApplicationModeId = " & ApplicationMode.ToString
            strSQL &= " ,Name = " & Name
            strSQL &= ", DefaultValue = " & DefaultValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL &= ", Comments = " & Comments
            strSQL &= " WHERE AdjustmentTypeId = " & AdjustmentTypeId.ToString

            oCmd.CommandText = strSQL
            oCmd.ExecuteNonQuery()
            SuccessSql = True
        Catch
            SuccessSql = False
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
        End Try

        Return SuccessSql
    End Function

    ''' <summary>
    ''' Deletes one adjustment type by key. As with the update, a key that matches no row still
    ''' returns True, and a database error returns False.
    ''' </summary>
    Public Function DeleteAdjustment(ByVal AdjustmentTypeId As Integer) As Boolean
        Dim strSQL As String
        Dim Success As Boolean

        Dim oConn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim oCmd As New SqlClient.SqlCommand

        Try
            oConn.Open()

            oCmd.Connection = oConn
            oCmd.CommandType = CommandType.Text

            strSQL = "DELETE FROM tblAdjustmentTypes WHERE AdjustmentTypeId = " & AdjustmentTypeId.ToString
            oCmd.CommandText = strSQL
            oCmd.ExecuteNonQuery()

            Success = True

        Catch
            Success = False

        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Reads the whole adjustments query and sorts it in memory. SortBy "Name" with SortMode "DESC"
    ''' becomes the sort expression "Name DESC". Two empty arguments give "", which leaves the rows
    ''' in query order.
    ''' </summary>
    Public Function GetAdjustment(ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String, dt As DataTable

        strSQL = "SELECT * FROM qryAdjustments"

        dt = Me.GetDataTable(strSQL)

        If Not dt Is Nothing Then
            ' A SortBy that names no column of the result makes the DataView throw, and that
            ' exception propagates to the caller.
            dt.DefaultView.Sort = (SortBy & " " & SortMode).Trim
            dt = dt.DefaultView.ToTable()
        End If

        Return dt
    End Function

#End Region

    ''' <summary>
    ''' Lists distinct RecipeId values whose given column is NULL. The table and column names are
    ''' placed into the SQL verbatim, so the table must have a RecipeId column.
    ''' </summary>
    Public Function GetProductsWithNullFieldValue(ByVal TableName As String, ByVal FieldName As String) As DataTable
        Dim strSql As String = ""

        strSql = " SELECT DISTINCT RecipeId, " & FieldName & " FROM " & TableName & " WHERE " & FieldName & " IS NULL "
        Return Me.GetDataTable(strSql)

    End Function

    ''' <summary>
    ''' Returns total stems per id, where an id may be either a plain recipe or a combo. Each part
    ''' of the UNION ALL contributes rows for the ids it finds.
    ''' </summary>
    Public Function GetProductsStems(ByVal RecipeIds As List(Of Integer)) As DataTable
        Dim strSql As String = ""
        Dim strIds As String = ""
        For Each RecipeId In RecipeIds
            strIds &= RecipeId.ToString & ","
        Next
        ' An empty list becomes IN(NULL), which matches no rows and avoids the syntax error an
        ' empty IN() would cause.
        If strIds.Length > 0 Then strIds = strIds.Substring(0, strIds.Length - 1) Else strIds = "NULL"
        ' For a plain recipe, stems are summed over its flower-recipe rows through the inner join.
        ' A recipe with no flower rows is left out of the result.
        strSql = " SELECT tblRecipes.RecipeId, SUM(tblFlowerRecipes.Stems) AS Stems "
        strSql &= " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        strSql &= " WHERE RecipeId IN(" & strIds & ") "
        strSql &= " GROUP BY tblRecipes.RecipeId "
        strSql &= " UNION ALL "
        ' For a combo, each component's stems are weighted by its quantity. Two of a 10-stem
        ' recipe plus one of a 5-stem recipe give 2*10 + 1*5 = 25. An id that is both a RecipeId
        ' and a ComboId produces two rows.
        strSql &= " SELECT tblComboRecipes.ComboId, SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems "
        strSql &= " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
        strSql &= " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        strSql &= " WHERE ComboId IN(" & strIds & ") "
        strSql &= " GROUP BY tblComboRecipes.ComboId "
        Return Me.GetDataTable(strSql)
    End Function

    ''' <summary>
    ''' Returns stems per bunch for each id: the stem total for a plain recipe, and the average
    ''' stems per unit for a combo.
    ''' </summary>
    Public Function GetProductStemsPerBunch(ByVal RecipeIds As List(Of Integer)) As DataTable
        Dim strSql As String = ""
        Dim strIds As String = ""
        For Each RecipeId In RecipeIds
            strIds &= RecipeId.ToString & ","
        Next
        If strIds.Length > 0 Then strIds = strIds.Substring(0, strIds.Length - 1) Else strIds = "NULL"
        ' A correlated subquery is used instead of a join, so every listed recipe appears. A
        ' recipe with no flower rows gets a NULL StemsPerBunch.
        strSql = " SELECT RecipeId, StemsPerBunch = ( "
        strSql &= " SELECT  SUM(tblFlowerRecipes.Stems) AS Stems "
        strSql &= " FROM tblRecipes AS tblRecipes2 INNER JOIN tblFlowerRecipes ON tblRecipes2.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        strSql &= " WHERE tblRecipes2.RecipeId =  tblRecipes.RecipeId "
        strSql &= " ) "
        strSql &= " FROM tblRecipes "
        strSql &= " WHERE RecipeId IN(" & strIds & ") "
        strSql &= " UNION ALL "
        ' The combo stem total is divided by the total component quantity, both cast to Float to
        ' avoid integer division. Using the earlier example, 25 stems over 3 units gives about
        ' 8.33.
        strSql &= " SELECT ComboId, StemsPerBunch = ( "
        strSql &= " CAST((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems "
        strSql &= " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
        strSql &= " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        strSql &= " WHERE ComboId = tblCombos.ComboId) AS Float) / "
        strSql &= " CAST((SELECT SUM(tblComboRecipes.Quantity) AS Pack "
        strSql &= " FROM tblComboRecipes WHERE ComboId = tblCombos.ComboId) AS Float) "
        strSql &= ")"
        strSql &= " FROM tblCombos "
        strSql &= " WHERE ComboId IN(" & strIds & ") "
        Return Me.GetDataTable(strSql)
    End Function

    ''' <summary>
    ''' Copies one column's values from dtValues into the table, row by row, matched on RecipeId.
    ''' dtValues must contain both FieldName and RecipeId columns.
    ''' </summary>
    Public Function SaveProductFieldValue(ByVal TableName As String, ByVal FieldName As String, ByVal dtValues As DataTable) As Boolean
        Dim strSql As String = ""
        Dim con As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim Success As Boolean = False

        ' The connection opens outside the Try, so a failure to connect throws to the caller
        ' instead of returning False.
        con.Open()
        cmd.Connection = con
        Try
            For Each dr As DataRow In dtValues.Rows
                strSql = "UPDATE " & TableName
                strSql &= " SET " & FieldName & " = @FieldValue"
                strSql &= " WHERE RecipeId = @RecipeId"

                ' The same command is reused for every row. Clearing the parameters stops a second
                ' @FieldValue from being added on the next pass.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@FieldValue", dr(FieldName))
                cmd.Parameters.AddWithValue("@RecipeId", dr("RecipeId"))
                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()
            Next
            ' Each UPDATE runs on its own with no transaction. If a later row fails, the earlier
            ' rows stay updated and the function returns False.
            Success = True
        Catch ex As Exception
            Success = False

        Finally
            con.Close()
            cmd.Dispose()
        End Try
        Return Success
    End Function

#Region "Documents"
    ''' <summary>
    ''' Looks up a document by name, preferring rows that have a FunctionName. An empty or Nothing
    ''' name becomes Name = NULL, which under standard SQL null comparison matches nothing.
    ''' </summary>
    Public Function GetDocument(ByVal DocumentName As String) As DataTable
        Dim strSql As String = ""
        Dim dt As New DataTable
        strSql = "SELECT * FROM tblDocuments WHERE Name = " & FormatSQLString(DocumentName)
        strSql &= " AND FunctionName IS NOT NULL"
        dt = GetDataTable(strSql)
        ' If no row for the name has a FunctionName, the query is repeated without that condition
        ' and all rows with the name are returned.
        If dt.Rows.Count = 0 Then
            strSql = ""
            strSql = "SELECT * FROM tblDocuments WHERE Name = " & FormatSQLString(DocumentName)
            dt = GetDataTable(strSql)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Resolves a document in three steps, each tried only when the one before returned no rows: an
    ''' exact name and function match, then the name with a NULL function, then any document with
    ''' that function name.
    ''' </summary>
    Public Function GetDocument(ByVal DocumentName As String, ByVal FunctionName As String) As DataTable
        Dim strSql As New StringBuilder
        Dim dt As New DataTable
        strSql.AppendFormat("SELECT * FROM tblDocuments WHERE Name = {0}", FormatSQLString(DocumentName))
        strSql.AppendFormat(" AND FunctionName = {0}", FormatSQLString(FunctionName))
        dt = GetDataTable(strSql.ToString)
        If dt.Rows.Count = 0 Then
            strSql.Clear()
            strSql.AppendFormat("SELECT * FROM tblDocuments WHERE Name = {0} AND FunctionName IS NULL", FormatSQLString(DocumentName))
            dt = GetDataTable(strSql.ToString)
        End If
        ' This last fallback ignores the document name entirely, so it can return documents with
        ' other names that share the function.
        If dt.Rows.Count = 0 Then
            strSql.Clear()
            strSql.AppendFormat("SELECT * FROM tblDocuments WHERE FunctionName = {0}", FormatSQLString(FunctionName))
            dt = GetDataTable(strSql.ToString)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Returns every element row belonging to one document id.
    ''' </summary>
    Public Function GetDocumentElements(ByVal DocumentId As Integer) As DataTable
        Dim strSql As String = ""
        strSql = "SELECT * FROM tblDocumentElements WHERE DocumentId = " & DocumentId.ToString
        Return GetDataTable(strSql)
    End Function
#End Region

    Public Function GetMonetaryAdjustmentTypes() As DataTable
        Dim strSQL As String, dt As DataTable

        strSQL = " SELECT * FROM tblMonetaryAdjustmentTypes"

        dt = Me.GetDataTable(strSQL)

        Return dt
    End Function

    ''' <summary>
    ''' Returns the first row for the given id, or Nothing when no row matches, because drResult is
    ''' never assigned in that case.
    ''' </summary>
    Public Function GetMonetaryAdjustmentType(ByVal Id As Integer) As DataRow
        Dim strSQL As String, dt As DataTable
        Dim drResult As DataRow

        strSQL = " SELECT * FROM tblMonetaryAdjustmentTypes"
        strSQL &= " WHERE MonetaryAdjustmentTypeId = " & Id.ToString

        dt = Me.GetDataTable(strSQL)

        If dt.Rows.Count > 0 Then
            drResult = dt.Rows(0)
        End If

        Return drResult
    End Function

#Region "Geografic Information"
    Public Function GetCountries() As DataTable
        Return GetDataTable("SELECT * FROM tblCountries")
    End Function
    Public Function GetStates(ByVal CountryId As Integer) As DataTable
        Return GetDataTable("SELECT * FROM tblStates WHERE CountryId = " & CountryId.ToString)
    End Function
    ''' <summary>
    ''' Looks up states by code rather than by country. A Nothing code throws a
    ''' NullReferenceException at the Replace call.
    ''' </summary>
    Public Function GetStates(ByVal Code As String) As DataTable
        ' Apostrophes are doubled here, the SQL escape for a quote, instead of being turned into
        ' backticks. A code containing an apostrophe is therefore matched literally.
        Return GetDataTable("SELECT * FROM tblStates WHERE Code ='" & Code.Replace("'", "''") & "'")
    End Function
    Public Function GetCurrencies() As DataTable
        Return GetDataTable("SELECT * FROM TblCurrencies ")
    End Function
    Public Function GetCities() As DataTable
        Return GetDataTable("SELECT * FROM qryCities order by Country , City asc ")
    End Function
    ''' <summary>
    ''' Returns the cities of one state, ordered by name.
    ''' </summary>
    Public Function GetCities(ByVal StateId As Integer) As DataTable
        Return GetDataTable("SELECT * FROM tblCities WHERE StateId = " & StateId.ToString & " Order By Name ASC")
    End Function
    Public Function GetMasterAccounts() As DataTable
        Return GetDataTableInStoredProcedure("[MarginOperation].[GetMasterAccounts]", Nothing)
    End Function
    ''' <summary>
    ''' Updates a city when CityId is zero or more, and inserts a new city for any negative CityId.
    ''' It returns False on any database error.
    ''' </summary>
    Public Function SaveCity(ByVal CityId As Integer, ByVal StateId As Integer, ByVal CityName As String, ByVal CityCode As String) As Boolean
        Dim strSql As String = ""
        Dim con As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        ' GetNextID is called before the branch, so it runs on updates as well as inserts.
        Dim NewCityId As Integer = GetNextID("tblCities", "CityId")
        Dim Success As Boolean = False
        ' The UPDATE changes only Name and Code. The StateId argument is used only when inserting.
        If CityId >= 0 Then
            strSql = " UPDATE tblCities SET "
            strSql &= " Name = " & FormatSQLString(CityName) & ","
            strSql &= " Code = " & FormatSQLString(CityCode)
            strSql &= " WHERE CityId = " & CityId.ToString
        Else
            strSql = " INSERT INTO tblCities (CityId, StateId, Name, Code) VALUES ("
            strSql &= NewCityId.ToString & ","
            strSql &= StateId.ToString & ","
            strSql &= FormatSQLString(CityName) & ","
            strSql &= FormatSQLString(CityCode) & ")"
            CityId = NewCityId
        End If

        Try
            con.Open()
            cmd.Connection = con
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()
            Success = True
        Catch ex As Exception
            CityId = -1
            Success = False
        Finally
            con.Close()
            cmd.Dispose()
            con.Dispose()
        End Try
        Return Success

    End Function
    ''' <summary>
    ''' Calls the DeleteCity stored procedure and returns the Boolean in the first column of the
    ''' result. If there are several rows, the last row read determines the result. Errors are
    ''' rethrown after result is set to False.
    ''' </summary>
    Public Function DeleteCity(ByVal CityId As Integer) As Boolean
        Dim con As New SqlClient.SqlConnection(ConnectionString)
        Dim result As Boolean = False
        Dim dr As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Dim strSql As String = "DeleteCity"
        Try
            con.Open()
            cmd.Connection = con
            cmd.CommandText = strSql
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@CityId", CityId)
            ' ExecuteReader is used instead of ExecuteNonQuery because the procedure reports its
            ' outcome as a result set. An empty result leaves result False.
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                While dr.Read
                    result = dr.GetBoolean(0)
                End While
            End If
        Catch ex As Exception
            result = False
            Throw ex
        Finally
            con.Close()
            cmd.Dispose()
            con.Dispose()
            If Not dr Is Nothing Then dr.Close()
        End Try
        Return result
    End Function

#End Region

#Region "Pictures"

#Region "NewPictures"

    ''' <summary>
    ''' Calls SavePictureCentralDefinition with the picture id, table name, relative path and
    ''' product Guid. The Using blocks dispose the command and connection, and any exception reaches
    ''' the caller.
    ''' </summary>
    Shared Sub SaveNewPictureCentralDefinition(ByVal PictureId As String, ByVal TableName As String, ByVal RelativePath As String, ProductIdentifier As Guid, ByVal ConnectionString As String)
        Using conn As New SqlClient.SqlConnection(ConnectionString)
            Using cmd As New SqlClient.SqlCommand("SavePictureCentralDefinition", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@PictureId", PictureId)
                cmd.Parameters.AddWithValue("@TableName", TableName)
                cmd.Parameters.AddWithValue("@RelativePath", RelativePath)
                cmd.Parameters.AddWithValue("@ProductIdentifier", ProductIdentifier)
                cmd.Connection.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Records a picture for an entity through the SavePicture procedure, with a 200-second command
    ''' timeout. It returns True on success and throws on failure, so it never returns False.
    ''' </summary>
    Shared Function SaveNewPicture(ByVal PictureId As String, ByVal TableName As String, ByVal EntityId As Integer, ByVal RelativePath As String, ByVal ConnectionString As String, Optional ByVal RecipeNumber As String = "") As Boolean
        Dim sqlConnection As New SqlClient.SqlConnection(ConnectionString)
        Dim sqlCommand As New SqlClient.SqlCommand
        sqlConnection.Open()
        sqlCommand.Connection = sqlConnection
        sqlCommand.CommandType = CommandType.Text
        sqlCommand.CommandTimeout = 200
        Try
            Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
            Dim strSQL As String = ""
            sqlCommand.CommandType = CommandType.StoredProcedure
            sqlCommand.CommandText = "SavePicture"
            sqlCommand.Parameters.AddWithValue("@PictureId", PictureId)
            sqlCommand.Parameters.AddWithValue("@TableName", TableName)
            sqlCommand.Parameters.AddWithValue("@EntityId", EntityId)
            sqlCommand.Parameters.AddWithValue("@RelativePath", RelativePath)
            ' An empty or Nothing RecipeNumber is sent as DBNull, so the procedure receives a SQL
            ' NULL rather than an empty string.
            If Not String.IsNullOrEmpty(RecipeNumber) Then
                sqlCommand.Parameters.AddWithValue("@RecipeNumber", RecipeNumber)
            Else
                sqlCommand.Parameters.AddWithValue("@RecipeNumber", DBNull.Value)
            End If
            sqlCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Throw ex
        Finally
            sqlConnection.Close()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
            sqlCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Does the same for central pictures through the schema-qualified procedure, keyed by a Guid
    ''' entity id instead of an Integer. Errors are rethrown.
    ''' </summary>
    Shared Function SaveCentralNewPicture(ByVal PictureId As String, ByVal TableName As String, ByVal EntityId As Guid, ByVal RelativePath As String, ByVal ConnectionString As String) As Boolean
        Dim sqlConnection As New SqlClient.SqlConnection(ConnectionString)
        Dim sqlCommand As New SqlClient.SqlCommand
        sqlConnection.Open()
        sqlCommand.Connection = sqlConnection
        sqlCommand.CommandType = CommandType.Text
        sqlCommand.CommandTimeout = 200
        Try
            Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
            Dim strSQL As String = ""
            sqlCommand.CommandType = CommandType.StoredProcedure
            sqlCommand.CommandText = "[Products].[SaveCentralPicture]"
            sqlCommand.Parameters.AddWithValue("@PictureId", PictureId)
            sqlCommand.Parameters.AddWithValue("@TableName", TableName)
            sqlCommand.Parameters.AddWithValue("@EntityId", EntityId)
            sqlCommand.Parameters.AddWithValue("@RelativePath", RelativePath)

            sqlCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Throw ex
        Finally
            sqlConnection.Close()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
            sqlCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a product picture link through SaveProductPicture, passing ProductPictureId in
    ''' addition to the fields SaveNewPicture sends. The result is True or an exception.
    ''' </summary>
    Shared Function SaveProductPicture(ByVal PictureId As String, ByVal TableName As String, ByVal EntityId As Integer, ByVal RelativePath As String, ByVal ConnectionString As String, ByVal ProductPictureId As String) As Boolean
        Dim sqlConnection As New SqlClient.SqlConnection(ConnectionString)
        Dim sqlCommand As New SqlClient.SqlCommand
        sqlConnection.Open()
        sqlCommand.Connection = sqlConnection
        sqlCommand.CommandType = CommandType.Text
        sqlCommand.CommandTimeout = 200
        Try
            Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
            Dim strSQL As String = ""
            sqlCommand.CommandType = CommandType.StoredProcedure
            sqlCommand.CommandText = "SaveProductPicture"
            sqlCommand.Parameters.AddWithValue("@PictureId", PictureId)
            sqlCommand.Parameters.AddWithValue("@TableName", TableName)
            sqlCommand.Parameters.AddWithValue("@EntityId", EntityId)
            sqlCommand.Parameters.AddWithValue("@RelativePath", RelativePath)
            sqlCommand.Parameters.AddWithValue("@ProductPictureId", ProductPictureId)
            sqlCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Throw ex
        Finally
            sqlConnection.Close()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
            sqlCommand.Dispose()
        End Try
    End Function


#End Region
#Region "Get Picture Azure"
    ''' <summary>
    ''' Returns all picture rows for one table name and entity, queried through the instance's own
    ''' GetDataTable.
    ''' </summary>
    Public Function GetPicture(ByVal TableName As String, ByVal EntityId As Integer, ByVal ConnectionString As String) As DataTable
        Dim strSQl As String = ""
        strSQl = " SELECT * FROM tblPictures WHERE TableName = " & FormatSQLString(TableName)
        strSQl &= " AND EntityId = " & EntityId.ToString
        Return GetDataTable(strSQl)
    End Function

    ''' <summary>
    ''' Returns the PictureId of the first matching picture row, using the connection string passed
    ''' in rather than the instance's.
    ''' </summary>
    Public Function GetPictureId(ByVal EntityId As Integer, ByVal TableName As String, ByVal ConnectionString As String) As String
        Dim oConn As New SqlClient.SqlConnection(ConnectionString)
        Dim oCmd As New SqlClient.SqlCommand
        Dim blnSuccess As Boolean, strID As String
        Dim strSQL As String

        strID = ""
        oConn.Open()
        oCmd.Connection = oConn
        oCmd.CommandType = CommandType.Text
        oCmd.CommandTimeout = 200

        Try
            strSQL = " SELECT PictureId FROM tblPictures WHERE EntityId = " & EntityId.ToString & " AND TableName = " & FormatSQLString(TableName)
            oCmd.CommandText = strSQL
            ' When no row matches, ExecuteScalar returns Nothing and ToString throws. The Catch
            ' turns that into "". A DBNull value also yields "".
            strID = oCmd.ExecuteScalar.ToString

        Catch ex As Exception
            strID = ""
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
            oCmd.Dispose()
        End Try
        Return strID
    End Function

    ''' <summary>
    ''' Works like GetPictureId but returns RelativePath. A missing row, a NULL path and a database
    ''' error all give "".
    ''' </summary>
    Public Function GetPictureRelativePath(ByVal EntityId As Integer, ByVal TableName As String, ByVal ConnectionString As String) As String
        Dim oConn As New SqlClient.SqlConnection(ConnectionString)
        Dim oCmd As New SqlClient.SqlCommand
        Dim blnSuccess As Boolean, strID As String
        Dim strSQL As String

        strID = ""
        oConn.Open()
        oCmd.Connection = oConn
        oCmd.CommandType = CommandType.Text
        oCmd.CommandTimeout = 200

        Try
            strSQL = " SELECT RelativePath FROM tblPictures WHERE EntityId = " & EntityId.ToString & " AND TableName = " & FormatSQLString(TableName)
            oCmd.CommandText = strSQL
            strID = oCmd.ExecuteScalar.ToString

        Catch ex As Exception
            strID = ""
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
            oCmd.Dispose()
        End Try
        Return strID
    End Function

    ''' <summary>
    ''' Returns the picture rows for a table name as an enumerable of DataRow, or Nothing if loading
    ''' fails. The Finally block runs after the return value has been built.
    ''' </summary>
    Public Function GetPicturesInAzureByTableName(ByVal TableName As String) As System.Collections.IEnumerable
        Dim oConn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim oCmd As New SqlClient.SqlCommand
        Dim blnSuccess As Boolean
        Dim strSQL As String

        oConn.Open()
        oCmd.Connection = oConn
        oCmd.CommandType = CommandType.Text
        oCmd.CommandTimeout = 200

        Try
            strSQL = " SELECT * FROM tblPictures WHERE TableName = " & FormatSQLString(TableName)
            oCmd.CommandText = strSQL
            ' The rows come from GetDataTable, which opens its own connection.
            Return Me.GetDataTable(strSQL).AsEnumerable()
        Catch ex As Exception
            Return Nothing
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
            oCmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the picture rows for one entity and table name.
    ''' </summary>
    Public Function GetPictures(ByVal EntityId As Integer, ByVal TableName As String) As DataTable
        Dim strSQL As String, dt As DataTable

        ' EntityId passes through FormatSQLString, so it is written quoted, for example '5'. An id
        ' of 0 becomes '0', not NULL, because "0" is not empty.
        strSQL = " SELECT * FROM tblPictures WHERE TableName = " & FormatSQLString(TableName) & " AND EntityId = " & FormatSQLString(EntityId)

        dt = Me.GetDataTable(strSQL)

        Return dt
    End Function
#End Region
#End Region

    ''' <summary>
    ''' Returns every weekly calendar row in ascending id order.
    ''' </summary>
    Public Function GetCalendarWeeks() As DataTable
        Dim strSql As String
        strSql = " SELECT * FROM tblWeeklyCalendar ORDER BY WeeklyCalendarId ASC"
        Return GetDataTable(strSql)
    End Function

    ''' <summary>
    ''' Finds a picture path for an entity, optionally narrowed by two comma-separated tags matched
    ''' against RecipeNumber. Any failure returns "".
    ''' </summary>
    Public Function GetPictureRelativePathByTags(ByVal EntityId As Integer, ByVal TableName As String, ByVal ConnectionString As String, ByVal Tags As String) As String


        Dim oConn As New SqlClient.SqlConnection(ConnectionString)
        Dim oCmd As New SqlClient.SqlCommand
        Dim blnSuccess As Boolean, strID As String
        Dim strSQL As String

        strID = ""
        oConn.Open()
        oCmd.Connection = oConn
        oCmd.CommandType = CommandType.Text
        oCmd.CommandTimeout = 200

        Try
            ' Without tags, the first row returned by the unfiltered query supplies the path.
            If String.IsNullOrEmpty(Tags) Then
                strSQL = " Select RelativePath FROM tblPictures WHERE EntityId = " & EntityId.ToString & " And TableName = " & FormatSQLString(TableName)
            Else
                strSQL = " Select TOP 1 RelativePath FROM tblPictures WHERE EntityId = " & EntityId.ToString & " And TableName = " & FormatSQLString(TableName) & " And (RecipeNumber Like @FirstTag OR RecipeNumber Like @SecondTag)"
                ' "A12,B7" becomes the patterns %A12% and %B7%, and either may match. The pieces
                ' are not trimmed, so "A12, B7" searches for "% B7%". A tag string with no comma
                ' throws on index 1, which the Catch turns into "".
                oCmd.Parameters.AddWithValue("@FirstTag", "%" & Tags.Split(",")(0) & "%")
                oCmd.Parameters.AddWithValue("@SecondTag", "%" & Tags.Split(",")(1) & "%")
            End If

            oCmd.CommandText = strSQL
            strID = oCmd.ExecuteScalar.ToString

        Catch ex As Exception
            strID = ""

        Finally

            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
            oCmd.Dispose()
        End Try
        Return strID

    End Function

#Region "BaseDAO"
    ''' <summary>
    ''' Runs a stored procedure through a remote HTTP service and rebuilds the reply as a DataTable
    ''' named after the procedure. It returns Nothing when the body is empty or the service reports
    ''' an exception.
    ''' </summary>
    Public Function ExecuteProcedureFromUrl(url As String, nameProcedure As String, parameters As GalviNor.Core.Runtime.Parameter()) As DataTable
        ' The procedure name and its parameters are wrapped in one StoreProcedureParameter, which
        ' is passed as the single argument named "args".
        Dim args As Parameter() = New Parameter(0) {(BuildParameter(BuildStoreProcedureParameter(nameProcedure, parameters), "args", GalviNor.Core.Runtime.ParameterDirection.ValueRW, True))}

        Dim payload = GetRequestPayload("ExecuteProcedure", "BaseDataAccess", args)

        Dim requestPayload As String = JsonConvert.SerializeObject(payload)

        ' HTTP error statuses make GetResponse throw a WebException, which is not caught here.
        Dim responseHttpBase As HttpWebResponse = GeneralInvoke(url, requestPayload)

        Dim dataResponse As Stream = responseHttpBase.GetResponseStream()
        Dim read As New StreamReader(dataResponse)

        Dim responseFromServer As String
        Try
            responseFromServer = read.ReadToEnd()
        Finally
            read.Close()
            responseHttpBase.Close()
        End Try
        Dim rpse As ServiceResult = Nothing

        If Not String.IsNullOrEmpty(responseFromServer) Then
            ' The reply is a JSON object whose "d" property holds the service result as a string,
            ' so it is parsed twice.
            Dim response As String = JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JToken)(responseFromServer)("d").ToString()
            ' In Visual Basic, "\n" and "\r" are two-character strings (a backslash and a letter),
            ' not control characters. These lines therefore remove literal escape sequences from
            ' the text.
            response = response.Replace("\n", String.Empty)
            response = response.Replace("\r", String.Empty)
            rpse = JsonConvert.DeserializeObject(Of ServiceResult)(response)
        End If

        ' If the service reports an exception, the method returns Nothing and the exception is not
        ' rethrown.
        If rpse Is Nothing OrElse Not rpse.Exception Is Nothing Then
            Return Nothing
        End If
        ' TransformServiceResult replaces the serialized Value with a DataTable, so the DirectCast
        ' depends on that conversion having run.
        rpse = TransformServiceResult(rpse, nameProcedure)
        Return DirectCast((rpse.Value), DataTable)

    End Function

    ''' <summary>
    ''' Converts a successful result's Value, JSON text with a Data node, into a DataTable. It
    ''' returns the same result object with Value replaced, returns failed results unchanged, and
    ''' returns Nothing when there is no Data.
    ''' </summary>
    Private Function TransformServiceResult(result As ServiceResult, dataTableName As String) As ServiceResult
        If Not result Is Nothing AndAlso (result.Exception Is Nothing) Then
            Dim value As Object = JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JToken)(result.Value.ToString())
            Dim values As Newtonsoft.Json.Linq.JToken = Nothing
            ' Data may be an array, in which case only its first element is used, or a single
            ' object.
            If Not value("Data") Is Nothing Then
                If value("Data").GetType() Is GetType(JArray) Then
                    values = value("Data")(0)
                Else
                    values = value("Data")
                End If
            End If

            If Not values Is Nothing Then
                Dim dtResult As New DataTable()
                dtResult.TableName = dataTableName
                ' Column names come from the Columns array and are trimmed, so "Id " becomes Id.
                ' The columns get no explicit DataType, so each uses the DataColumn default of
                ' String.
                Dim columns As List(Of String) = JsonConvert.DeserializeObject(Of JArray)(values("Columns").ToString()).ToObject(Of List(Of String))()
                Dim dataColumns As System.Data.DataColumn() = columns.Select(Function(x) New System.Data.DataColumn(x.Trim())).ToArray()
                dtResult.Columns.AddRange(dataColumns)
                ' Rows is an array of arrays. Given Columns ["Id","Name"] and Rows
                ' [[1,"A"],[2,"B"]], the table holds two rows.
                Dim rows As Object = JsonConvert.DeserializeObject(Of JArray)(values("Rows").ToString()).ToObject(Of List(Of List(Of Object))).ToArray()
                For Each row As List(Of Object) In rows
                    ' Each inner list fills the columns by position. A list with more values than
                    ' there are columns makes Rows.Add throw.
                    dtResult.Rows.Add(row.ToArray())
                Next
                result.Value = dtResult
                Return result
            ElseIf Not result.Exception Is Nothing Then
                Return result
            End If
        ElseIf Not result.Exception Is Nothing Then
            Return result
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Creates a runtime Parameter with the given direction and name, a Type of Nothing, and
    ''' SerializedValue True unless the caller says otherwise.
    ''' </summary>
    Public Function BuildParameter(value As Object, nameParameter As String, Direction As GalviNor.Core.Runtime.ParameterDirection, Optional SerializedValue As Boolean = True) As Parameter
        Return New Parameter With {.Direction = Direction, .Name = nameParameter, .SerializedValue = SerializedValue, .Type = Nothing,
            .Value = value
        }

    End Function
    ''' <summary>
    ''' Carries the procedure name and its parameter list as the value of the "args" parameter, and
    ''' is serialized into the request.
    ''' </summary>
    Public Class StoreProcedureParameter
        Public Property Name As String
        Public Property Parameters As List(Of GalviNor.Core.Runtime.Parameter)
    End Class
    ''' <summary>
    ''' Posts the payload as UTF-8 text and returns the response open. The caller must read and
    ''' close it.
    ''' </summary>
    Private Function GeneralInvoke(url As String, requestPayload As String) As HttpWebResponse
        Dim urlTemp As Object = New Uri(url)
        Dim hrw As WebRequest = WebRequest.Create(urlTemp)
        hrw.Method = "POST"
        hrw.ContentType = "text/plain; charset=UTF-8"
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(requestPayload)
        ' ContentLength is the byte count, not the character count. For example, "é" is one
        ' character but two bytes in UTF-8.
        hrw.ContentLength = byteArray.Length
        Dim dataStream As Stream = hrw.GetRequestStream()
        dataStream.Write(byteArray, 0, byteArray.Length)
        dataStream.Close()
        Dim response As WebResponse = hrw.GetResponse()
        Return DirectCast(response, HttpWebResponse)
    End Function
    ''' <summary>
    ''' The anonymous type's property names become the JSON keys of the request, so renaming any of
    ''' them changes what the service receives. Each call gets a new RequestID and a new
    ''' ServiceSession.
    ''' </summary>
    Private Function GetRequestPayload(methodName As String, serviceName As String, parameters As GalviNor.Core.Runtime.Parameter()) As Object
        Return New With {.MethodName = methodName, .Params = parameters.ToList(), .RequestID = Guid.NewGuid().ToString(), .SerializerType = "GalviNor.Core.Serialization.JsonSerializer, GalviNor.Core.Serialization", .ServiceName = serviceName, .Session = New ServiceSession()}
    End Function

    ''' <summary>
    ''' Copies the parameter array into a list. A Nothing array makes ToList throw an
    ''' ArgumentNullException.
    ''' </summary>
    Private Function BuildStoreProcedureParameter(StoreProcedureName As String, parameters As GalviNor.Core.Runtime.Parameter()) As StoreProcedureParameter
        Dim params As New StoreProcedureParameter
        params.Name = StoreProcedureName
        params.Parameters = parameters.ToList()
        Return params
    End Function
#End Region

End Class

' Reads and writes accounting figures for quality credits and monthly flower returns in SQL
' Server. Methods that query directly open their own connection from ConnectionString and close it
' in Finally. Quality-credit methods sum bunch cost over a date window for one customer group, and
' a group id of -2 selects customers that belong to no group. Flower-return rows are keyed by
' flower type, nullable grade, color and variety ids, and a month-end closing id, and the read,
' save and delete methods taking nullable ids turn a missing id into IS NULL.
' SaveFlowerReturnsPurchasesInfo rebuilds a closing's rows inside one transaction and passes the
' same command to DistributeFlowerReturns so that step commits or rolls back with them.
Imports System.Data.SqlClient
Partial Public Class DataManagerAccounting
    Inherits DataManagerCommon

#Region " Functions "

    ''' <summary>
    ''' Sums Bunches times FlowerCost of bulk quality credits for flowers with the given
    ''' dumped-flower name, created from the start of DateFrom to the end of DateTo. It covers one
    ''' customer group or, when CustomerGroupId is -2, customers with no group. Both grouping
    ''' columns are pinned by the WHERE clause, so at most one row comes back. When no credit
    ''' matches, no row is returned and the loop leaves the result at 0.
    ''' </summary>
    Public Function GetQualityCreditsBulk(ByVal CustomerGroupId As Integer, ByVal Name As String, ByVal DateFrom As String, ByVal DateTo As String) As Single
        Dim connection As New SqlConnection(ConnectionString)
        Dim command As New SqlCommand
        connection.Open()
        command.Connection = connection
        ' Date text is joined in SQL to ' 00:00' and ' 23:59:59.997', so DateTo covers its whole
        ' day. 23:59:59.997 is the last value SQL Server datetime holds before midnight, and .999
        ' would round into the next day. The group id is written into the text rather than passed
        ' as a parameter because -2 needs IS NULL, which = cannot express.
        command.CommandText = _
        "SELECT ISNULL(SUM(qryBulkQualityCredits.Bunches*qryBulkQualityCredits.FlowerCost),0) AS Cost FROM qryBulkQualityCredits RIGHT OUTER JOIN qryFlowersDumped ON qryFlowersDumped.POLineId = qryBulkQualityCredits.POLineId " & _
        "LEFT OUTER JOIN qryGroupsAndCustomers ON qryBulkQualityCredits.CustomerId = qryGroupsAndCustomers.CustomerId WHERE qryBulkQualityCredits.DateCreated BETWEEN @DateFrom + ' 00:00' AND @DateTo + ' 23:59:59.997' AND qryGroupsAndCustomers.GroupId" & _
        IIf(CustomerGroupId = -2, " IS NULL", " = " & CustomerGroupId.ToString) & _
        " AND qryFlowersDumped.Name = @Name" & _
        " GROUP BY qryGroupsAndCustomers.GroupId, qryFlowersDumped.Name "
        ' Nothing becomes empty text, so each date parameter is always given a string value.
        command.Parameters.AddWithValue("@DateFrom", If(DateFrom, String.Empty))
        command.Parameters.AddWithValue("@DateTo", If(DateTo, String.Empty))
        ' Name may arrive as a quoted SQL literal such as N'Rose' or 'Baby''s Breath'. It is
        ' reduced to Rose or Baby's Breath so it compares with the stored name as a plain
        ' parameter value.
        command.Parameters.AddWithValue("@Name", UnquoteSqlLiteral(If(Name, String.Empty)))
        Dim dr As SqlDataReader
        Try
            GetQualityCreditsBulk = 0
            dr = command.ExecuteReader
            While dr.Read
                ' CSng narrows the SQL sum to Single. Adding over every row read keeps the total
                ' right even if more than one row came back.
                GetQualityCreditsBulk += CSng(dr("Cost"))
            End While
        Catch ex As Exception
            ' Any failure, including date text SQL Server cannot convert, is passed on to the
            ' caller.
            Throw
        Finally
            ' Runs on success and on rethrow alike, so the connection is released before an
            ' exception reaches the caller.
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Computes the same credit sum as the bulk version, but over product quality credits for one
    ''' recipe, with RecipeId and the group id written into the SQL text. Grouping also by
    ''' ProductName can yield one row per product name under that recipe. The loop adds all of those
    ''' rows, so the result is the recipe's total.
    ''' </summary>
    Public Function GetQualityCreditsByProduct(ByVal CustomerGroupId As Integer, ByVal RecipeId As Integer, ByVal DateFrom As String, ByVal DateTo As String) As Single
        Dim connection As New SqlConnection(ConnectionString)
        Dim command As New SqlCommand
        connection.Open()
        command.Connection = connection
        command.CommandText = _
        " SELECT ISNULL(SUM(Bunches*FlowerCost),0) AS Cost FROM qryProductQualityCredits RIGHT OUTER JOIN tblProductOrderLines " & _
        " ON qryProductQualityCredits.POLineId = tblProductOrderLines.POLineId LEFT OUTER JOIN qryGroupsAndCustomers ON qryProductQualityCredits.CustomerId = qryGroupsAndCustomers.CustomerId WHERE qryProductQualityCredits.DateCreated BETWEEN @DateFrom + ' 00:00' AND @DateTo + ' 23:59:59.997' AND " & _
        "tblProductOrderLines.RecipeId = " & RecipeId.ToString & " AND qryGroupsAndCustomers.GroupId" & _
        IIf(CustomerGroupId = -2, " IS NULL", " = " & CustomerGroupId.ToString) & _
        " GROUP BY ProductName,tblProductOrderLines.RecipeId,qryGroupsAndCustomers.GroupId"
        command.Parameters.AddWithValue("@DateFrom", If(DateFrom, String.Empty))
        command.Parameters.AddWithValue("@DateTo", If(DateTo, String.Empty))
        Dim dr As SqlDataReader
        Try
            GetQualityCreditsByProduct = 0
            dr = command.ExecuteReader
            While dr.Read
                GetQualityCreditsByProduct += CSng(dr("Cost"))
            End While
        Catch ex As Exception
            ' Rethrows unchanged so a failing query is not reported as a zero credit.
            Throw
        Finally
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Units stored for one type, grade, color, variety, year and month. ExecuteScalar
    ''' reads only the first row's value if several match. Any failure returns 0, including no
    ''' matching row (ExecuteScalar gives Nothing) or a NULL Units value. Callers therefore cannot
    ''' tell a missing row from a stored zero.
    ''' </summary>
    Public Function GetUnitsFlowerReturns(ByVal TypeId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal VarietyId As Integer, ByVal Month As Integer, ByVal Year As Integer) As Integer
        Dim sql As String
        Dim connection As New SqlConnection(ConnectionString)
        Dim command As New SqlCommand
        Try
            ' Opening the connection sits inside this Try, so an unreachable server also returns 0
            ' instead of throwing.
            connection.Open()
            command.Connection = connection
            command.CommandText = _
            " SELECT Units FROM tblFlowerReturns WHERE FlowerTypeId = " & TypeId.ToString & _
            "  AND FlowerGradeId = " & GradeId.ToString & _
            " AND FlowerColorId = " & ColorId.ToString & _
            " AND FlowerVarietyId = " & VarietyId.ToString & _
            " AND Year = " & Year.ToString & _
            " AND Month = " & Month.ToString
            Return Integer.Parse(command.ExecuteScalar)
        Catch ex As Exception
            Return 0
        Finally
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Mirrors GetUnitsFlowerReturns for StemPrice. A missing row, a NULL price or any error all
    ''' return 0.
    ''' </summary>
    Public Function GetStemPriceFlowerReturns(ByVal TypeId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal VarietyId As Integer, ByVal Month As Integer, ByVal Year As Integer) As Decimal
        Dim sql As String
        Dim connection As New SqlConnection(ConnectionString)
        Dim command As New SqlCommand
        Try
            connection.Open()
            command.Connection = connection
            command.CommandText = _
            " SELECT StemPrice FROM tblFlowerReturns WHERE FlowerTypeId = " & TypeId.ToString & _
            "  AND FlowerGradeId = " & GradeId.ToString & _
            " AND FlowerColorId = " & ColorId.ToString & _
            " AND FlowerVarietyId = " & VarietyId.ToString & _
            " AND Year = " & Year.ToString & _
            " AND Month = " & Month.ToString
            Return Decimal.Parse(command.ExecuteScalar)
        Catch ex As Exception
            Return 0
        Finally
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds a WHERE clause that matches the five-part key exactly, with a Nothing grade, color or
    ''' variety becoming IS NULL because = NULL never matches in SQL. For example, TypeId 3 with
    ''' only ColorId 7 set gives FlowerTypeId = 3 AND FlowerGradeId IS NULL AND FlowerColorId = 7
    ''' AND FlowerVarietyId IS NULL, then the closing id test.
    ''' </summary>
    Public Function GetFlowerReturns(ByVal TypeId As Integer, ByVal GradeId As Integer?, ByVal ColorId As Integer?, ByVal VarietyId As Integer?, ByVal AccountingMonthEndClosingId As Integer) As DataRow
        Dim sql = _
        " SELECT * FROM tblFlowerReturns WHERE FlowerTypeId = " & TypeId.ToString
        If GradeId.HasValue Then
            sql += " AND FlowerGradeId = " & GradeId.ToString
        Else
            sql += " AND FlowerGradeId IS NULL"
        End If

        If ColorId.HasValue Then
            sql += " AND FlowerColorId = " & ColorId.ToString
        Else
            sql += " AND FlowerColorId IS NULL"

        End If

        If VarietyId.HasValue Then
            sql += " AND FlowerVarietyId = " & VarietyId.ToString
        Else
            sql += " AND FlowerVarietyId IS NULL"
        End If
        sql += " AND AccountingMonthEndClosingId = " & AccountingMonthEndClosingId.ToString

        Try
            ' An empty result makes Rows(0) throw, and the catch turns that into Nothing. Any
            ' other error also returns Nothing. If several rows match, only the first is returned.
            Return Me.GetDataTable(sql).Rows(0)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Upserts one flower return by the same five-part key that GetFlowerReturns and
    ''' DeleteFlowerReturns use. It counts matching rows first. Exactly one match is updated in
    ''' place, while zero or several matches lead to inserting a new row with an id from GetNextID.
    ''' A Nothing Units is stored as 0 on both paths.
    ''' </summary>
    Public Sub SaveFlowerReturn(ByVal TypeId As Integer, ByVal GradeId As Integer?, ByVal ColorId As Integer?, ByVal VarietyId As Integer?, ByVal AccountingMonthEndClosingId As Integer, ByVal Units As Integer?, ByVal StemPrice As Decimal)

        Dim Sql As String
        Dim Id As Integer
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand
        Connection.Open()
        Try
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.CommandText = _
            " SELECT COUNT(*) FROM tblFlowerReturns "
            ' The IS NULL branches end in " AND" with no trailing space. The next fragment always
            ' begins with a space, so the words stay apart.
            Command.CommandText += " WHERE FlowerTypeId = " & TypeId.ToString & " AND "
            If GradeId.HasValue Then
                Command.CommandText += " FlowerGradeId = " & GradeId.ToString & " AND "
            Else
                Command.CommandText += " FlowerGradeId IS NULL AND"
            End If
            If ColorId.HasValue Then
                Command.CommandText += " FlowerColorId = " & ColorId.ToString & " AND "
            Else
                Command.CommandText += " FlowerColorId IS NULL AND"

            End If
            If VarietyId.HasValue Then
                Command.CommandText += " FlowerVarietyId = " & VarietyId.ToString & " AND "
            Else
                Command.CommandText += " FlowerVarietyId IS NULL AND"
            End If


            Command.CommandText += " AccountingMonthEndClosingId = " & AccountingMonthEndClosingId.ToString

            ' The count is compared loosely with 1. Only a single exact match takes the UPDATE
            ' branch, and any other count goes to the INSERT branch.
            If Command.ExecuteScalar = 1 Then
                Command.CommandText = " UPDATE tblFlowerReturns SET"
                If Units.HasValue Then
                    Command.CommandText += " Units = " & Units.ToString & ","
                Else
                    Command.CommandText += " Units = 0,"
                End If
                ' Invariant culture keeps the decimal separator a period, so 1.25 is written as
                ' 1.25 rather than 1,25, which SQL would read as two values.
                Command.CommandText += " StemPrice = " & StemPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Command.CommandText += " WHERE FlowerTypeId = " & TypeId.ToString & " AND "
                If GradeId.HasValue Then
                    Command.CommandText += " FlowerGradeId = " & GradeId.ToString & " AND "
                Else
                    Command.CommandText += " FlowerGradeId IS NULL AND"
                End If
                If ColorId.HasValue Then
                    Command.CommandText += " FlowerColorId = " & ColorId.ToString & " AND "
                Else
                    Command.CommandText += " FlowerColorId IS NULL AND"

                End If
                If VarietyId.HasValue Then
                    Command.CommandText += " FlowerVarietyId = " & VarietyId.ToString & " AND "
                Else
                    Command.CommandText += " FlowerVarietyId IS NULL AND"
                End If


                Command.CommandText += " AccountingMonthEndClosingId = " & AccountingMonthEndClosingId.ToString
                Command.ExecuteNonQuery()
            Else
                ' GetNextID is called without this command, so the id is chosen apart from the
                ' INSERT that uses it.
                Id = GetNextID("tblFlowerReturns", "FlowerReturnId")

                Sql = " INSERT INTO tblFlowerReturns "
                Sql += "(FlowerReturnId, AccountingMonthEndClosingId, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId, Units, StemPrice) VALUES ( "
                Sql += Id.ToString & ","
                Sql += AccountingMonthEndClosingId.ToString & ","
                Sql += TypeId.ToString & ","
                If GradeId.HasValue Then
                    Sql += GradeId.ToString & ","
                Else
                    Sql += "NULL,"
                End If
                If ColorId.HasValue Then
                    Sql += ColorId.ToString & ","
                Else
                    Sql += "NULL,"
                End If
                If VarietyId.HasValue Then
                    Sql += VarietyId.ToString & ","
                Else
                    Sql += "NULL,"
                End If

                If Units.HasValue Then
                    Sql += Units.ToString & ","
                Else
                    Sql += "0,"
                End If

                Sql += StemPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"

                Command.CommandText = Sql
                Command.ExecuteNonQuery()

            End If


        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every row matching the five-part key, with Nothing ids matched as IS NULL. No match
    ''' deletes nothing and raises no error. Errors are rethrown after Finally closes the
    ''' connection.
    ''' </summary>
    Public Sub DeleteFlowerReturns(ByVal TypeId As Integer, ByVal GradeId As Integer?, ByVal ColorId As Integer?, ByVal VarietyId As Integer?, ByVal AccountingMonthEndClosingId As Integer)
        Dim sql As String
        Dim connection As New SqlConnection(ConnectionString)
        Dim command As New SqlCommand
        connection.Open()
        Try
            command.Connection = connection
            command.CommandType = CommandType.Text
            command.CommandText = "  DELETE FROM tblFlowerReturns "
            command.CommandText += " WHERE FlowerTypeId = " & TypeId.ToString & " AND "
            If GradeId.HasValue Then
                command.CommandText += " FlowerGradeId = " & GradeId.ToString & " AND "
            Else
                command.CommandText += " FlowerGradeId IS NULL AND"
            End If
            If ColorId.HasValue Then
                command.CommandText += " FlowerColorId = " & ColorId.ToString & " AND "
            Else
                command.CommandText += " FlowerColorId IS NULL AND"
            End If
            If VarietyId.HasValue Then
                command.CommandText += " FlowerVarietyId = " & VarietyId.ToString & " AND "
            Else
                command.CommandText += " FlowerVarietyId IS NULL AND"
            End If
            command.CommandText += " AccountingMonthEndClosingId = " & AccountingMonthEndClosingId.ToString
            command.ExecuteNonQuery()
        Catch EX As Exception
            Throw EX
        Finally
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Returns all flower returns of one closing, summing Units, Amount and PurchasesAmount per
    ''' key. StemPrice and StemCost are grouped too, so rows sharing a key but differing in price or
    ''' cost stay separate lines. SQL Server sorts NULL lowest, so descending order on the nullable
    ''' ids puts rows with a NULL color, variety or grade after those with a value within each type.
    ''' </summary>
    Public Function GetFlowerReturns(ByVal AccountingMonthEndClosingId As Integer) As DataTable
        Dim sql As String
        sql = "SELECT FlowerTypeId, FlowerColorId, FlowerVarietyId, FlowerGradeId "
        sql += ", SUM(Units) AS Units, StemPrice, SUM(Amount) AS Amount, SUM(PurchasesAmount) AS PurchasesAmount, StemCost"
        sql += " FROM tblFlowerReturns WHERE AccountingMonthEndClosingId = " & AccountingMonthEndClosingId.ToString
        sql += " GROUP BY FlowerTypeId, FlowerColorId, FlowerVarietyId, FlowerGradeId, StemPrice, StemCost"
        sql += " ORDER BY FlowerTypeId ASC, FlowerColorId DESC, FlowerVarietyId DESC, FlowerGradeId DESC "
        Return Me.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Gives the same grouping as GetFlowerReturns for one closing and type, plus type, grade,
    ''' color and variety names. The LEFT OUTER joins keep a return whose id is NULL or unmatched,
    ''' giving it a NULL name instead of dropping it. The names are added to GROUP BY because every
    ''' selected column outside an aggregate must be grouped.
    ''' </summary>
    Public Function GetCompleteFlowerReturns(ByVal AccountingMonthEndClosingId As Integer, ByVal FlowerTypeId As Integer) As DataTable
        Dim sql As String

        sql = " SELECT tblFlowerReturns.FlowerTypeId, tblFlowerReturns.FlowerColorId, tblFlowerReturns.FlowerVarietyId, tblFlowerReturns.FlowerGradeId, "
        sql += " SUM(tblFlowerReturns.Units) AS Units, tblFlowerReturns.StemPrice, SUM(tblFlowerReturns.Amount) AS Amount, "
        sql += " SUM(tblFlowerReturns.PurchasesAmount) AS PurchasesAmount, tblFlowerReturns.StemCost, tblFlowerTypes.Name AS Type, tblFlowerGrades.Name AS Grade, "
        sql += " tblFlowerColors.Name AS Color, tblFlowers.Variety"
        sql += " FROM tblFlowerReturns LEFT OUTER JOIN"
        sql += " tblFlowerGrades ON tblFlowerReturns.FlowerGradeId = tblFlowerGrades.GradeId LEFT OUTER JOIN"
        sql += " tblFlowerTypes ON tblFlowerReturns.FlowerTypeId = tblFlowerTypes.TypeId LEFT OUTER JOIN"
        sql += " tblFlowerColors ON tblFlowerReturns.FlowerColorId = tblFlowerColors.ColorId LEFT OUTER JOIN"
        sql += " tblFlowers ON tblFlowerReturns.FlowerVarietyId = tblFlowers.FlowerId"
        sql += " WHERE tblFlowerReturns.AccountingMonthEndClosingId = " & AccountingMonthEndClosingId.ToString & _
                 " AND tblFlowerReturns.FlowerTypeId = " & FlowerTypeId.ToString
        sql += " GROUP BY tblFlowerReturns.FlowerTypeId, tblFlowerReturns.FlowerColorId, tblFlowerReturns.FlowerVarietyId, tblFlowerReturns.FlowerGradeId, "
        sql += " tblFlowerReturns.StemPrice, tblFlowerReturns.StemCost, tblFlowerTypes.Name, tblFlowerGrades.Name, tblFlowerColors.Name, "
        sql += " tblFlowers.Variety "
        sql += " ORDER BY tblFlowerReturns.FlowerTypeId, tblFlowerReturns.FlowerColorId DESC, tblFlowerReturns.FlowerVarietyId DESC, tblFlowerReturns.FlowerGradeId DESC"

        Return Me.GetDataTable(sql)
    End Function
    ''' <summary>
    ''' Matches the single-closing overload, restricted to one FlowerTypeId and without name
    ''' columns.
    ''' </summary>
    Public Function GetFlowerReturns(ByVal AccountingMonthEndClosingId As Integer, ByVal FlowerTypeId As Integer) As DataTable
        Dim sql As String
        sql = "SELECT FlowerTypeId, FlowerColorId, FlowerVarietyId, FlowerGradeId "
        sql += ", SUM(Units) AS Units, StemPrice, SUM(Amount) AS Amount, SUM(PurchasesAmount) AS PurchasesAmount, StemCost"
        sql += " FROM tblFlowerReturns WHERE AccountingMonthEndClosingId = " & AccountingMonthEndClosingId.ToString & " AND "
        sql += " FlowerTypeId = " & FlowerTypeId.ToString
        sql += " GROUP BY FlowerTypeId, FlowerColorId, FlowerVarietyId, FlowerGradeId, StemPrice, StemCost"
        sql += " ORDER BY FlowerTypeId ASC, FlowerColorId DESC, FlowerVarietyId DESC, FlowerGradeId DESC "
        Return Me.GetDataTable(sql)
    End Function
    ''' <summary>
    ''' Lists vendor return rows, one per stored row without grouping, for one vendor, year and
    ''' month and for the types in FlowerTypeIds, which ToIdList turns into the IN list text.
    ''' Starting from colors with a RIGHT OUTER JOIN keeps every vendor return even without a
    ''' matching color, and the LEFT joins do the same for variety, grade and type. The order here
    ''' puts grade before color, unlike the flower return queries.
    ''' </summary>
    Public Function GetFlowerVendorReturnsByFlowerTypes(ByVal FlowerTypeIds As String, ByVal Year As Integer, ByVal Month As Integer, ByVal VendorId As Integer) As DataTable
        Dim sql As String
        sql = " SELECT tblFlowerVendorReturns.FlowerVendorReturnId, tblFlowerVendorReturns.VendorId, tblFlowerVendorReturns.Year, tblFlowerVendorReturns.Month, "
        sql += " tblFlowerVendorReturns.FlowerTypeId, tblFlowerVendorReturns.FlowerGradeId, tblFlowerVendorReturns.FlowerColorId, "
        sql += " tblFlowerVendorReturns.FlowerVarietyId, tblFlowerVendorReturns.Units, tblFlowerVendorReturns.StemPrice, tblFlowerVendorReturns.StemCost, "
        sql += " tblFlowerVendorReturns.Amount, tblFlowerVendorReturns.RemainingUnits, tblFlowerTypes.Name AS Type, tblFlowerGrades.Name AS Grade, "
        sql += " tblFlowerColors.Name AS Color, tblFlowers.Variety "
        sql += " FROM tblFlowerColors RIGHT OUTER JOIN "
        sql += " tblFlowerVendorReturns ON tblFlowerColors.ColorId = tblFlowerVendorReturns.FlowerColorId LEFT OUTER JOIN "
        sql += " tblFlowers ON tblFlowerVendorReturns.FlowerVarietyId = tblFlowers.FlowerId LEFT OUTER JOIN "
        sql += " tblFlowerGrades ON tblFlowerVendorReturns.FlowerGradeId = tblFlowerGrades.GradeId LEFT OUTER JOIN "
        sql += " tblFlowerTypes ON tblFlowerVendorReturns.FlowerTypeId = tblFlowerTypes.TypeId "
        sql += " WHERE tblFlowerVendorReturns.Year = " & Year.ToString & " AND tblFlowerVendorReturns.Month = " & Month.ToString & " AND tblFlowerVendorReturns.FlowerTypeId IN (" & _
                  ToIdList(FlowerTypeIds) & ") AND "
        sql += " tblFlowerVendorReturns.VendorId = " & VendorId.ToString
        sql += " ORDER BY tblFlowerVendorReturns.FlowerTypeId ASC, tblFlowerVendorReturns.FlowerGradeId DESC, tblFlowerVendorReturns.FlowerColorId DESC, "
        sql += " tblFlowerVendorReturns.FlowerVarietyId DESC "
        Return Me.GetDataTable(sql)

    End Function
    ''' <summary>
    ''' Replaces all flower return rows of a closing with one row per row of dtFlowerReturns, then
    ''' runs DistributeFlowerReturns. All of this uses one transaction, so the delete, the inserts
    ''' and the distribution commit or roll back together.
    ''' </summary>
    Public Sub SaveFlowerReturnsPurchasesInfo(ByVal AccountingMonthEndClosingId As Integer, ByVal dtFlowerReturns As DataTable, ByVal VendorIds As String, ByVal Year As Integer, ByVal Month As Integer)

        Dim connection As New SqlConnection(ConnectionString)
        Dim command As New SqlCommand
        Dim transaction As SqlTransaction
        connection.Open()
        transaction = connection.BeginTransaction
        command.Connection = connection
        command.Transaction = transaction
        command.CommandType = CommandType.Text
        Dim FlowerReturnId As Integer
        Dim Amount As Decimal
        Dim Units As Integer
        Try
            ' Deleting first makes this a full replace. Rows absent from dtFlowerReturns
            ' disappear, and running it twice with the same table leaves the same set of rows.
            command.CommandText = "Delete From tblFlowerReturns WHERE AccountingMonthEndClosingId = " & AccountingMonthEndClosingId.ToString
            command.ExecuteNonQuery()
            For Each dr As DataRow In dtFlowerReturns.Rows
                Units = dr("Units")
                Dim FlowerTypeId As Integer
                Dim FlowerGradeId As Nullable(Of Integer) = Nothing
                Dim FlowerColorId As Nullable(Of Integer) = Nothing
                Dim FlowerVarietyId As Nullable(Of Integer) = Nothing

                FlowerTypeId = dr("FlowerTypeId")
                ' DBNull ids stay Nothing, so the INSERT below writes NULL for them.
                If dr("FlowerGradeId") IsNot DBNull.Value Then
                    FlowerGradeId = dr("FlowerGradeId")
                End If
                If dr("FlowerColorId") IsNot DBNull.Value Then
                    FlowerColorId = dr("FlowerColorId")
                End If
                If dr("FlowerVarietyId") IsNot DBNull.Value Then
                    FlowerVarietyId = dr("FlowerVarietyId")
                End If

                ' GetNextID is given the command that carries the transaction, so its query runs
                ' on this connection and inside the open transaction.
                FlowerReturnId = GetNextID("tblFlowerReturns", "FlowerReturnId", command)
                command.CommandText = " INSERT INTO tblFlowerReturns (FlowerReturnId, AccountingMonthEndClosingId, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId, Units, StemPrice, PurchasesAmount, StemCost) VALUES ( " & _
                FlowerReturnId.ToString & "," & _
                AccountingMonthEndClosingId.ToString & "," & _
                FlowerTypeId.ToString & ","
                If FlowerGradeId.HasValue Then
                    command.CommandText += FlowerGradeId.ToString & ","
                Else
                    command.CommandText += "NULL,"
                End If
                If FlowerColorId.HasValue Then
                    command.CommandText += FlowerColorId.ToString & ","
                Else
                    command.CommandText += "NULL,"
                End If
                If FlowerVarietyId.HasValue Then
                    command.CommandText += FlowerVarietyId.ToString & ","
                Else
                    command.CommandText += "NULL,"
                End If
                command.CommandText += dr("Units").ToString & ","
                ' A DBNull StemPrice is stored as NULL, and any other value is written with
                ' invariant culture so its decimal point is a period.
                If dr("StemPrice") Is DBNull.Value Then
                    command.CommandText += "NULL,"
                Else
                    command.CommandText += System.Convert.ToString(dr("StemPrice"), System.Globalization.CultureInfo.InvariantCulture) & ","
                End If
                ' PurchasesAmount is Units times StemCost, computed late-bound on the row values.
                ' For example, 120 units at a StemCost of 0.35 give 42.00. StemCost itself goes
                ' into the last column.
                Amount = dr("Units") * dr("StemCost")
                command.CommandText += Amount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                command.CommandText += System.Convert.ToString(dr("StemCost"), System.Globalization.CultureInfo.InvariantCulture) & ")"


                command.ExecuteNonQuery()
            Next
            ' Passing the command that carries the transaction lets the distribution run inside
            ' it, so a failure there undoes the delete and the inserts as well.
            DistributeFlowerReturns(AccountingMonthEndClosingId, Year, Month, VendorIds, command)
            transaction.Commit()
        Catch ex As Exception
            ' Rollback also restores the rows deleted at the start, so a failure leaves the
            ' closing's earlier returns in place.
            transaction.Rollback()
            Throw ex
        Finally
            connection.Close()
            command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Strips one layer of SQL literal quoting: an optional N prefix in either case, then
    ''' surrounding single quotes, with doubled quotes inside turned back into one. Spaces at either
    ''' end are ignored for the test. Text not wrapped in quotes, including N'x with no closing
    ''' quote, is returned as given and untrimmed. Value must not be Nothing, and the caller
    ''' substitutes empty text first.
    ''' </summary>
    Private Shared Function UnquoteSqlLiteral(ByVal Value As String) As String
        Dim text As String = Value.Trim()
        If text.StartsWith("N'", StringComparison.OrdinalIgnoreCase) Then
            text = text.Substring(1)
        End If
        If text.Length >= 2 AndAlso text.StartsWith("'") AndAlso text.EndsWith("'") Then
            Return text.Substring(1, text.Length - 2).Replace("''", "'")
        End If
        Return Value
    End Function


#End Region

End Class

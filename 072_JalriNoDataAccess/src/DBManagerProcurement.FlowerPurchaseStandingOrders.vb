' Reads and saves flower purchase standing orders against SQL Server through SqlClient, with each
' statement built as concatenated SQL text. An order has a header row, lines, per-line day rows
' holding box counts, and a list of week days. UpdateFlowerPurchaseStandingOrder runs every write
' on one connection and one transaction, then reloads the order through
' GetFlowerPurchaseStandingOrder. That reload builds the header in
' LoadFlowerPurchaseStandingOrder, which fetches lines and week days with separate queries, each
' on its own connection. Rows whose Id is -1 are inserted and all others are updated, and each
' line's Boxes total is recomputed from its day rows after they are written.
Imports Common = JalriNo.Common.BusinessEntities
Imports Enums = JalriNo.Enums
Imports Flowers = JalriNo.Flowers.BusinessEntities
Imports Hardgoods = JalriNo.Hardgoods.BusinessEntities
Imports General = JalriNo.General.BusinessEntities
Imports SupplyChain = JalriNo.SupplyChain.BusinessEntities
Imports BE = JalriNo.BusinessEntities

Partial Public Class DBManagerProcurement
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "Save"
    ''' <summary>
    ''' Builds every statement from the object returned by DeepClone, so the new line Ids assigned
    ''' below are set on that object. On success it returns the order as reloaded from the database
    ''' after commit. Any exception rolls back all writes and returns Nothing.
    ''' </summary>
    Private Function UpdateFlowerPurchaseStandingOrder(ByVal FlowerPurchaseStandingOrder As BE.FlowerPurchaseStandingOrder) As BE.FlowerPurchaseStandingOrder
        Dim dbConnection As New System.Data.SqlClient.SqlConnection(Me.ConnString)
        Dim dbCommand As New System.Data.SqlClient.SqlCommand
        Dim dbTransaction As System.Data.SqlClient.SqlTransaction
        Dim query As String
        Dim result As New BE.FlowerPurchaseStandingOrder

        result = FlowerPurchaseStandingOrder.DeepClone
        Try
            dbConnection.Open()
            ' The header, line, day and week-day writes commit or roll back together. dbCommand
            ' carries the transaction and is passed to
            ' SaveFlowerPurchaseStandingOrdersAndWeekDays, so that call joins the same
            ' transaction.
            dbTransaction = dbConnection.BeginTransaction()

            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction

            query = "UPDATE tblFlowerPurchaseStandingOrders SET "
            query += "VendorId = " + Me.FormatSQLString(result.VendorId) + ","
            query += "Reference = " + Me.FormatSQLString(result.Reference) + ","
            ' The time of day is dropped, so StartDate is always stored at midnight in
            ' yyyyMMdd form.
            query += "StartDate = " + Me.FormatSQLString(result.StartDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00") + ","
            ' The dates are compared as MM/dd/yyyy text, so an EndDate on the same calendar day as
            ' GetDateNullValue is stored as NULL whatever its time. For example, 10:00 and 00:00
            ' on that day both give the same string.
            If result.EndDate.ToString("MM/dd/yyyy") <> Me.GetDateNullValue.ToString("MM/dd/yyyy") Then
                query += "EndDate = " + Me.FormatSQLString(result.EndDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00") + ","
            Else
                query &= "EndDate = NULL,"
            End If
            query += "IsActive = " + Me.FormatSQLString(result.IsActive) + ","
            query += "Comments = " + Me.FormatSQLString(result.Comments)

            ' If no header row has this Id, the UPDATE affects zero rows without raising an error,
            ' and the line writes below still run.
            query &= " WHERE FlowerPurchaseStandingOrderId = " & result.Id.ToString

            dbCommand.CommandText = query
            dbCommand.ExecuteNonQuery()

            ' save lines
            For Each objLine In result.Lines
                ' A line Id of -1 marks a new line to insert; any other Id updates that row in
                ' place. Rows in the database that are absent from result.Lines are left untouched
                ' here.
                If objLine.Id <> -1 Then
                    query = "UPDATE tblFlowerPurchaseStandingOrderLines SET "

                    query += " TypeId = " + Me.FormatSQLString(objLine.Flower.Type.Id)
                    query += ", GradeId = " + Me.FormatSQLString(objLine.Flower.Grade.Id)
                    query += ", ColorId = " + Me.FormatSQLString(objLine.Flower.Color.Id)
                    query += ", VarietyId = " + Me.FormatSQLString(objLine.Flower.Variety.Id)
                    query += ", BoxCode = " + Me.FormatSQLString(objLine.BoxCode)
                    query += ", Pack = " + Me.FormatSQLString(objLine.Pack)
                    query += ", CostUnit = " + Me.FormatSQLString(objLine.CostUnit)
                    query += ", CostPerUnit = " + Me.FormatSQLString(objLine.CostPerUnit)
                    query += ", Stems = " + Me.FormatSQLString(objLine.Stems)
                    ' A CustomerId of -1 means no customer and is written as SQL NULL. The insert
                    ' branch uses the same convention for SaleStandingOrderId.
                    If objLine.CustomerId <> -1 Then
                        query += ", CustomerId = " + Me.FormatSQLString(objLine.CustomerId)
                    Else
                        query &= ", CustomerId = NULL"
                    End If
                    ' This UPDATE leaves SaleStandingOrderId unchanged. Boxes is not set from the
                    ' object; it is recomputed from the day rows below.
                    query &= " WHERE PurchaseStandingOrderLineId = " & objLine.Id.ToString
                    dbCommand.CommandText = query
                    dbCommand.ExecuteNonQuery()

                    For Each objDay In objLine.Days
                        ' A day with StandingOrderLineDayId -1 is inserted under this line's Id,
                        ' and any other day is updated by its own key. DayOfWeek and Boxes are
                        ' appended unquoted, so they reach SQL as numbers.
                        If objDay.StandingOrderLineDayId <> -1 Then
                            query = "UPDATE tblFlowerPurchaseStandingOrderLinesAndDays SET " & _
                                            " [DayOfWeek] = " & objDay.DayOfWeek.ToString & ", " & _
                                            "Boxes = " & objDay.Boxes.ToString & _
                                            " WHERE FlowerPurchaseStandingOrderLineDayId = " & objDay.StandingOrderLineDayId.ToString
                        Else
                            query = "INSERT INTO tblFlowerPurchaseStandingOrderLinesAndDays " & _
                                            "(PurchaseStandingOrderLineId, [DayOfWeek], Boxes) " & _
                                            "VALUES(" & objLine.Id.ToString & "," & objDay.DayOfWeek.ToString & "," & objDay.Boxes.ToString & ")"
                        End If
                        dbCommand.CommandText = query
                        dbCommand.ExecuteNonQuery()
                    Next

                    ' Sets the line's Boxes to the sum over all of its day rows in the table,
                    ' including rows not present in objLine.Days. For example, days with 3 and 5
                    ' boxes give Boxes = 8. With no day rows, SUM yields NULL.
                    query = "UPDATE tblFlowerPurchaseStandingOrderLines SET Boxes = " & _
                            " (SELECT SUM(Boxes) FROM tblFlowerPurchaseStandingOrderLinesAndDays WHERE PurchaseStandingOrderLineId = " & objLine.Id.ToString & ") " & _
                            "WHERE PurchaseStandingOrderLineId = " & objLine.Id.ToString
                    dbCommand.CommandText = query
                    dbCommand.ExecuteNonQuery()
                Else
                    ' insert line
                    query = "INSERT INTO tblFlowerPurchaseStandingOrderLines "
                    query &= "(FlowerPurchaseStandingOrderId, TypeId, GradeId, ColorId, VarietyId"
                    query &= ", BoxCode, Pack, CostUnit, CostPerUnit, Stems, Boxes, SaleStandingOrderId, CustomerId) "
                    query &= "VALUES ("

                    query &= result.Id.ToString
                    query += "," + Me.FormatSQLString(objLine.Flower.Type.Id)
                    query += "," + Me.FormatSQLString(objLine.Flower.Grade.Id)
                    query += "," + Me.FormatSQLString(objLine.Flower.Color.Id)
                    query += "," + Me.FormatSQLString(objLine.Flower.Variety.Id)
                    query += "," + Me.FormatSQLString(objLine.BoxCode)
                    query += "," + Me.FormatSQLString(objLine.Pack)
                    query += "," + Me.FormatSQLString(objLine.CostUnit)
                    query += "," + Me.FormatSQLString(objLine.CostPerUnit)
                    query += "," + Me.FormatSQLString(objLine.Stems)
                    ' Boxes starts at 0 and is replaced by the day sum once this line's days are
                    ' inserted.
                    query &= ",0"
                    If objLine.SaleStandingOrderId <> -1 Then
                        query += "," + Me.FormatSQLString(objLine.SaleStandingOrderId)
                    Else
                        query &= ",NULL"
                    End If
                    If objLine.CustomerId <> -1 Then
                        query += "," + Me.FormatSQLString(objLine.CustomerId)
                    Else
                        query &= ",NULL"
                    End If
                    query &= ")"
                    dbCommand.CommandText = query
                    dbCommand.ExecuteNonQuery()

                    ' –- GET PK
                    dbCommand.CommandText = "SELECT  @@IDENTITY"
                    ' @@IDENTITY returns the last identity value generated on this connection.
                    ' Storing it in objLine.Id lets the day inserts and the Boxes update below
                    ' reference the new line.
                    objLine.Id = CInt(dbCommand.ExecuteScalar())

                    ' A new line can have no existing day rows, so every day is inserted and its
                    ' StandingOrderLineDayId is not used.
                    For Each objDay In objLine.Days
                        query = "INSERT INTO tblFlowerPurchaseStandingOrderLinesAndDays " & _
                                        "(PurchaseStandingOrderLineId, [DayOfWeek], Boxes) " & _
                                        "VALUES(" & objLine.Id.ToString & "," & objDay.DayOfWeek.ToString & "," & objDay.Boxes.ToString & ")"
                        dbCommand.CommandText = query
                        dbCommand.ExecuteNonQuery()

                    Next

                    ' Same recomputation as for existing lines; if the new line has no days, SUM
                    ' gives NULL and replaces the 0 placeholder.
                    query = "UPDATE tblFlowerPurchaseStandingOrderLines SET Boxes = " & _
                           " (SELECT SUM(Boxes) FROM tblFlowerPurchaseStandingOrderLinesAndDays WHERE PurchaseStandingOrderLineId = " & objLine.Id.ToString & ") " & _
                           "WHERE PurchaseStandingOrderLineId = " & objLine.Id.ToString
                    dbCommand.CommandText = query
                    dbCommand.ExecuteNonQuery()
                End If
            Next

            ' save flower purchase standing order days
            SaveFlowerPurchaseStandingOrdersAndWeekDays(result.Id, _
                                      result.Days, dbCommand)

            ' The reload runs after commit on a separate connection, so it sees the generated line
            ' Ids and the computed Boxes totals. If the reload fails, the method returns Nothing
            ' even though the commit succeeded.
            dbTransaction.Commit()
            result = Me.GetFlowerPurchaseStandingOrder(result.Id)
        Catch ex As Exception
            result = Nothing
            ' The IsNot Nothing check covers a failure in Open or BeginTransaction, which happens
            ' before any transaction exists.
            If dbTransaction IsNot Nothing Then dbTransaction.Rollback()
        Finally
            dbConnection.Close()
            If dbTransaction IsNot Nothing Then dbTransaction.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
        Return result
    End Function
#End Region

#Region "Get"
    ''' <summary>
    ''' Returns one order by Id, but only when its row has POType = 0; otherwise result stays
    ''' Nothing. Exceptions from reading or loading also give Nothing, while a failure in Open,
    ''' which sits outside the Try, propagates to the caller.
    ''' </summary>
    Public Function GetFlowerPurchaseStandingOrder(FlowerPurchaseStandingOrderId As Integer) As BE.FlowerPurchaseStandingOrder
        Dim dbConnection As New System.Data.SqlClient.SqlConnection(Me.ConnString)
        Dim dbCommand As New System.Data.SqlClient.SqlCommand
        Dim dbDataReader As System.Data.SqlClient.SqlDataReader
        ' The Id is selected a second time under the alias StandingOrderId alongside *.
        ' LoadFlowerPurchaseStandingOrder reads it by its original column name.
        Dim query As String = "SELECT FlowerPurchaseStandingOrderId AS StandingOrderId, * FROM tblFlowerPurchaseStandingOrders " & _
                              " WHERE FlowerPurchaseStandingOrderId = " & FlowerPurchaseStandingOrderId.ToString & " AND POType = 0 "
        Dim result As BE.FlowerPurchaseStandingOrder


        dbConnection.Open()
        dbCommand.Connection = dbConnection
        dbCommand.CommandType = CommandType.Text
        dbCommand.CommandText = query

        Try
            dbDataReader = dbCommand.ExecuteReader()
            ' Only the first matching row is loaded.
            If dbDataReader.Read() Then
                result = LoadFlowerPurchaseStandingOrder(dbDataReader)
            End If
        Catch ex As Exception
            result = Nothing
        Finally
            If dbDataReader IsNot Nothing AndAlso Not dbDataReader.IsClosed Then
                dbDataReader.Close()
                dbDataReader.Dispose()
            End If
            dbConnection.Close()
            dbConnection.Dispose()
            dbCommand.Dispose()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Maps the reader's current row into a new order object, then fills Lines and Days with
    ''' further queries keyed on the Id just read.
    ''' </summary>
    Private Function LoadFlowerPurchaseStandingOrder(ByVal DataReader As IDataReader) As BE.FlowerPurchaseStandingOrder
        Dim result As New BE.FlowerPurchaseStandingOrder
        result.Id = CInt(Me.Cast(DataReader("FlowerPurchaseStandingOrderId"), TypeCode.Int32, False))
        result.Reference = CStr(Me.Cast(DataReader("Reference"), TypeCode.String, False))
        result.VendorId = CInt(Me.Cast(DataReader("VendorId"), TypeCode.String, False))
        ' POType is not read from the row; it is set to Regular here.
        result.POType = Enums.POTypes.Regular
        result.StartDate = CDate(Me.Cast(DataReader("StartDate"), TypeCode.DateTime, False))
        result.EndDate = CDate(Me.Cast(DataReader("EndDate"), TypeCode.DateTime, False))
        result.IsActive = CBool(Me.Cast(DataReader("IsActive"), TypeCode.Boolean, False))
        result.Comments = CStr(Me.Cast(DataReader("Comments"), TypeCode.String, False))
        result.CreatedBy = CStr(Me.Cast(DataReader("CreatedBy"), TypeCode.String, False))
        result.CreationDate = CDate(Me.Cast(DataReader("DateCreated"), TypeCode.DateTime, False))
        result.ModifiedBy = CStr(Me.Cast(DataReader("ModifiedBy"), TypeCode.String, False))
        result.DateModified = CDate(Me.Cast(DataReader("DateModified"), TypeCode.DateTime, False))
        result.DateTransferred = CDate(Me.Cast(DataReader("DateTransferred"), TypeCode.DateTime, False))

        ' Each of these two calls opens its own connection while the header reader is still open
        ' on the caller's connection. If the lines query fails, Lines is set to Nothing rather
        ' than an empty list.
        result.Lines = GetFlowerPurchaseStandingOrderLines(result.Id)

        ' days
        result.Days = GetFlowerPurchaseStandingOrderWeekDays(result.Id)

        Return result
    End Function

    ''' <summary>
    ''' Returns the WeekDay column of each matching row as an Integer, or an empty list when none
    ''' match. Unlike the other readers here, it rethrows exceptions instead of returning Nothing.
    ''' </summary>
    Public Function GetFlowerPurchaseStandingOrderWeekDays(ByVal FlowerPurchaseStandingOrderId As Integer) As List(Of Integer)
        Dim dbConnection As New System.Data.SqlClient.SqlConnection(Me.ConnString)
        Dim dbCommand As New System.Data.SqlClient.SqlCommand
        Dim dbDataReader As SqlClient.SqlDataReader
        Dim query As String = "SELECT * FROM tblFlowerPurchaseStandingOrdersAndWeekDays " & _
                              " WHERE FlowerPurchaseStandingOrderId = " & FlowerPurchaseStandingOrderId.ToString
        Dim result As New List(Of Integer)

        dbConnection.Open()
        dbCommand.Connection = dbConnection
        dbCommand.CommandType = CommandType.Text
        dbCommand.CommandText = query

        Try
            dbDataReader = dbCommand.ExecuteReader()
            ' There is no ORDER BY, so the days come back in whatever order the database returns
            ' them.
            Do While dbDataReader.Read
                result.Add(CInt(dbDataReader("WeekDay")))
            Loop
        Catch ex As Exception
            result = Nothing
            Throw ex
        Finally
            If dbDataReader IsNot Nothing AndAlso Not dbDataReader.IsClosed Then
                dbDataReader.Close()
                dbDataReader.Dispose()
            End If
            dbConnection.Close()
            dbConnection.Dispose()
            dbCommand.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns all lines of the order, or an empty list when none exist. Any exception during
    ''' reading yields Nothing, while a failure in Open, which is outside the Try, propagates.
    ''' </summary>
    Public Function GetFlowerPurchaseStandingOrderLines(ByVal FlowerPurchaseStandingOrderId As Integer) As List(Of BE.FlowerPurchaseStandingOrderLine)
        Dim dbConnection As New System.Data.SqlClient.SqlConnection(Me.ConnString)
        Dim dbCommand As New System.Data.SqlClient.SqlCommand
        Dim dbDataReader As SqlClient.SqlDataReader
        Dim query As String = "SELECT FlowerPurchaseStandingOrderId AS StandingOrderId, * FROM tblFlowerPurchaseStandingOrderLines " & _
                              " WHERE FlowerPurchaseStandingOrderId = " & FlowerPurchaseStandingOrderId.ToString
        Dim result As New List(Of BE.FlowerPurchaseStandingOrderLine)

        dbConnection.Open()
        dbCommand.Connection = dbConnection
        dbCommand.CommandType = CommandType.Text
        dbCommand.CommandText = query

        Try
            dbDataReader = dbCommand.ExecuteReader()
            Do While dbDataReader.Read
                ' Each line is built from the reader's current row by
                ' LoadFlowerPurchaseStandingOrderLine.
                result.Add(LoadFlowerPurchaseStandingOrderLine(dbDataReader))
            Loop
        Catch ex As Exception
            result = Nothing
        Finally
            If dbDataReader IsNot Nothing AndAlso Not dbDataReader.IsClosed Then
                dbDataReader.Close()
                dbDataReader.Dispose()
            End If
            dbConnection.Close()
            dbConnection.Dispose()
            dbCommand.Dispose()
        End Try

        Return result
    End Function

#End Region
End Class

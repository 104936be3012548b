Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports System.Data.SqlClient
Imports JalriNo.Products.BusinessEntities

Partial Public Class DBManagerSales
    Inherits Common.DataAccess.DBManagerCommon

#Region "Sale Order Line"
    Public Function InsertSaleOrderLines(SaleOrder As BusinessEntities.SaleOrder) As BusinessEntities.SaleOrder
        Dim Command As New SqlClient.SqlCommand
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Connection.Open()
        Dim Transaction As SqlClient.SqlTransaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.Transaction = Transaction
        Try
            For i As Integer = 0 To SaleOrder.Lines.Count - 1
                If SaleOrder.Lines(i).Id = -1 Then
                    SaleOrder.Lines(i) = Me.InsertSaleOrderLine(SaleOrder.Id, SaleOrder.Lines(i), Command)
                End If
            Next
            Command.Transaction.Commit()
        Catch ex As Exception
            Command.Transaction.Rollback()
            Throw ex
        Finally
            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()
        End Try
        Return SaleOrder
    End Function

    Public Function InsertSaleOrderSubLines(SaleOrder As BusinessEntities.SaleOrder) As BusinessEntities.SaleOrder
        Dim Command As New SqlClient.SqlCommand
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Connection.Open()
        Dim Transaction As SqlClient.SqlTransaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.Transaction = Transaction
        Try
            For Each Line As BusinessEntities.SaleOrderLine In SaleOrder.Lines
                If Line.Id <> -1 Then
                    Me.SaveOrderSubLines(SaleOrder.Id, Line.Id, Line.SubLines, Command)
                End If
            Next
            ' Sub-lines for every line are committed together, or all are rolled back on any
            ' failure and the exception is rethrown.
            Command.Transaction.Commit()
        Catch ex As Exception
            Command.Transaction.Rollback()
            Throw ex
        Finally
            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()
        End Try
        Return SaleOrder
    End Function

    Public Function GetPONumber(SaleOrderId As Integer) As String
        Dim Sql As String = ""
        Dim PONumber As String = ""

        Sql = "SELECT PONumber FROM tblOrders WHERE OrderId = " + SaleOrderId.ToString()
        ' Convert.ToString gives an empty string when the scalar is Nothing or DBNull, so a
        ' missing order and an empty PO number both return "".
        PONumber = Convert.ToString(Me.GetScalar(Sql))
        Return PONumber
    End Function

    Public Function GetSaleOrderLineId(OrderId As Integer, RecipeId As Integer, Price As Double) As Integer
        Dim Id As Integer = -1
        Dim Sql As String = "SELECT ISNULL(LineId,-1) AS LineId FROM tblOrderLines "
        ' The price is written with the invariant culture, so the decimal separator is always a
        ' dot: 12.5 becomes "12.5" whatever the server locale. The match on Price is exact.
        Sql += " WHERE OrderId =" + OrderId.ToString() + " AND RecipeId = " + RecipeId.ToString() + " AND Price = " + Price.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim DtData As DataTable = Me.GetDataTable(Sql)
        If (DtData.Rows.Count > 0) Then
            ' If several lines match, the first row returned wins, and no ORDER BY fixes which one
            ' that is. When nothing matches, Id stays -1.
            Id = Convert.ToInt32(DtData.Rows(0)("LineId"))
        End If
        Return Id
    End Function

    Public Function GetSaleOrderLineIdNewProductModel(OrderId As Integer, RecipeId As Integer, Price As Double) As Integer
        Dim Id As Integer = -1
        Dim Sql As String = "SELECT ISNULL(LineId,-1) AS LineId FROM tblOrderLines "
        Sql += " INNER JOIN tblCombos ON tblCombos.ComboId = tblOrderLines.RecipeId  "
        ' Here RecipeId is compared with the combo's ParentRecipeId, so a line whose recipe is a
        ' combo is found by its parent recipe id.
        Sql += " WHERE OrderId =" + OrderId.ToString() + " AND tblCombos.ParentRecipeId = " + RecipeId.ToString() + " AND Price = " + Price.ToString(System.Globalization.CultureInfo.InvariantCulture)

        Dim DtData As DataTable = Me.GetDataTable(Sql)
        If (DtData.Rows.Count > 0) Then
            Id = Convert.ToInt32(DtData.Rows(0)("LineId"))
        End If
        Return Id
    End Function

    Public Function GetSaleOrderId(DueDate As Date, CustomerId As Integer, CarrierId As Integer, SalesProgram As SalesProgram, PONumber As String) As Integer
        Dim Id As Integer = -1
        Dim Sql As String = "SELECT ISNULL(OrderId,-1) AS OrderId FROM tblOrders "
        ' Both bounds use the yyyyMMdd form and span the due day from 00:00 to 23:59, whatever the
        ' time part of DueDate is.
        Sql += " WHERE DueDate >='" + DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00' AND DueDate <= '" + DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 23:59'"
        Sql += "  AND SalesProgram = " + CInt(SalesProgram).ToString()
        Sql += "  AND CustomerId = " + CustomerId.ToString()
        Sql += "  AND CarrierId = " + CarrierId.ToString()
        ' In VB, Nothing compares equal to "". Either one leaves the PO filter out, so any PO
        ' number matches.
        If PONumber <> "" Then
            Sql += " AND PONumber = '" + PONumber.Replace("'", "''") + "'"
        End If

        Dim DtData As DataTable = Me.GetDataTable(Sql)
        ' If several orders match, the first row returned is used. No match leaves -1.
        If (DtData.Rows.Count > 0) Then
            Id = Convert.ToInt32(DtData.Rows(0)("OrderId"))
        End If
        Return Id
    End Function

    Public Function GetEDIDocument(DocumentId As String) As DataTable
        Dim Sql As String

        ' The id is trimmed and single quotes are doubled before it is placed in the literal.
        Sql = "SELECT * FROM tblEDIDocuments WHERE DocumentId = '" + DocumentId.Trim().Replace("'", "''") + "'"
        Return Me.GetDataTable(Sql)
    End Function

    Public Function GetEDIDocumentPurchaseOrders(DocumentId As String) As DataTable
        Dim Sql As String

        ' Returns every purchase-order row recorded for the document, matched on the trimmed id.
        Sql = "SELECT * FROM tblEdiDocumentPurchaseOrders WHERE DocumentId = '" + DocumentId.Trim().Replace("'", "''") + "'"
        Return Me.GetDataTable(Sql)
    End Function

    Public Function ExistEDIPONumber(PONumber As String, DocuemntId As String) As Boolean
        Dim Sql As String
        Dim Table As DataTable
        Dim Exist As Boolean = False

        ' Casting both sides to VARBINARY compares raw bytes, so the match ignores the column
        ' collation and is case sensitive: "po1" does not match "PO1".
        Sql = "SELECT ISNULL(COUNT(*),0) AS CountSubLines FROM tblEdiDocumentPurchaseOrders WHERE CAST(PONumber AS VARBINARY(1000)) = CAST('" + PONumber.ToString().Trim().Replace("'", "''") + "' AS VARBINARY(1000)) "
        Sql += " AND CAST(DocumentId AS VARBINARY(1000)) = CAST('" + DocuemntId.Trim().Replace("'", "''") + "' AS VARBINARY(1000)) "
        Table = Me.GetDataTable(Sql)

        ' COUNT(*) always yields exactly one row, so Rows(0) exists even when nothing matches.
        If CInt(Table.Rows(0)("CountSubLines").ToString()) > 0 Then
            Exist = True
        End If

        Return Exist
    End Function

    Public Function SaveEDIDocument(DocumentId As String, Name As String, InterchangeDate As Date, FunctionalCode As String, TotalPurchaseOrder As Integer) As Boolean
        Dim Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim ResultOk As Boolean = True
        Dim Sql As String = ""

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = System.Data.CommandType.Text

            Sql = "INSERT INTO tblEDIDocuments ([DocumentId], [Name],[InterchangeDate], [FunctionalCode], [TotalPurchaseOrders], [ProcessedPurchaseOrders]) VALUES ("
            ' ProcessedPurchaseOrders starts at 0. It is later recomputed by
            ' SaveEDIDocumentPurchaseOrders each time a purchase order is recorded.
            Sql += FormatSQLString(DocumentId) + "," + FormatSQLString(Name) + "," + FormatSQLString(InterchangeDate) + "," + FormatSQLString(FunctionalCode) + "," + FormatSQLString(TotalPurchaseOrder) + ", 0)"

            Command.CommandText = Sql
            Command.ExecuteNonQuery()

        Catch ex As Exception
            ' The exception is rethrown, so callers only ever receive True. A failure reaches them
            ' as the exception itself.
            ResultOk = False
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return ResultOk
    End Function

    Public Function SaveEDIDocumentPurchaseOrders(DocumentId As String, PONumber As String) As Boolean
        Dim Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim ResultOk As Boolean = True
        Dim Sql As String = ""

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = System.Data.CommandType.Text

            Sql = "INSERT INTO tblEDIDocumentPurchaseOrders ([EDIDocumentPurchaseOrderId], [DocumentId],[PONumber], [PR855CreationUTCDate]) VALUES ("
            ' The server generates the row key with NEWID() and stamps the creation time from its
            ' UTC clock.
            Sql += " NEWID()," 'EDIDocumentPurchaseOrderId
            Sql += FormatSQLString(DocumentId) + "," + FormatSQLString(PONumber) + ","
            Sql += "GETUTCDATE())" 'PR855CreationUTCDate

            Command.CommandText = Sql
            Command.ExecuteNonQuery()

            ' The processed count is recomputed from all purchase-order rows of the document
            ' rather than incremented. With 3 rows stored it becomes 3, whatever the previous
            ' value was.
            Sql = "UPDATE tblEDIDocuments SET ProcessedPurchaseOrders = "
            Sql += " (SELECT COUNT(*) FROM tblEDIDocumentPurchaseOrders "
            Sql += " WHERE tblEDIDocumentPurchaseOrders.DocumentId = tblEDIDocuments.DocumentId) WHERE tblEDIDocuments.DocumentId = '" + DocumentId.Trim().Replace("'", "''") + "'"

            Command.CommandText = Sql
            Command.ExecuteNonQuery()

        Catch ex As Exception
            ResultOk = False
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return ResultOk
    End Function

    Public Function GetSaleOrderSubLinesByPONumbersForEDI856(PONumbers As System.Collections.Generic.List(Of String), OrderId As Integer) As DataTable
        Dim SqlSelect As String
        Dim ConcatPONumbers As String

        ' Each PO number is quoted, with single quotes doubled, and followed by a comma. For
        ' example, A1 and B'2 give 'A1','B''2', after which the last comma is removed.
        For Each PONumber As String In PONumbers
            ConcatPONumbers += "'" + PONumber.Replace("'", "''") + "',"
        Next

        ' With an empty list the string is still Nothing, so Remove throws before any query runs.
        ConcatPONumbers = ConcatPONumbers.Remove(ConcatPONumbers.Length - 1, 1)

        ' Grouping by the VARBINARY cast as well as PONumber keeps PO numbers that differ only in
        ' letter case in separate rows. Only sub-lines with at least one box are included.
        SqlSelect = " SELECT CAST(ponumber as varbinary(1000)),PONumber, Duedate, WareHouse, DeliveryDate, OrderId FROM [qryOrderSubLines] WHERE PONumber IN (" + ConcatPONumbers + ") " + " AND OrderId = " + OrderId.ToString() + " AND Boxes > 0"
        SqlSelect += " GROUP BY CAST(ponumber as varbinary(1000)),PONumber, Duedate, WareHouse, DeliveryDate, OrderId "
        Return Me.GetDataTable(SqlSelect, 900)
    End Function

    Public Function UpdateCustomerGroupOrderLineVendorsSpecificFlowers(CustomerId As Integer, CustomerGroupId As Integer) As Boolean
        Dim Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim ResultOk As Boolean = True
        Dim Sql As String = ""

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = System.Data.CommandType.Text

            Sql = ""
            ' Sets CustomerGroupId on every specific-flower row that belongs to one of the
            ' customer's orders due today or later.
            Sql += " UPDATE tblOrderLinesSpecificFlowers SET tblOrderLinesSpecificFlowers.CustomerGroupId = " + CustomerGroupId.ToString() + " WHERE OrderLineSpecificFlowerId IN ("
            Sql += " SELECT tblOrderLinesSpecificFlowers.OrderLineSpecificFlowerId FROM tblOrderLinesSpecificFlowers"
            Sql += " INNER JOIN tblOrderLines ON tblOrderLines.LineId = tblOrderLinesSpecificFlowers.OrderLineId"
            Sql += " INNER JOIN tblOrders ON tblOrders.OrderId = tblOrderLines.OrderId"
            Sql += " INNER JOIN tblCustomers ON tblCustomers.CustomerId = tblOrders.CustomerId"
            ' "Today" comes from the database function applied to the UTC clock. CONVERT style 101
            ' reduces it to a mm/dd/yyyy string and ' 00:00' is appended, so orders due at any
            ' time today still qualify and past orders keep their group.
            Sql += " WHERE tblOrders.DueDate  >= (CONVERT(varchar(10),CAST([dbo].[GetDateApplyingOffsetTimeZone](GetUtcDate()) AS datetime), 101)) + ' 00:00' "
            Sql += " AND tblOrders.CustomerId = " + CustomerId.ToString() + ")"

            Command.CommandText = Sql
            Command.ExecuteNonQuery()

        Catch ex As Exception
            ResultOk = False
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return ResultOk
    End Function

    ''' <summary>
    ''' No return type is declared, so the Boolean result comes back as Object. A Nothing DocumentId
    ''' is treated as an empty string, as the If on the WHERE line shows.
    ''' </summary>
    Public Function UpdateEdiDocumentIsShared(DocumentId As String, isShared As Boolean)
        Dim Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim ResultOk As Boolean = True
        Dim Sql As String = ""

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.CommandTimeout = 180

            If isShared Then
                Sql += "UPDATE tblEDIDocuments SET IsShared = 1 "
            Else
                Sql += "UPDATE tblEDIDocuments SET IsShared = 0 "
            End If
            Sql += " WHERE DocumentId = '" + If(DocumentId, String.Empty).Trim().Replace("'", "''") + "'"

            Command.CommandText = Sql
            Command.ExecuteNonQuery()

        Catch ex As Exception
            ResultOk = False
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return ResultOk
    End Function

    Public Function GetProductExplosion(ProductBoxId As Integer) As DataTable
        Dim Sql As String

        ' Returns every row of the explosion query for the one product box, with all of its
        ' columns.
        Sql = "SELECT * FROM [dbo].[qryProductBoxesExplosion] WHERE ProductBoxId = " + ProductBoxId.ToString()
        Return Me.GetDataTable(Sql)
    End Function

    Public Function GetFlowerCost(FlowerTypeId As Integer, FlowerGradeId As Integer, FlowerColorId As Integer, FlowerVarietyId As Integer, DueDate As String) As Decimal?
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand
        Connection.Open()
        Command.Connection = Connection
        Dim Cost As Decimal?

        Try
            Command.Parameters.Clear()
            ' ISNULL turns a missing cost into 0, so the result is 0 rather than Nothing when no
            ' cost is found. DueDate is passed as the given text, and Nothing is sent as an empty
            ' string.
            Command.CommandText = "SELECT ISNULL([dbo].[GetFlowerCost](" + FlowerTypeId.ToString() + ",  " + FlowerGradeId.ToString() + "," + FlowerColorId.ToString() + "," + FlowerVarietyId.ToString() + ", '" + If(DueDate, String.Empty).Replace("'", "''") + "'), 0) As Cost"
            Cost = Command.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return Cost

    End Function

#End Region

#Region "Sustitution Process"
    ''' <summary>
    ''' Records the start of a substitution run for one order line and returns the new row's
    ''' identity. UpdateOrderLineProductsSustitutionProcesses later takes that id to stamp the end
    ''' date, and until then GetRunningOrderLineProductsSustitutionProcesses sees the run as open.
    ''' </summary>
    Public Function InsertOrderLineProductsSustitutionProcesses(OrderLineId As Integer, UserName As String) As Integer
        Dim Command As New SqlClient.SqlCommand
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Sql As String
        Dim Id As Integer = -1

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            Sql = "INSERT INTO tblOrderLineProductsSustitutionProcesses(OrderLineId, SustitutionStartDate, UserName) VALUES ( " +
                OrderLineId.ToString() + ",[dbo].[GetDateApplyingOffsetTimeZone](GetUtcDate())," + Me.FormatSQLString(UserName.ToString()) + ")"

            Command.CommandText = Sql
            Command.ExecuteNonQuery()

            ' @@IDENTITY is read on the same open connection right after the insert, so it
            ' reflects the identity generated in this session.
            Command.CommandText = " SELECT @@IDENTITY "
            Id = Integer.Parse(Command.ExecuteScalar())

        Catch ex As Exception
            Id = -1
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return Id
    End Function

    Public Function UpdateOrderLineProductsSustitutionProcesses(Id As Integer) As Boolean
        Dim Command As New SqlClient.SqlCommand
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Sql As String
        Dim Result As Boolean = False

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            ' An Id with no matching row updates nothing, and the method still returns True.
            Sql = "UPDATE tblOrderLineProductsSustitutionProcesses SET SustitutionEndDate = [dbo].[GetDateApplyingOffsetTimeZone](GetUtcDate()) " +
                "WHERE OrderLineProductSustitutionProcessesId = " + Id.ToString()
            Command.CommandText = Sql
            Command.ExecuteNonQuery()
            Result = True
        Catch ex As Exception
            Result = False
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return Result
    End Function

    Public Function GetRunningOrderLineProductsSustitutionProcesses() As String
        Dim Result As String
        Dim Table As DataTable
        Dim Sql As String

        ' Picks the most recently started process that has no end date and returns its user name,
        ' trimmed. When no process is open, Result stays Nothing.
        Sql = " SELECT TOP (1) UserName FROM tblOrderLineProductsSustitutionProcesses WHERE SustitutionEndDate IS NULL ORDER BY OrderLineProductSustitutionProcessesId DESC "

        Table = Me.GetDataTable(Sql)

        If Table IsNot Nothing AndAlso Table.Rows.Count = 1 Then
            Result = Table.Rows(0)("UserName").ToString().Trim()
        End If

        Return Result
    End Function

    Public Function GetOrEndRunningOrderLineProductsSustitutionProcesses() As String
        Dim Result As String

        Using Connection As New SqlClient.SqlConnection(Me.ConnString)
            ' Runs the stored procedure and returns the first column of its first row as the
            ' result.
            Using Command As New SqlClient.SqlCommand("[dbo].[GetRunningOrderLineProductsSustitutionProcesses]", Connection)
                Command.CommandType = CommandType.StoredProcedure
                Command.Connection.Open()

                Result = Command.ExecuteScalar()
            End Using
        End Using

        Return Result
    End Function

#End Region

#Region "Sales Orders Lines"

    Public Function CountSaleOrderLines(OrderId As Integer) As Integer
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand
        Connection.Open()
        Command.Connection = Connection
        Dim Count As Integer

        Try
            Command.Parameters.Clear()
            ' COUNT(*) returns one value even for an order with no lines, so an empty order gives
            ' 0.
            Command.CommandText = "SELECT COUNT(*) FROM tblOrderLines where OrderId = " + Me.FormatSQLString(OrderId)
            Count = Command.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return Count

    End Function

    Public Function ExistSaleOrderLine(OrderId As Integer, RecipeId As Integer) As Boolean
        Dim Sql As String
        Dim Table As DataTable
        Dim Exists As Boolean = False

        ' COUNT always returns one row, so Rows(0) always exists. The result is True once the
        ' order has at least one line with that recipe.
        Sql = "SELECT ISNULL(COUNT(LineId),0) AS CountLines FROM tblOrderLines WHERE OrderId = " + Me.FormatSQLString(OrderId) + " AND RecipeId = " + Me.FormatSQLString(RecipeId)
        Table = Me.GetDataTable(Sql)

        If CInt(Table.Rows(0)("CountLines").ToString()) > 0 Then
            Exists = True
        End If

        Return Exists
    End Function


#End Region


#Region "Store Orders"

    ''' <summary>
    ''' Works on a deep clone of the line, so the caller's object is never changed by the insert or
    ''' update, and the saved clone is returned. An Id of -1 selects insert and any other Id selects
    ''' update, both inside one transaction that rolls back on failure.
    ''' </summary>
    Public Function SaveSaleOrderLine(ByVal SaleOrderId As Integer, ByVal SaleOrderLine As BusinessEntities.SaleOrderLine) As BusinessEntities.SaleOrderLine
        Dim Command As New SqlClient.SqlCommand
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Transaction As SqlClient.SqlTransaction
        Connection.Open()
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.Transaction = Transaction
        Try
            SaleOrderLine = SaleOrderLine.DeepClone()
            If SaleOrderLine.Id = -1 Then
                SaleOrderLine = Me.InsertSaleOrderLine(SaleOrderId, SaleOrderLine, Command)
            Else
                SaleOrderLine = Me.UpdateSaleOrderLine(SaleOrderId, SaleOrderLine, Command)
            End If
            Command.Transaction.Commit()
        Catch ex As Exception
            Command.Transaction.Rollback()
            Throw ex
        Finally
            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()
        End Try
        Return SaleOrderLine
    End Function

    Public Sub RecalculateStoreOrders(ByVal SaleOrderId As Integer)
        Dim Command As New SqlClient.SqlCommand
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Connection.Open()
        Command.Connection = Connection
        Try
            ' Builds per-store-order totals: Units = Bunches × Boxes, Amount = Pack × Boxes ×
            ' Price, and Boxes summed. Each store's boxes and price come from the line's customer
            ' row whose CustomerId equals the StoreId. For example, Bunches 10 and Pack 12, with
            ' that store's row at 3 boxes and price 0.5, gives Units 30, Amount 18 and Boxes 3.
            Command.CommandText = _
                vbTab + "WITH Summary AS( " + _
                "SELECT tblStoreOrders.StoreOrderId, tblStoreOrders.StoreId, Units = SUM(ISNULL((tblOrderLines.Bunches * tblOrderLinesAndCustomers.Boxes), 0)), " + _
                "Amount = SUM(ISNULL((tblOrderLines.Pack * tblOrderLinesAndCustomers.Boxes * tblOrderLinesAndCustomers.Price), 0)), Boxes = SUM(ISNULL(tblOrderLinesAndCustomers.Boxes, 0)) " + _
                "FROM tblStoreOrders INNER JOIN tblOrderLines ON tblStoreOrders.OrderId = tblOrderLines.OrderId " + _
                "INNER JOIN  tblOrderLinesAndCustomers ON tblOrderLines.LineId = tblorderLinesAndCustomers.LineId AND  tblStoreOrders.StoreId = tblOrderLinesAndCustomers.CustomerId " + _
                " WHERE tblStoreOrders.OrderId = " + Me.FormatSQLString(SaleOrderId) + "" + _
                vbTab + "GROUP BY tblStoreOrders.StoreOrderId, tblStoreOrders.StoreId" + _
                " )" +
                " UPDATE tblStoreOrders SET" + vbTab + "tblStoreOrders.Units = Summary.Units," + _
                vbTab + "tblStoreOrders.Amount = Summary.Amount," + _
                " tblStoreOrders.Boxes = Summary.Boxes" + _
                vbTab + "FROM tblStoreOrders INNER JOIN Summary ON tblStoreOrders.StoreOrderId = Summary.StoreOrderId"

            ' Only store orders that join to at least one line row are updated. A store order with
            ' no matching rows keeps its previous totals.
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()
        End Try
    End Sub


#End Region

End Class

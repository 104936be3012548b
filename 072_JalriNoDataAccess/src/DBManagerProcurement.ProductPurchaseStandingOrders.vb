' Saves and reads product purchase standing orders against SQL Server using SQL text built by
' string concatenation. UpdateProductPurchaseStandingOrder writes the header row, then each line
' with its per-day box rows, then the order-level weekdays, all inside one transaction. After
' committing, it reloads the order through GetProductPurchaseStandingOrder.
' GetProductPurchaseStandingOrderLines reads the line rows of one order and passes each row to
' LoadProductPurchaseStandingOrderLine. That method fills in the product, the customer name and
' the day entries by further lookups. Throughout, an Id of -1 marks a row that is new or a
' reference that is absent.
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities

Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Enums


Partial Public Class DBManagerProcurement
    Inherits JalriNo.Common.DataAccess.DBManagerCommon


#Region "Methods"

#Region "Flower Purchase Standing Order"

    ''' <summary>
    ''' Returns the reloaded order on success, or Nothing if any step fails; a failure rolls back
    ''' every write made here.
    ''' </summary>
    Private Function UpdateProductPurchaseStandingOrder(ByVal ProductPurchaseStandingOrder As ProductPurchaseStandingOrder) As ProductPurchaseStandingOrder

        Dim cn As New SqlConnection(Me.ConnString)
        Dim cmd As New SqlCommand
        Dim trans As SqlTransaction
        Dim _ProductPurchaseStandingOrder As New ProductPurchaseStandingOrder

        ' Every later step works on the object DeepClone returns, including the Ids assigned to
        ' newly inserted lines, rather than on the argument.
        _ProductPurchaseStandingOrder = ProductPurchaseStandingOrder.DeepClone

        Try

            cn.Open()
            ' The one command carries this transaction to all statements, including those run by
            ' SaveFlowerPurchaseStandingOrdersAndWeekDays, so they commit or roll back together.
            trans = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = trans

            Dim strSQL As String


            'Update PurchaseStandingOrder
            strSQL = "UPDATE tblFlowerPurchaseStandingOrders SET "
            strSQL += "VendorId = " + FormatSQLString(_ProductPurchaseStandingOrder.VendorId) + ","
            strSQL += "Reference = " + FormatSQLString(_ProductPurchaseStandingOrder.Reference) + ","
            ' The time of day is dropped: a StartDate at 15:30 is stored as its yyyyMMdd day
            ' followed by 00:00, and the invariant culture keeps the digits independent of the
            ' machine's settings.
            strSQL += "StartDate = " + FormatSQLString(_ProductPurchaseStandingOrder.StartDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00") + ","

            ' Only the day part is compared with GetDateNullValue, so an EndDate on that sentinel
            ' day at any time is written as NULL, meaning no end date; both sides use the same
            ' format, so the comparison is consistent.
            If _ProductPurchaseStandingOrder.EndDate.ToString("MM/dd/yyyy") <> GetDateNullValue.ToString("MM/dd/yyyy") Then
                strSQL += "EndDate = " + FormatSQLString(_ProductPurchaseStandingOrder.EndDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00") + ","
            Else
                strSQL &= "EndDate = NULL,"
            End If

            strSQL += "IsActive = " + FormatSQLString(_ProductPurchaseStandingOrder.IsActive) + ","
            strSQL += "Comments = " + FormatSQLString(_ProductPurchaseStandingOrder.Comments)
            strSQL += ", DateType = " + FormatSQLString(_ProductPurchaseStandingOrder.DateType)
            strSQL &= " WHERE FlowerPurchaseStandingOrderId = " & _ProductPurchaseStandingOrder.Id.ToString()

            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()


            ' Lines are split by Id: -1 means the line has no row yet and goes down the insert
            ' branch, and any other value updates the existing row.
            For Each PurchaseStandingOrderLine As ProductPurchaseStandingOrderLine In _ProductPurchaseStandingOrder.Lines

                'Update
                If PurchaseStandingOrderLine.Id <> -1 Then

                    strSQL = "UPDATE tblProductPurchaseStandingOrderLines SET "

                    ' ProductId receives the product type's Id and RecipeId receives the product's
                    ' own Id; LoadProductPurchaseStandingOrderLine rebuilds the product from
                    ' RecipeId alone.
                    strSQL += " ProductId = " + FormatSQLString(PurchaseStandingOrderLine.Product.ProductType.Id)
                    strSQL += ", RecipeId = " + FormatSQLString(PurchaseStandingOrderLine.Product.Id)
                    strSQL += ", IsCombo = " + FormatSQLString(PurchaseStandingOrderLine.Product.IsCombo)
                    strSQL += ", BoxCode = " + FormatSQLString(PurchaseStandingOrderLine.BoxCode)
                    strSQL += ", Pack = " + FormatSQLString(PurchaseStandingOrderLine.Pack)
                    strSQL += ", CostUnit = " + FormatSQLString(PurchaseStandingOrderLine.CostUnit)
                    strSQL += ", CostPerUnit = " + FormatSQLString(PurchaseStandingOrderLine.CostPerUnit)
                    strSQL += ", Stems = " + FormatSQLString(PurchaseStandingOrderLine.Stems)

                    ' A CustomerId of -1 is stored as NULL, so a line without a customer does not
                    ' point at customer -1.
                    If (PurchaseStandingOrderLine.CustomerId <> -1) Then
                        strSQL += ", CustomerId = " + FormatSQLString(PurchaseStandingOrderLine.CustomerId)
                    Else
                        strSQL &= ", CustomerId = NULL"
                    End If

                    strSQL += ", UPCNumber = " + FormatSQLString(PurchaseStandingOrderLine.UPC)
                    strSQL += ", SlotNumber = " + FormatSQLString(PurchaseStandingOrderLine.Slot)
                    strSQL += ", RetailPrice = " + FormatSQLString(PurchaseStandingOrderLine.RetailPrice)
                    strSQL += ", PullDate = " + FormatSQLString(PurchaseStandingOrderLine.PullDate)
                    strSQL += ", Reference = " + FormatSQLString(PurchaseStandingOrderLine.Reference)

                    strSQL &= " WHERE PurchaseStandingOrderLineId = " & PurchaseStandingOrderLine.Id.ToString

                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()

                    ' Day entries follow the same rule as lines: a StandingOrderLineDayId of -1
                    ' inserts a new day row under this line, and any other value updates that row
                    ' in place.
                    For Each StandingOrderLineDay As PurchaseStandingOrderLineDay In PurchaseStandingOrderLine.Days
                        If StandingOrderLineDay.StandingOrderLineDayId <> -1 Then
                            strSQL = "UPDATE tblProductPurchaseStandingOrderLinesAndDays SET " & _
                            " [DayOfWeek] = " & StandingOrderLineDay.DayOfWeek.ToString & ", " & _
                            "Boxes = " & StandingOrderLineDay.Boxes.ToString & " WHERE ProductPurchaseStandingOrderLineDayId = " & StandingOrderLineDay.StandingOrderLineDayId.ToString

                        Else
                            strSQL = "INSERT INTO tblProductPurchaseStandingOrderLinesAndDays " & _
                            "(PurchaseStandingOrderLineId, [DayOfWeek], Boxes) VALUES(" & PurchaseStandingOrderLine.Id.ToString & "," & StandingOrderLineDay.DayOfWeek.ToString & "," & StandingOrderLineDay.Boxes.ToString & ")"
                        End If

                        cmd.CommandText = strSQL
                        cmd.ExecuteNonQuery()
                    Next


                    ' The line's Boxes column is recomputed as the sum of its day rows after they
                    ' are written, so it always matches them; day rows of 3, 0 and 5 boxes give
                    ' Boxes = 8.
                    strSQL = "UPDATE tblProductPurchaseStandingOrderLines SET Boxes = " & _
                    " (SELECT SUM(Boxes) FROM tblProductPurchaseStandingOrderLinesAndDays WHERE PurchaseStandingOrderLineId = " & PurchaseStandingOrderLine.Id.ToString & ")" & _
                " WHERE PurchaseStandingOrderLineId = " & PurchaseStandingOrderLine.Id.ToString
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()


                    'Insert
                Else

                    ' Inserts the new line under the order's Id; SaleStandingOrderId is written
                    ' only here, because the update branch never changes it.
                    strSQL = "INSERT INTO tblProductPurchaseStandingOrderLines "
                    strSQL &= "(FlowerPurchaseStandingOrderId, ProductId, RecipeId, IsCombo "
                    strSQL &= ", BoxCode, Pack, CostUnit, CostPerUnit, Stems, Boxes, SaleStandingOrderId, CustomerId, UPCNumber, SlotNumber, RetailPrice, PullDate, Reference) VALUES ("
                    strSQL &= _ProductPurchaseStandingOrder.Id.ToString

                    strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.Product.ProductType.Id)
                    strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.Product.Id)
                    strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.Product.IsCombo)
                    strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.BoxCode)
                    strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.Pack)
                    strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.CostUnit)
                    strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.CostPerUnit)
                    strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.Stems)
                    ' Boxes starts at 0 and is replaced by the day-row sum once the day rows below
                    ' exist.
                    strSQL &= ",0"

                    ' As with CustomerId, -1 means no sale standing order and is stored as NULL.
                    If PurchaseStandingOrderLine.SaleStandingOrderId <> -1 Then
                        strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.SaleStandingOrderId)
                    Else
                        strSQL &= ",NULL"
                    End If

                    If (PurchaseStandingOrderLine.CustomerId <> -1) Then
                        strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.CustomerId)
                    Else
                        strSQL &= ",NULL"
                    End If

                    strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.UPC)
                    strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.Slot)
                    strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.RetailPrice)
                    strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.PullDate)
                    strSQL += "," + FormatSQLString(PurchaseStandingOrderLine.Reference)
                    strSQL &= ")"

                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()

                    ' @@IDENTITY returns the last identity value generated in this connection's
                    ' session, which here is the key of the line just inserted.
                    cmd.CommandText = "SELECT  @@IDENTITY"

                    ' The new key is stored on the line so that the day inserts and the Boxes
                    ' recomputation below reference the right row.
                    PurchaseStandingOrderLine.Id = CType(cmd.ExecuteScalar, Integer)

                    'Insert Weekdays
                    For Each StandingOrderLineDay As PurchaseStandingOrderLineDay In PurchaseStandingOrderLine.Days

                        strSQL = "INSERT INTO tblProductPurchaseStandingOrderLinesAndDays " & _
                            "(PurchaseStandingOrderLineId, [DayOfWeek], Boxes) VALUES(" & PurchaseStandingOrderLine.Id.ToString & "," & StandingOrderLineDay.DayOfWeek.ToString & "," & StandingOrderLineDay.Boxes.ToString & ")"

                        cmd.CommandText = strSQL
                        cmd.ExecuteNonQuery()

                    Next

                    strSQL = "UPDATE tblProductPurchaseStandingOrderLines SET Boxes = " & _
                    " (SELECT SUM(Boxes) FROM tblProductPurchaseStandingOrderLinesAndDays WHERE PurchaseStandingOrderLineId = " & PurchaseStandingOrderLine.Id.ToString & ")" & _
                " WHERE PurchaseStandingOrderLineId = " & PurchaseStandingOrderLine.Id.ToString
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()

                End If

            Next

            ' Order-level weekdays are saved last through the same command, so they are inside the
            ' transaction as well.
            Me.SaveFlowerPurchaseStandingOrdersAndWeekDays(_ProductPurchaseStandingOrder.Id, _ProductPurchaseStandingOrder.Days, cmd)

            ' The commit must come before the reload so that the reload reads the committed rows,
            ' with new Ids and recomputed Boxes totals.
            trans.Commit()

            _ProductPurchaseStandingOrder = Me.GetProductPurchaseStandingOrder(_ProductPurchaseStandingOrder.Id)

        Catch ex As Exception
            ' The exception is swallowed: callers see only Nothing. The rollback is skipped when
            ' the failure happened before BeginTransaction, for example when cn.Open fails.
            _ProductPurchaseStandingOrder = Nothing
            If trans IsNot Nothing Then trans.Rollback()
        Finally
            ' Cleanup runs on both paths; the transaction is disposed only if it was created.
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try


        Return _ProductPurchaseStandingOrder


    End Function

    ''' <summary>
    ''' Returns an empty list when the order has no lines and Nothing if reading fails. cn.Open sits
    ''' outside the Try, so a connection failure raises an exception to the caller.
    ''' </summary>
    Public Function GetProductPurchaseStandingOrderLines(ByVal FlowerPurchaseStandingOrderId As Integer) As List(Of ProductPurchaseStandingOrderLine)
        Dim cn As New SqlConnection(Me.ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing
        Dim strSQL As String
        Dim ProductPurchaseStandingOrderLines As New List(Of ProductPurchaseStandingOrderLine)


        ' The alias StandingOrderId lets LoadProductPurchaseStandingOrderLine read the owning
        ' order's Id by that name; the * supplies every other column it reads.
        strSQL = "SELECT FlowerPurchaseStandingOrderId AS StandingOrderId, * FROM tblProductPurchaseStandingOrderLines " & _
                " WHERE FlowerPurchaseStandingOrderId = " & FlowerPurchaseStandingOrderId.ToString

        cn.Open()
        cmd.Connection = cn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = strSQL

        Try
            dr = cmd.ExecuteReader

            While dr.Read
                ProductPurchaseStandingOrderLines.Add(Me.LoadProductPurchaseStandingOrderLine(dr))
            End While

        Catch ex As Exception
            ProductPurchaseStandingOrderLines = Nothing
        Finally

            ' The reader is closed and disposed only if it was opened and is still open.
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If
            cn.Close()
            cn.Dispose()
            cmd.Dispose()

        End Try

        Return ProductPurchaseStandingOrderLines
    End Function

    ''' <summary>
    ''' Maps the current reader row to a line. Each call creates product and customer data managers
    ''' and makes further lookups for the product, the customer name and the days, so the cost grows
    ''' with the number of rows.
    ''' </summary>
    Private Function LoadProductPurchaseStandingOrderLine(ByVal DataReader As IDataReader) As ProductPurchaseStandingOrderLine
        Dim ProductPurchaseStandingOrderLine As New ProductPurchaseStandingOrderLine
        Dim ProductDBManager As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)
        Dim CustomerDBManager As New JalriNo.DataAccess.DBManagerCustomers(ConnString)

        ' Most columns go through DBManagerCommon.Cast with a TypeCode. CostUnit, Boxes,
        ' CostPerUnit and Cost below are converted directly with CType instead.
        ProductPurchaseStandingOrderLine.Id = CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(DataReader("PurchaseStandingOrderLineId"), TypeCode.Int32, False), Integer)
        ProductPurchaseStandingOrderLine.StandingOrderId = CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(DataReader("StandingOrderId"), TypeCode.Int32, False), Integer)

        ' Only RecipeId is used, and GetThinProduct turns it into the line's product.
        ProductPurchaseStandingOrderLine.Product = ProductDBManager.GetThinProduct(DataReader("RecipeId"))

        ProductPurchaseStandingOrderLine.BoxCode = CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(DataReader("BoxCode"), TypeCode.String, False), String)
        ProductPurchaseStandingOrderLine.Pack = CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(DataReader("Pack"), TypeCode.Int32, False), Integer)
        ' The stored integer is turned into an EnumPackUnits value, matching the CostUnit that the
        ' update writes.
        ProductPurchaseStandingOrderLine.CostUnit = CType(DataReader("CostUnit"), EnumPackUnits)
        ProductPurchaseStandingOrderLine.Boxes = CType(DataReader("Boxes"), Integer)
        ProductPurchaseStandingOrderLine.CostPerUnit = CType(DataReader("CostPerUnit"), Double)
        ProductPurchaseStandingOrderLine.Cost = CType(DataReader("Cost"), Double)
        ProductPurchaseStandingOrderLine.Stems = CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(DataReader("Stems"), TypeCode.Int32, False), Integer)
        ProductPurchaseStandingOrderLine.SaleStandingOrderId = CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(DataReader("SaleStandingOrderId"), TypeCode.Int32, False), Integer)
        ProductPurchaseStandingOrderLine.CustomerId = CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(DataReader("CustomerId"), TypeCode.Int32, False), Integer)
        ProductPurchaseStandingOrderLine.CreationDate = CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(DataReader("DateCreated"), TypeCode.DateTime, False), Date)
        ProductPurchaseStandingOrderLine.UPC = CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(DataReader("UPCNumber"), TypeCode.String, False), String)
        ' RetailPrice and PullDate are read as strings, the same form in which the update writes
        ' them back.
        ProductPurchaseStandingOrderLine.RetailPrice = CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(DataReader("RetailPrice"), TypeCode.String, False), String)
        ProductPurchaseStandingOrderLine.PullDate = CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(DataReader("PullDate"), TypeCode.String, False), String)
        ProductPurchaseStandingOrderLine.Slot = CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(DataReader("SlotNumber"), TypeCode.String, False), String)
        ProductPurchaseStandingOrderLine.Reference = CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(DataReader("Reference"), TypeCode.String, False), String)

        ' Comments is read inside its own Try, so any failure here, such as the column not being
        ' in the result set, leaves an empty string instead of stopping the load.
        Try
            ProductPurchaseStandingOrderLine.Comments = CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(DataReader("Comments"), TypeCode.String, False), String)
        Catch ex As Exception
            ProductPurchaseStandingOrderLine.Comments = ""
        End Try

        ' The customer name is looked up only when a customer is set; -1 means none, so
        ' CustomerName keeps its default.
        If ProductPurchaseStandingOrderLine.CustomerId <> -1 Then
            ProductPurchaseStandingOrderLine.CustomerName = CustomerDBManager.GetCustomerName(ProductPurchaseStandingOrderLine.CustomerId)
        End If

        ' Days are loaded by the line Id and the purchase standing order type; they are the same
        ' day rows whose Boxes were summed into the line by the update.
        ProductPurchaseStandingOrderLine.Days = GetPurchaseStandingOrderLineDays(ProductPurchaseStandingOrderLine.Id, POTypes.PurchaseStandingOrder)


        Return ProductPurchaseStandingOrderLine
    End Function


#End Region

#End Region


End Class

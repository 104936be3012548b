Option Strict Off
Imports JalriNo.Tools
Imports System.Data.SqlClient

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

#Region "MultiStoreOrder"
    Public Function InsertMultiStoreOrder(ByRef OrderId As Integer, ByRef OrderNumber As Integer, ByVal CompanyId As Integer, ByVal CustomerId As Integer, ByVal DueDate As String, ByVal WeekId As Integer, ByVal PONumber As String, ByVal CutoffTime As String, ByVal SaleTypeId As Integer, ByVal Comments As String, ByVal CreatedBy As String, ByVal SalesPerson As String, ByVal Released As Boolean, ByVal StoreAssigned As Boolean, ByRef dtProducts As DataTable, ByRef dtOrderLinesAndCustomers As DataTable) As Boolean
        Dim StrSql As String
        Dim Inserted As Boolean = False

        Dim cn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim tran As SqlTransaction
        Dim dr As DataRow
        Dim Name, BoxCode, Slot, UPCName, UPC, PullDate, RetailPrice As String
        Dim OrderLineId As Integer

        ' The order key comes from GetNextID before the connection is opened, so it is fixed
        ' before the transaction starts. It is handed back through the ByRef argument even when
        ' the insert later fails.
        OrderId = GetNextID("tblOrders", "OrderId")
        ' The extra column and value arguments scope the invoice number to CompanyId, so
        ' OrderNumber counts per company while OrderId counts across the whole table.
        OrderNumber = GetNextID("tblOrders", "InvoiceId", "CompanyId", CompanyId.ToString)

        ' Each text value is appended below without surrounding quotes. The statements therefore
        ' depend on FormatToSQL having rewritten each value in place as a ready SQL literal.
        FormatToSQL(DueDate)
        FormatToSQL(PONumber)
        FormatToSQL(CutoffTime)
        FormatToSQL(Comments)
        FormatToSQL(CreatedBy)
        FormatToSQL(SalesPerson)

        ' Every statement runs on one command bound to one transaction. Either the order header,
        ' its log row, all lines, the allocations and the links are all committed together, or the
        ' Catch block rolls them all back.
        Try
            cn.Open()
            tran = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = tran

            StrSql = "INSERT INTO tblOrders (OrderId, InvoiceId, CompanyId, CustomerId, CarrierId"
            StrSql &= ", DueDate, WeekId, PONumber, CutoffTime, Comments, DateCreated, CreatedBy, SalesPerson, SaleTypeId, Released, AllowLastTimeChanges, IsMultiStoreOrder, StoreAssigned) VALUES ("
            StrSql &= OrderId.ToString & ","
            StrSql &= OrderNumber.ToString & ","
            StrSql &= CompanyId.ToString & ","
            StrSql &= CustomerId.ToString & ","
            ' A multi-store order gets no carrier of its own, so CarrierId is written as the fixed
            ' value -1.
            StrSql &= "-1" & ","
            StrSql &= DueDate & ","
            StrSql &= WeekId.ToString & ","
            StrSql &= PONumber & ","
            StrSql &= CutoffTime & ","
            StrSql &= Comments & ","
            StrSql &= "GETDATE()" & ","
            StrSql &= CreatedBy & ","
            StrSql &= SalesPerson & ","
            StrSql &= SaleTypeId.ToString & ","
            ' In Visual Basic, CInt(True) is -1 and CInt(False) is 0. Math.Abs turns these into
            ' the 1 or 0 a bit column expects, so True writes 1.
            StrSql &= Math.Abs(CInt(Released)).ToString()
            ' These positional values set AllowLastTimeChanges to 0 and IsMultiStoreOrder to 1.
            ' They must stay between Released and StoreAssigned to match the column list.
            StrSql &= ",0,1,"
            StrSql &= Math.Abs(CInt(StoreAssigned)).ToString() & ")"
            cmd.CommandText = StrSql
            cmd.ExecuteNonQuery()

            ' A single 'Order Created' entry opens the change log for the new order. OldValue and
            ' NewValue are both '-', and Product is NULL.
            StrSql = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
            StrSql &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
            StrSql &= OrderId.ToString & ","
            StrSql &= CreatedBy & ","
            StrSql &= "'Order Created'" & ","
            StrSql &= "'-'" & ","
            StrSql &= "'-'" & ","
            StrSql &= "NULL" & ","
            StrSql &= "GETDATE()"
            StrSql &= ")"
            cmd.CommandText = StrSql
            cmd.ExecuteNonQuery()

            OrderLineId = GetNextID("tblOrderLines", "LineId")

            ' Each product row becomes one order line. After that come the line's per-customer
            ' allocations, one 'Boxes' log row for each allocation, and an optional guesstimate
            ' link.
            For Each dr In dtProducts.Rows
                Name = dr("Name")
                FormatToSQL(Name)
                BoxCode = dr("BoxCode")
                FormatToSQL(BoxCode)
                Slot = dr("Slot")
                FormatToSQL(Slot)
                UPCName = dr("UPCName")
                FormatToSQL(UPCName)
                UPC = dr("UPC")
                FormatToSQL(UPC)
                PullDate = dr("PullDate")
                FormatToSQL(PullDate)
                RetailPrice = dr("RetailPrice")
                FormatToSQL(RetailPrice)

                StrSql = "INSERT INTO tblOrderLines "
                StrSql &= "(OrderId, LineId, ProductId, RecipeId, Name, BoxCode, Slot"
                StrSql &= ", UPCName, UPC, PullDate, RetailPrice, Boxes, Pack, PackUnit, Price, IsCombo, Stems, Roses) VALUES "
                StrSql &= "(" & OrderId.ToString
                StrSql &= "," & OrderLineId.ToString
                StrSql &= "," & dr("ProductId")
                StrSql &= "," & dr("RecipeId")
                ' ToUpper runs on the already formatted literal, so the name and box code are
                ' stored in upper case.
                StrSql &= "," & Name.ToUpper
                StrSql &= "," & BoxCode.ToUpper
                StrSql &= "," & Slot
                StrSql &= "," & UPCName
                StrSql &= "," & UPC
                StrSql &= "," & PullDate
                StrSql &= "," & RetailPrice
                StrSql &= "," & dr("Boxes")
                StrSql &= "," & dr("Pack")
                StrSql &= "," & dr("PackUnit")
                ' Invariant culture keeps the decimal separator a dot whatever the thread culture
                ' is. A price of 12.5 is written as 12.5, never 12,5.
                StrSql &= "," & Convert.ToString(dr("Price"), System.Globalization.CultureInfo.InvariantCulture)
                StrSql &= "," & dr("IsCombo")
                StrSql &= "," & dr("Stems")
                StrSql &= "," & dr("Roses")
                StrSql &= ")"
                cmd.CommandText = StrSql
                cmd.ExecuteNonQuery()

                ' New lines have no LineId yet. Allocation rows are therefore tied to their
                ' product row through the client-side Id column that both tables share.
                Dim drOrderLinesAndCustomers() As DataRow = dtOrderLinesAndCustomers.Select("Id = " & dr("Id"))
                ' When nothing matches, GetUpperBound(0) on the empty array is -1, so the loop
                ' body never runs and the line gets no allocations.
                For i As Integer = 0 To drOrderLinesAndCustomers.GetUpperBound(0)
                    StrSql = " INSERT INTO tblOrderLinesAndCustomers "
                    StrSql &= " (LineId, CustomerId, Boxes, Price, DateCreated, Createdby) "
                    StrSql &= " VALUES ( "
                    StrSql &= OrderLineId.ToString & ", "
                    StrSql &= drOrderLinesAndCustomers(i)("CustomerId") & ", "
                    ' A missing Boxes or Price value is stored as 0 rather than left out, which
                    ' keeps the VALUES list aligned with its six columns.
                    If Not drOrderLinesAndCustomers(i)("Boxes") Is DBNull.Value Then
                        StrSql &= drOrderLinesAndCustomers(i)("Boxes") & ", "
                    Else
                        StrSql &= "0, "
                    End If
                    If Not drOrderLinesAndCustomers(i)("Price") Is DBNull.Value Then
                        StrSql &= Convert.ToString(drOrderLinesAndCustomers(i)("Price"), System.Globalization.CultureInfo.InvariantCulture) & ", "
                    Else
                        StrSql &= "0, "
                    End If
                    StrSql &= " GETDATE() , "
                    StrSql &= CreatedBy.ToString
                    StrSql &= ")"
                    cmd.CommandText = StrSql
                    cmd.ExecuteNonQuery()

                    'Update Log
                    StrSql = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                    StrSql &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    StrSql &= OrderId.ToString & ","
                    StrSql &= CreatedBy & ","
                    StrSql &= "'Boxes'" & ","
                    StrSql &= "'-'" & ","
                    StrSql &= "'" & drOrderLinesAndCustomers(i)("Boxes") & "',"
                    ' The Product label combines the product code with the recipe number padded by
                    ' "#00000" and the customer in brackets. Recipe 42 for customer 17 gives
                    ' code-00042 [17].
                    StrSql &= "'" & DataManagerProducts.ProductCodes(dr("ProductId")) & "-" & Format(dr("RecipeId"), "#00000") & " [" & drOrderLinesAndCustomers(i)("CustomerId") & "]',"
                    StrSql &= "GETDATE()"
                    StrSql &= ")"
                    cmd.CommandText = StrSql
                    cmd.ExecuteNonQuery()
                Next

                ' A guesstimate link is written only when the product row carries a
                ' GuesstimateLineId. The link uses the LineId just inserted.
                If Not dr("GuesstimateLineId") Is DBNull.Value Then
                    StrSql = "INSERT INTO tblGuesstimateLinesAndOrderLines"
                    StrSql &= " (GuesstimateLineId, OrderLineId) VALUES"
                    StrSql &= " (" & dr("GuesstimateLineId")
                    StrSql &= "," & OrderLineId.ToString
                    StrSql &= ")"
                    cmd.CommandText = StrSql
                    cmd.ExecuteNonQuery()
                End If

                ' The counter moves on only after the line, its allocations and its link are all
                ' written, so every statement for one product shares the same LineId.
                OrderLineId += 1
            Next

            tran.Commit()

            Inserted = True
        Catch ex As Exception
            ' If cn.Open or BeginTransaction throws, tran was never assigned. The Nothing check
            ' avoids calling Rollback on a missing transaction.
            If tran IsNot Nothing Then tran.Rollback()
            Inserted = False
        Finally
            ' The Finally block closes and disposes the connection, transaction and command on
            ' both the success and the failure path.
            cn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

        ' The ByRef tables are replaced only after a commit, so on failure the caller keeps the
        ' rows it passed in.
        If Inserted Then
            ' Reloading from the database gives the caller the real LineIds that were just
            ' assigned. That makes the next save take the update path for these lines.
            dtProducts = GetOrderLines(OrderId)
            dtOrderLinesAndCustomers = GetOrderLinesAndCustomers(OrderId)
            ' The reloaded tables get a fresh, empty Id column. Reloaded allocation rows therefore
            ' have a null Id, which UpdateMultiStoreOrder treats as existing rows to update.
            dtProducts.Columns.Add("Id", GetType(System.Int32))
            ' When PackUnit is 0, bunches are Pack * Boxes: Pack 10 and Boxes 3 give 30. Otherwise
            ' bunches are Boxes * (Pack / Stems): Boxes 3, Pack 10 and Stems 5 give 6. The Bunches
            ' column must already be present in the table GetOrderLines returns.
            dtProducts.Columns("Bunches").Expression = "IIF(PackUnit = 0, Pack * Boxes, Boxes * (Pack / Stems))"
            ' Each line's share of the order's total bunches, as a percent. Two lines with 30 and
            ' 10 bunches show 75 and 25.
            dtProducts.Columns.Add("PercentBunches", GetType(System.Single), "(Bunches / SUM(Bunches)) * 100")
            dtOrderLinesAndCustomers.Columns.Add("Id", GetType(System.Int32))
        End If

        Return Inserted
    End Function
    ''' <summary>
    ''' Existing lines, marked by a non-null LineId, are updated. Rows without a LineId are inserted
    ''' as new lines. Allocations are inserted or updated according to their Id value. All of this
    ''' runs in one transaction, together with the change log and, for invoiced orders, the invoice
    ''' totals.
    ''' </summary>
    Public Function UpdateMultiStoreOrder(ByVal OrderId As Integer, ByVal CustomerId As Integer, ByVal DueDate As String, ByVal WeekId As Integer, ByVal PONumber As String, ByVal CutoffTime As String, ByVal SaleTypeId As Integer, ByVal Comments As String, ByVal Customer As String, ByVal CreatedBy As String, ByVal Released As Boolean, ByVal StoreAssigned As Boolean, ByRef dtProducts As DataTable, ByRef dtOrderLinesAndCustomers As DataTable, ByVal IsInvoiced As Boolean) As Boolean
        Dim StrSql As String
        Dim Updated As Boolean = False

        Dim cn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim tran As SqlTransaction
        Dim dr As DataRow

        Dim Name, BoxCode, Slot, UPCName, UPC, PullDate, RetailPrice As String
        Dim alChanges() As DataManagerProcurement.OrderChanges
        Dim oc As DataManagerProcurement.OrderChanges
        ' One timestamp with minute precision is taken up front. Every 'Addition' and field-change
        ' log row from this save then shares the same LogDate, unlike the GETDATE() used
        ' elsewhere.
        Dim DateChange As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)
        Dim OrderLineId As Integer
        Dim sSaleType As String = GetSaleTypeName(SaleTypeId)
        ' FillOrderChanges runs before any statement and before FormatToSQL, so it sees the raw
        ' values. alChanges stays Nothing unless that call fills it, and the check further down
        ' handles that case.
        FillOrderChanges(OrderId, CustomerId, -1, sSaleType, DueDate, PONumber, CutoffTime, Customer, "Delivery", Released, dtProducts, dtOrderLinesAndCustomers, alChanges)

        FormatToSQL(DueDate)
        FormatToSQL(PONumber)
        FormatToSQL(CutoffTime)
        FormatToSQL(Comments)
        FormatToSQL(CreatedBy)

        Try
            cn.Open()
            tran = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = tran

            ' SalesPerson is not part of this UPDATE, so it keeps the value written when the order
            ' was created.
            StrSql = "UPDATE tblOrders SET "
            StrSql &= "CustomerId = " & CustomerId.ToString & ","
            StrSql &= "CarrierId = -1 ,"
            StrSql &= "DueDate = " & DueDate & ","
            StrSql &= "WeekId = " & WeekId.ToString & ","
            StrSql &= "PONumber = " & PONumber & ","
            StrSql &= "CutoffTime = " & CutoffTime & ","
            StrSql &= "Comments = " & Comments & ","
            StrSql &= "SaleTypeId = " & SaleTypeId.ToString & ","
            StrSql &= "Released = " & Math.Abs(CInt(Released)).ToString() & ","
            StrSql &= "AllowLastTimeChanges = 0, "
            StrSql &= "IsMultiStoreOrder = 1,"
            StrSql &= "StoreAssigned = " & Math.Abs(CInt(StoreAssigned)).ToString
            StrSql &= " WHERE OrderId = " & OrderId.ToString
            cmd.CommandText = StrSql
            cmd.ExecuteNonQuery()

            ' This counter is used only by rows that have no LineId. It advances only in that
            ' branch, so existing lines do not consume numbers.
            OrderLineId = GetNextID("tblOrderLines", "LineId")

            For Each dr In dtProducts.Rows
                Name = dr("Name")
                FormatToSQL(Name)
                BoxCode = dr("BoxCode")
                FormatToSQL(BoxCode)
                Slot = dr("Slot")
                FormatToSQL(Slot)
                UPCName = dr("UPCName")
                FormatToSQL(UPCName)
                UPC = dr("UPC")
                FormatToSQL(UPC)
                PullDate = dr("PullDate")
                FormatToSQL(PullDate)
                RetailPrice = dr("RetailPrice")
                FormatToSQL(RetailPrice)
                ' A LineId on the product row means the line already exists in tblOrderLines.
                ' Without one, the row is treated as a new line.
                If Not dr("LineId") Is DBNull.Value Then

                    ' Only descriptive, quantity and price fields are rewritten. ProductId,
                    ' RecipeId and IsCombo of an existing line stay as first inserted.
                    StrSql = "UPDATE tblOrderLines SET "
                    StrSql &= "Name = " & Name.ToUpper & ","
                    StrSql &= "BoxCode = " & BoxCode.ToUpper & ","
                    StrSql &= "Slot = " & Slot & ","
                    StrSql &= "UPCName = " & UPCName & ","
                    StrSql &= "UPC = " & UPC & ","
                    StrSql &= "PullDate = " & PullDate & ","
                    StrSql &= "RetailPrice = " & RetailPrice & ","
                    StrSql &= "Boxes = " & dr("Boxes") & ","
                    StrSql &= "Pack = " & dr("Pack") & ","
                    StrSql &= "PackUnit = " & dr("PackUnit") & ","
                    StrSql &= "Price = " & Convert.ToString(dr("Price"), System.Globalization.CultureInfo.InvariantCulture) & ","
                    StrSql &= "Stems = " & dr("Stems") & ","
                    StrSql &= "Roses = " & dr("Roses")
                    StrSql &= " WHERE OrderId = " & OrderId.ToString
                    StrSql &= " AND LineId = " & dr("LineId")
                    cmd.CommandText = StrSql
                    cmd.ExecuteNonQuery()

                    ' Existing lines already have a LineId, so their allocation rows are matched
                    ' on LineId instead of the client-side Id.
                    Dim drOrderLinesAndCustomers() As DataRow = dtOrderLinesAndCustomers.Select("LineId = " & dr("LineId"))
                    For i As Integer = 0 To drOrderLinesAndCustomers.GetUpperBound(0)
                        ' An Id of -1 marks an allocation added on the client and leads to an
                        ' INSERT. A null Id marks a row loaded from the database and leads to an
                        ' UPDATE. Any other non-null Id matches neither branch, and no statement
                        ' is run for it.
                        If Not drOrderLinesAndCustomers(i)("Id") Is DBNull.Value Then
                            If drOrderLinesAndCustomers(i)("Id") = -1 Then
                                StrSql = " INSERT INTO tblOrderLinesAndCustomers "
                                StrSql &= " (LineId, CustomerId, Boxes, Price, DateCreated, CreatedBy) "
                                StrSql &= " VALUES ( "
                                StrSql &= dr("LineId") & ", "
                                StrSql &= drOrderLinesAndCustomers(i)("CustomerId") & ", "
                                If Not drOrderLinesAndCustomers(i)("Boxes") Is DBNull.Value Then
                                    StrSql &= drOrderLinesAndCustomers(i)("Boxes") & ", "
                                Else
                                    StrSql &= "0, "
                                End If
                                If Not drOrderLinesAndCustomers(i)("Price") Is DBNull.Value Then
                                    StrSql &= Convert.ToString(drOrderLinesAndCustomers(i)("Price"), System.Globalization.CultureInfo.InvariantCulture) & ", "
                                Else
                                    StrSql &= "0, "
                                End If
                                StrSql &= " GETDATE() , "
                                StrSql &= CreatedBy.ToString
                                StrSql &= ")"
                                cmd.CommandText = StrSql
                                cmd.ExecuteNonQuery()
                            End If
                        Else
                            StrSql = " UPDATE tblOrderLinesAndCustomers SET "
                            StrSql &= " CustomerId = " & drOrderLinesAndCustomers(i)("CustomerId") & ", "
                            If Not drOrderLinesAndCustomers(i)("Boxes") Is DBNull.Value Then
                                StrSql &= " Boxes = " & drOrderLinesAndCustomers(i)("Boxes") & ", "
                            Else
                                StrSql &= " Boxes = 0, "
                            End If
                            If Not drOrderLinesAndCustomers(i)("Price") Is DBNull.Value Then
                                StrSql &= " Price = " & Convert.ToString(drOrderLinesAndCustomers(i)("Price"), System.Globalization.CultureInfo.InvariantCulture) & ", "
                            Else
                                StrSql &= " Price = 0, "
                            End If
                            StrSql &= " DateModified = GETDATE(), "
                            StrSql &= " ModifiedBy = " & CreatedBy.ToString
                            ' The WHERE clause uses the same CustomerId that SET writes. The
                            ' statement therefore updates boxes, price and audit fields of the row
                            ' that customer already holds on this line.
                            StrSql &= " WHERE LineId = " & dr("LineId") & " AND CustomerId = " & drOrderLinesAndCustomers(i)("CustomerId")
                            cmd.CommandText = StrSql
                            cmd.ExecuteNonQuery()
                        End If
                    Next
                Else

                    ' Same insert as in InsertMultiStoreOrder. Its LineId comes from the counter
                    ' read before the loop.
                    StrSql = "INSERT INTO tblOrderLines "
                    StrSql &= "(OrderId, LineId, ProductId, RecipeId, Name, BoxCode, Slot"
                    StrSql &= ", UPCName, UPC, PullDate, RetailPrice, Boxes, Pack, PackUnit, Price, IsCombo, Stems, Roses) VALUES "
                    StrSql &= "(" & OrderId.ToString
                    StrSql &= "," & OrderLineId.ToString
                    StrSql &= "," & dr("ProductId")
                    StrSql &= "," & dr("RecipeId")
                    StrSql &= "," & Name.ToUpper
                    StrSql &= "," & BoxCode.ToUpper
                    StrSql &= "," & Slot
                    StrSql &= "," & UPCName
                    StrSql &= "," & UPC
                    StrSql &= "," & PullDate
                    StrSql &= "," & RetailPrice
                    StrSql &= "," & dr("Boxes")
                    StrSql &= "," & dr("Pack")
                    StrSql &= "," & dr("PackUnit")
                    StrSql &= "," & Convert.ToString(dr("Price"), System.Globalization.CultureInfo.InvariantCulture)
                    StrSql &= "," & dr("IsCombo")
                    StrSql &= "," & dr("Stems")
                    StrSql &= "," & dr("Roses")
                    StrSql &= ")"
                    cmd.CommandText = StrSql
                    cmd.ExecuteNonQuery()

                    ' A new line has no LineId yet, so its allocations are found through the
                    ' client-side Id, as they are on insert.
                    Dim drOrderLinesAndCustomers() As DataRow = dtOrderLinesAndCustomers.Select("Id = " & dr("Id"))
                    For i As Integer = 0 To drOrderLinesAndCustomers.GetUpperBound(0)
                        StrSql = " INSERT INTO tblOrderLinesAndCustomers "
                        StrSql &= " (LineId, CustomerId, Boxes, Price, DateCreated, CreatedBy) "
                        StrSql &= " VALUES ( "
                        StrSql &= OrderLineId.ToString & ", "
                        StrSql &= drOrderLinesAndCustomers(i)("CustomerId") & ", "
                        If Not drOrderLinesAndCustomers(i)("Boxes") Is DBNull.Value Then
                            StrSql &= drOrderLinesAndCustomers(i)("Boxes") & ", "
                        Else
                            StrSql &= "0, "
                        End If
                        If Not drOrderLinesAndCustomers(i)("Price") Is DBNull.Value Then
                            StrSql &= Convert.ToString(drOrderLinesAndCustomers(i)("Price"), System.Globalization.CultureInfo.InvariantCulture) & ", "
                        Else
                            StrSql &= "0, "
                        End If
                        StrSql &= " GETDATE() , "
                        StrSql &= CreatedBy.ToString
                        StrSql &= ")"
                        cmd.CommandText = StrSql
                        cmd.ExecuteNonQuery()


                        'Update Log
                        StrSql = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                        StrSql &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                        StrSql &= OrderId.ToString() & ","
                        StrSql &= CreatedBy & ","
                        StrSql &= "'Boxes'" & ","
                        StrSql &= "'-'" & ","
                        StrSql &= "'" & drOrderLinesAndCustomers(i)("Boxes") & "',"
                        StrSql &= "'" & DataManagerProducts.ProductCodes(dr("ProductId")) & "-" & Format(dr("RecipeId"), "#00000") & " [" & drOrderLinesAndCustomers(i)("CustomerId") & "]',"
                        StrSql &= "GETDATE()"
                        StrSql &= ")"
                        cmd.CommandText = StrSql
                        cmd.ExecuteNonQuery()
                    Next

                    If Not dr("GuesstimateLineId") Is DBNull.Value Then
                        StrSql = "INSERT INTO tblGuesstimateLinesAndOrderLines"
                        StrSql &= " (GuesstimateLineId, OrderLineId) VALUES"
                        StrSql &= " (" & dr("GuesstimateLineId")
                        StrSql &= "," & OrderLineId.ToString
                        StrSql &= ")"
                        cmd.CommandText = StrSql
                        cmd.ExecuteNonQuery()
                    End If

                    'Update Log
                    StrSql = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                    StrSql &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    StrSql &= OrderId.ToString() & ","
                    StrSql &= CreatedBy.ToString() & ","
                    ' Each added line is logged as an 'Addition' from '0' to its box count. Its
                    ' Product label is the product code and padded recipe number, without a
                    ' customer.
                    StrSql &= "'Addition'" & ","
                    StrSql &= "'0'" & ","
                    StrSql &= "'" & dr("Boxes") & "',"
                    StrSql &= "'" & DataManagerProducts.ProductCodes(dr("ProductId")) & "-" & Format(dr("RecipeId"), "#00000") & "',"
                    StrSql &= "'" & DateChange & "'"
                    StrSql &= ")"
                    cmd.CommandText = StrSql
                    cmd.ExecuteNonQuery()
                    OrderLineId += 1
                End If

            Next

            ' Field-level changes collected by FillOrderChanges are logged with parameters. The ""
            ' & prefix turns a Nothing value into an empty string before it is bound.
            If Not alChanges Is Nothing Then
                For Each oc In alChanges
                    'Update Log
                    StrSql = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                    StrSql &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    StrSql &= OrderId.ToString() & ","
                    StrSql &= CreatedBy.ToString() & ","
                    StrSql &= "@FieldName, @OldValue, @NewValue, @Product,"
                    StrSql &= "'" & DateChange & "'"
                    StrSql &= ")"
                    cmd.CommandText = StrSql
                    ' The same command object is reused on every iteration, so the parameters are
                    ' cleared before being added again. They are cleared once more afterwards so
                    ' later statements run without them.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@FieldName", "" & oc.FieldName)
                    cmd.Parameters.AddWithValue("@OldValue", "" & oc.OldValue)
                    cmd.Parameters.AddWithValue("@NewValue", "" & oc.NewValue)
                    ' An empty product name is stored as NULL rather than as an empty string.
                    If oc.Product <> "" Then
                        cmd.Parameters.AddWithValue("@Product", "" & oc.Product)
                    Else
                        cmd.Parameters.AddWithValue("@Product", DBNull.Value)
                    End If
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next
            End If

            ' For an invoiced order, the invoice is brought in line with the updated order.
            ' TotalAmount is read from qryOrders inside the same transaction, so it reflects the
            ' lines just written.
            If IsInvoiced Then
                'Update invoices table
                StrSql = "UPDATE tblInvoices SET TotalAmount = "
                StrSql &= "(SELECT TotalAmount FROM qryOrders WHERE OrderId = " & OrderId.ToString() & "),"
                StrSql &= "CustomerId = " & CustomerId.ToString() & ","
                StrSql &= "DueDate = " & DueDate & ","
                StrSql &= "PONumber = " & PONumber
                StrSql &= " WHERE OrderId = " & OrderId.ToString()
                cmd.CommandText = StrSql
                cmd.ExecuteNonQuery()
            End If

            ' Updated is set right after the commit, before the reload below. If the reload
            ' throws, the Catch block sees Updated as True, skips the rollback and the method
            ' still returns True.
            tran.Commit()
            Updated = True

            ' As after an insert, the tables are reloaded so that new lines and allocations carry
            ' their database keys. The Id and computed columns are then rebuilt on the fresh
            ' tables.
            dtProducts = GetOrderLines(OrderId)
            dtOrderLinesAndCustomers = GetOrderLinesAndCustomers(OrderId)
            dtProducts.Columns.Add("Id", GetType(System.Int32))
            dtProducts.Columns("Bunches").Expression = "IIF(PackUnit = 0, Pack * Boxes, Boxes * (Pack / Stems))"
            dtProducts.Columns.Add("PercentBunches", GetType(System.Single), "(Bunches / SUM(Bunches)) * 100")
            dtOrderLinesAndCustomers.Columns.Add("Id", GetType(System.Int32))
        Catch ex As Exception
            ' Rollback is attempted only when the commit has not happened yet. Calling it on a
            ' transaction that has already been committed would throw inside the Catch block.
            If Not Updated AndAlso tran IsNot Nothing Then
                tran.Rollback()
                Updated = False
            End If
        Finally
            cn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

        Return Updated
    End Function
#End Region

    ''' <summary>
    ''' Returns every allocation row for all lines of the order, selected through a subquery on
    ''' tblOrderLines. Both save methods use it to reload the allocation table after a commit.
    ''' </summary>
    Function GetOrderLinesAndCustomers(ByVal OrderId As Integer) As DataTable
        Dim StrSql As String
        StrSql = " SELECT * FROM tblOrderLinesAndCustomers WHERE LineId IN (SELECT LineID FROM tblOrderLines WHERE OrderId = " & OrderId.ToString & ")"
        Return GetDataTable(StrSql)
    End Function
End Class

' Writes a product purchase order and its lines to the database in one transaction, and reads
' vendor bids placed against farm order lines. The insert first asks IsCreatedPurchaseOrder
' whether a header with the same id already exists, and writes nothing if it does. Otherwise it
' writes the tblFlowerOrders header, then each tblProductOrderLines row, reads back the new line
' id and fills that row's StemsPerBunch from recipe data. When the ApproveFarmOrder setting is on,
' it also recalculates the linked farm order line. Adjustments are saved and reloaded on the same
' command before the commit, so every write shares one connection and transaction. The bidding
' queries summarise bids per farm sub-line and list one sub-line's bids, marking the ones already
' accepted.
Imports JalriNo.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Tools
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

#Region "Product Purchase Orders"

    ''' <summary>
    ''' Returns a deep clone of the given order with each line's new Id filled in. If the header id
    ''' already exists, the clone comes back with nothing written. If any step inside the Try
    ''' throws, the transaction is rolled back and the method returns Nothing.
    ''' </summary>
    Public Function InsertProductPurchaseOrderFromCSVFile(ByVal ProductPurchaseOrder As ProductPurchaseOrder) As ProductPurchaseOrder
        Dim oSettings As DBManagerSettings = New DBManagerSettings(ConnString)
        Dim oDataRow As DataRow
        Dim strSQL As String
        Dim sqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim tran As SqlClient.SqlTransaction
        Dim ppo As ProductPurchaseOrder = New ProductPurchaseOrder
        Dim boxIdAdded As Integer
        Dim Result As Integer
        Dim sReference As String
        Dim iPOLineId, iFarmLineId, NewSubLineId, IsDeleteAndRecalculate As Integer
        Dim bBoxAdded As Boolean
        Dim isAutomaticBid As Boolean = False
        Dim IsPOCreated As Boolean = False
        ' Later steps write line ids and zeroed box counts into this clone, and the clone is what
        ' the method returns. RecalculateFarmOrderLines is still handed the original
        ' ProductPurchaseOrder argument.
        ppo = ProductPurchaseOrder.DeepClone()

        Dim iPOId As Integer = ppo.Id
        Dim iNewId As Integer = CInt(GetNextID("tblProductOrderLines", "POLineId"))
        ppo.Id = iPOId

        ' This runs before the Try, so a failure reading ApproveFarmOrder reaches the caller as an
        ' exception instead of producing a Nothing result.
        oDataRow = oSettings.GetProcurementSettings()
        isAutomaticBid = CBool(oDataRow("ApproveFarmOrder"))


        ' FlowerOrderId and POId are written with the same value, so an order with Id 1520 stores
        ' 1520 in both columns.
        ppo.POId = iPOId

        Try
            ' The check runs on its own connection, outside the transaction opened below. A header
            ' already present means the import is skipped entirely.
            IsPOCreated = IsCreatedPurchaseOrder(ppo.Id)

            If IsPOCreated = False Then

                sqlConnection.Open()

                ' The header, the lines, the farm recalculations and the adjustments all commit or
                ' roll back together.
                tran = sqlConnection.BeginTransaction()

                cmd.Connection = sqlConnection


                cmd.CommandType = CommandType.Text
                cmd.Transaction = tran


                ' Values are appended in the same order as these 21 columns. CompanyId is always 0
                ' and POType is always 1; OwnerId goes to SentByCompanyId and ForeignId goes to
                ' RelatedOrderId.
                strSQL = "INSERT INTO tblFlowerOrders (FlowerOrderId, POId, CompanyId, VendorId"
                strSQL &= ", DueDate, Reference, InvoiceNumber, TimeRequired, Comments, DateCreated, POType, CreatedBy, ShipToId, FlowerPurchaseStandingOrderId"
                strSQL &= ", DateTransferred, SentByCompanyId, FlowerOrderShipmentId, RelatedOrderId, RequestedToVendor, VendorStatusId, IsRequest"
                strSQL &= ") VALUES ("


                strSQL &= ppo.Id.ToString() & ","
                strSQL &= ppo.POId.ToString() & ","
                strSQL &= "0,"
                strSQL += FormatSQLString(ppo.VendorId) + ","
                strSQL += FormatSQLString(ppo.DueDate) + ","
                strSQL += FormatSQLString(ppo.Reference) + ","
                strSQL += FormatSQLString(ppo.InvoiceNumber) + ","
                strSQL += FormatSQLString(ppo.TimeRequired) + ","
                strSQL += FormatSQLString(ppo.Comments) + ","
                strSQL &= "GETDATE(),"
                strSQL &= "1,"
                strSQL += FormatSQLString(ppo.CreatedBy) + ","


                ' -1 is the "not set" marker for ids in this method and is written as SQL NULL,
                ' never as a literal -1.
                If ppo.ShipToId = -1 Then
                    strSQL &= "NULL,"
                Else
                    strSQL &= ppo.ShipToId.ToString() & ","
                End If


                If ppo.FlowerPurchaseStandingOrderId = -1 Then
                    strSQL &= "NULL,"
                Else
                    strSQL &= ppo.FlowerPurchaseStandingOrderId.ToString() & ","
                End If


                strSQL += FormatSQLString(ppo.DateTransferred) + ","

                If ppo.OwnerId <> -1 Then
                    strSQL += FormatSQLString(ppo.OwnerId) + ","
                Else
                    strSQL &= "NULL,"
                End If

                ' Shipment may be Nothing, and that case writes NULL just like an id of -1.
                If Not ppo.Shipment Is Nothing AndAlso ppo.Shipment.Id <> -1 Then
                    strSQL += FormatSQLString(ppo.Shipment.Id) + ","
                Else
                    strSQL &= "NULL,"
                End If

                If ppo.ForeignId <> -1 Then
                    strSQL += FormatSQLString(ppo.ForeignId) + ","
                Else
                    strSQL &= "NULL,"
                End If


                ' RequestedToVendor is stamped with the server clock, the same way as DateCreated.
                strSQL &= "GETDATE(),"

                ' VendorStatusId mapping: Requested becomes 0, Approved 1, Rejected 3, and any
                ' other text becomes NULL.
                If ppo.VendorStatus = "Requested" Then
                    strSQL &= "0,"
                ElseIf ppo.VendorStatus = "Approved" Then
                    strSQL &= "1,"
                ElseIf ppo.VendorStatus = "Rejected" Then
                    strSQL &= "3,"
                Else
                    strSQL &= "NULL,"

                End If

                ' CInt(True) is -1 in VB, so Math.Abs turns it into 1. False stays 0.
                strSQL &= Math.Abs(CInt(ppo.IsRequest)).ToString()
                strSQL &= ")"


                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()

                For Each oPurchaseOrderLine As ProductPurchaseOrderLine In ppo.Lines
                    ' The 23 values follow this column order. Product.Id goes into RecipeId and
                    ' Product.ProductType.Id goes into ProductId, and Boxes is written twice, once
                    ' as Boxes and once as BoxesRequested.
                    strSQL = "INSERT INTO tblProductOrderLines "
                    strSQL &= "(FlowerOrderId, RecipeId, ProductId, Name, IsCombo, BoxCode, Boxes"
                    strSQL &= ", Pack, Stems, CostUnit, CostPerUnit, FarmSubLineId, OrderId, ForeignOrderId, CustomerId, ProductPurchaseStandingOrderLineId, RelatedLineId, UPCNumber, SlotNumber, RetailPrice, PullDate, Reference, BoxesRequested) VALUES ("
                    strSQL &= ppo.Id.ToString
                    strSQL += "," + FormatSQLString(oPurchaseOrderLine.Product.Id)
                    strSQL += "," + FormatSQLString(oPurchaseOrderLine.Product.ProductType.Id)

                    strSQL += "," + FormatSQLString(oPurchaseOrderLine.Name)
                    strSQL &= "," & Math.Abs(CInt(oPurchaseOrderLine.Product.IsCombo)).ToString()
                    strSQL += "," + FormatSQLString(oPurchaseOrderLine.BoxCode)

                    ' On a rejected order the line object's Boxes is also set to 0. That makes
                    ' BoxesRequested 0 as well, and the adjustment steps later see 0 too.
                    If ppo.VendorStatus = "Rejected" Then
                        strSQL &= ",0"
                        oPurchaseOrderLine.Boxes = 0
                    Else
                        strSQL += "," + FormatSQLString(oPurchaseOrderLine.Boxes)

                    End If


                    strSQL += "," + FormatSQLString(oPurchaseOrderLine.Pack)
                    strSQL += "," + FormatSQLString(oPurchaseOrderLine.Stems)
                    strSQL += "," + FormatSQLString(oPurchaseOrderLine.CostUnit)
                    strSQL += "," + FormatSQLString(oPurchaseOrderLine.CostPerUnit)
                    If oPurchaseOrderLine.FarmSubLineId <> -1 Then
                        strSQL += "," + FormatSQLString(oPurchaseOrderLine.FarmSubLineId)

                    Else
                        strSQL &= ",NULL"
                    End If

                    If oPurchaseOrderLine.OrderId <> -1 Then
                        strSQL += "," + FormatSQLString(oPurchaseOrderLine.OrderId)

                    Else
                        strSQL &= ",NULL"
                    End If

                    If oPurchaseOrderLine.ForeignOrderId <> -1 Then
                        strSQL += "," + FormatSQLString(oPurchaseOrderLine.ForeignOrderId)
                    Else
                        strSQL &= ",NULL"
                    End If

                    If oPurchaseOrderLine.CustomerId <> -1 Then
                        strSQL += "," + FormatSQLString(oPurchaseOrderLine.CustomerId)
                    Else
                        strSQL &= ",NULL"
                    End If


                    If oPurchaseOrderLine.StandingOrderLineId <> -1 Then
                        strSQL += "," + FormatSQLString(oPurchaseOrderLine.StandingOrderLineId)

                    Else
                        strSQL &= ",NULL"
                    End If


                    If oPurchaseOrderLine.RelatedLineId <> -1 Then
                        strSQL += "," + FormatSQLString(oPurchaseOrderLine.RelatedLineId)

                    Else
                        strSQL &= ",NULL"
                    End If

                    strSQL += "," + FormatSQLString(oPurchaseOrderLine.UPCNumber)
                    strSQL += "," + FormatSQLString(oPurchaseOrderLine.SlotNumber)
                    strSQL += "," + FormatSQLString(oPurchaseOrderLine.RetailPrice)
                    strSQL += "," + FormatSQLString(oPurchaseOrderLine.PullDate)
                    strSQL += "," + FormatSQLString(oPurchaseOrderLine.Reference)
                    strSQL += "," + FormatSQLString(oPurchaseOrderLine.Boxes)

                    strSQL &= ")"
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()

                    ' This reads the identity generated on this connection by the insert just run.
                    ' The value becomes the line's Id and keys the StemsPerBunch update that
                    ' follows.
                    strSQL = "SELECT  @@IDENTITY "
                    cmd.CommandText = strSQL
                    boxIdAdded = CInt(cmd.ExecuteScalar)

                    oPurchaseOrderLine.Id = boxIdAdded

                    ' For a combo, StemsPerBunch is the quantity-weighted average of its recipes'
                    ' stems. For example, 2 of a 10-stem recipe plus 1 of a 25-stem recipe gives
                    ' (20+25)/3 = 15. Both sums are cast to Float so the division is not integer
                    ' division.
                    If oPurchaseOrderLine.Product.IsCombo Then
                        strSQL = " UPDATE tblProductOrderLines SET "
                        strSQL &= " StemsPerBunch = "
                        strSQL &= " CAST((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems "
                        strSQL &= " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
                        strSQL &= " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                        strSQL &= " WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) / "
                        strSQL &= " CAST((SELECT SUM(tblComboRecipes.Quantity) AS Pack "
                        strSQL &= " FROM tblComboRecipes WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) "
                        strSQL &= " WHERE POLineId = " & boxIdAdded.ToString
                    Else
                        ' For a non-combo line, StemsPerBunch is the total of Stems over the
                        ' flower recipes joined to the line's RecipeId.
                        strSQL = " UPDATE tblProductOrderLines SET "
                        strSQL &= " StemsPerBunch = ("
                        strSQL &= " SELECT SUM(tblFlowerRecipes.Stems) AS Stems "
                        strSQL &= " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                        strSQL &= " WHERE RecipeId = tblProductOrderLines.RecipeId) "
                        strSQL &= " WHERE POLineId = " & boxIdAdded.ToString
                    End If

                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()

                    ' Only lines tied to a farm sub-line are recalculated, and only when automatic
                    ' approval is on. Both calls receive cmd, so their work runs inside this
                    ' transaction.
                    If oPurchaseOrderLine.FarmSubLineId <> -1 And isAutomaticBid Then
                        Dim oFarmOrderLine As FarmOrderLine = New FarmOrderLine

                        oFarmOrderLine = GetFarmOrderLine(oPurchaseOrderLine.FarmSubLineId, cmd)
                        RecalculateFarmOrderLines(oFarmOrderLine, ProductPurchaseOrder, oPurchaseOrderLine, cmd)

                    End If
                Next

                ' Adjustments are saved and then reloaded into the clone before the commit, so
                ' they roll back with the rest if anything fails.
                ppo = SaveProductOrderAdjustments(ppo, cmd)

                FillProductOrderLinesAdjustments(ppo, cmd)

                tran.Commit()

            End If

        Catch ex As Exception
            ' Any failure discards the whole import: the caller gets Nothing and nothing written
            ' so far is kept.
            ppo = Nothing
            If tran IsNot Nothing Then
                tran.Rollback()
            End If

        Finally
            ' Cleanup runs on every path, including when the order already existed and no
            ' transaction was begun.
            sqlConnection.Close()
            If tran IsNot Nothing Then
                tran.Dispose()
            End If
            cmd.Dispose()
            sqlConnection.Dispose()

        End Try

        Return ppo
    End Function

    ''' <summary>
    ''' Counts tblFlowerOrders rows with the given FlowerOrderId. A failure inside the Try counts as
    ''' zero, so the method reports False instead of throwing. The Open call sits before the Try, so
    ''' a connection failure still throws.
    ''' </summary>
    Public Function IsCreatedPurchaseOrder(ByVal ProductPurchaseOrderId As Integer) As Boolean
        Dim sSelect As String
        Dim sqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim iCount As Integer
        Dim bIsPOCreated As Boolean = False

        sqlConnection.Open()

        cmd.Connection = sqlConnection

        Try

            sSelect = " SELECT COUNT(*) FROM tblFlowerOrders WHERE FlowerOrderId = " & ProductPurchaseOrderId.ToString

            cmd.CommandType = CommandType.Text
            cmd.CommandText = sSelect
            iCount = Integer.Parse(cmd.ExecuteScalar())

        Catch ex As Exception
            iCount = 0
        Finally
            sqlConnection.Close()

            sqlConnection.Dispose()

            cmd.Dispose()

        End Try

        If iCount > 0 Then
            bIsPOCreated = True
        End If

        Return bIsPOCreated

    End Function

    ''' <summary>
    ''' Returns farm order lines that have no vendor and are flagged for bidding, together with bid
    ''' statistics per sub-line. A value of "-1" for VendorIds or CustomerId means that filter is
    ''' not applied, and an empty DateFrom or TextSearch skips its filter.
    ''' </summary>
    Public Function GetFarmRequestBidding(ByVal VendorIds As String, ByVal CustomerId As String, ByVal DateFrom As String, ByVal DateTo As String, _
                                          ByVal TextSearch As String, ByVal Status As StatusFarmRequestBidding) As DataTable

        Dim SQLString As String
        Dim sVendorIds As String = ToIdList(VendorIds)
        SQLString = " SELECT "
        ' MinCost, MAXCost and BidsBoxes cover every vendor's bids on the sub-line, with ISNULL
        ' giving 0 when there are none. AVGCost and CountVendorBids count only the chosen vendors,
        ' or the row's own VendorId when VendorIds is "-1".
        SQLString &= " CAST((SELECT ISNULL(min(Price),0) FROM tblFarmLinesVendorBids WHERE FarmLineId = qryFarmOrderLines.SubLineId) AS DECIMAL(10, 2)) AS MinCost, "
        SQLString &= " CAST((SELECT ISNULL(MAX(Price),0) FROM tblFarmLinesVendorBids WHERE FarmLineId = qryFarmOrderLines.SubLineId) AS DECIMAL(10, 2)) AS MAXCost, "
        SQLString &= " CAST((SELECT ISNULL(AVG(Price),0) FROM tblFarmLinesVendorBids WHERE FarmLineId = qryFarmOrderLines.SubLineId AND VendorId "

        If VendorIds <> "-1" Then
            SQLString &= " IN(" & sVendorIds & ")) AS DECIMAL(10, 2)) AS AVGCost,"
        Else
            SQLString &= " IN(qryFarmOrderLines.VendorId)) AS DECIMAL(10, 2)) AS AVGCost,"
        End If

        SQLString &= " (SELECT ISNULL(SUM(Boxes),0) FROM tblFarmLinesVendorBids WHERE FarmLineId = qryFarmOrderLines.SubLineId) AS BidsBoxes,"
        SQLString &= " (SELECT ISNULL(COUNT(Price),0) FROM tblFarmLinesVendorBids WHERE FarmLineId = qryFarmOrderLines.SubLineId AND "
        If VendorIds <> "-1" Then
            SQLString &= " VendorId IN(" & sVendorIds & ")) AS CountVendorBids,"
        Else
            SQLString &= " VendorId IN(qryFarmOrderLines.VendorId)) AS CountVendorBids,"
        End If
        ' Produces a display code such as "QB x 12" from a BoxCode of "QB " and a Pack of 12. The
        ' trailing * still returns every view column.
        SQLString &= " RTRIM(BoxCode) + ' x ' + CAST(Pack AS NVARCHAR(5)) AS BoxCode, * "
        SQLString &= " FROM qryFarmOrderLines WHERE VendorId IS NULL AND Bidding = 'True'"

        If CustomerId <> "-1" Then
            SQLString &= " AND CustomerId IN (" & ToIdList(CustomerId) & ")"
        End If

        ' DateTo is read only when DateFrom is given. The range spans whole days, from 00:00 on
        ' DateFrom to 23:59 on DateTo, and single quotes are doubled before the values are
        ' embedded.
        If DateFrom <> "" Then
            SQLString &= " AND DueDate >='" & DateFrom.Replace("'", "''") & " 00:00'" & _
                         " AND DueDate<='" & DateTo.Replace("'", "''") & " 23:59'"
        End If

        ' The search text matches anywhere within any of the four columns.
        If TextSearch <> "" Then
            Dim sTextSearch As String = TextSearch.Replace("'", "''")
            SQLString &= " AND (Customer LIKE '%" & sTextSearch & "%'" & _
                        " OR OrderId LIKE '%" & sTextSearch & "%'" & _
                        " OR Name LIKE '%" & sTextSearch & "%'" & _
                        " OR IntegrationCode LIKE '%" & sTextSearch & "%')"
        End If

        ' Pendig keeps lines with no pending bidding boxes. Requested keeps lines with pending
        ' boxes and at least one bid from the listed vendors. Bidded keeps lines with no bids from
        ' those vendors. Any other status adds no filter.
        Select Case Status
            Case StatusFarmRequestBidding.Pendig
                SQLString &= " AND PendingForBiddingBoxes = 0 "
            Case StatusFarmRequestBidding.Requested
                SQLString &= " AND PendingForBiddingBoxes > 0 AND (SELECT ISNULL(COUNT(Price),0) FROM tblFarmLinesVendorBids WHERE FarmLineId = qryFarmOrderLines.SubLineId AND VendorId IN(" & sVendorIds & ")) > 0 "
            Case StatusFarmRequestBidding.Bidded
                SQLString &= " AND (SELECT ISNULL(COUNT(Price),0) FROM tblFarmLinesVendorBids WHERE FarmLineId = qryFarmOrderLines.SubLineId AND VendorId IN(" & sVendorIds & ")) = 0 "
        End Select
        Dim dt As DataTable

        dt = GetDataTable(SQLString)

        Return dt

    End Function


    ''' <summary>
    ''' Builds a query pairing each bid's price and boxes with its vendor's name, limited to the
    ''' farm sub-line whose SubLineId matches the bid's FarmLineId.
    ''' </summary>
    Public Function GetFarmLineVendorsBids(ByVal SubLineId As Integer) As Object
        Dim strsql As String
        strsql = " SELECT tblFarmLinesVendorBids.Price, tblFarmLinesVendorBids.Boxes, tblVendors.Name,qryFarmOrderLines.SubLineId "
        strsql &= " FROM qryFarmOrderLines INNER JOIN tblFarmLinesVendorBids INNER JOIN "
        strsql &= " tblVendors ON tblFarmLinesVendorBids.VendorId = tblVendors.VendorId ON "
        strsql &= " qryFarmOrderLines.SubLineId = tblFarmLinesVendorBids.FarmLineId "
        strsql &= " WHERE qryFarmOrderLines.SubLineId = " & SubLineId.ToString
    End Function

    ''' <summary>
    ''' Loads every bid recorded for one farm line. Bids already accepted come back with
    ''' FarmLineVendorBidId set to -1. Any failure returns Nothing instead of a partial list.
    ''' </summary>
    Public Function GetFarmLinesVendorBidsBySubLineid(ByVal SubLineId As Integer) As List(Of FarmLinesVendorBids)
        Dim strsql As String
        Dim cmd As New SqlClient.SqlCommand
        Dim sqlcnn As New SqlClient.SqlConnection(ConnString)
        Dim dr As SqlClient.SqlDataReader
        Dim oFarmLinesVendorBids As New FarmLinesVendorBids
        Dim oFarmLinesVendorBidsList As New List(Of FarmLinesVendorBids)

        Try
            sqlcnn.Open()
            cmd.Connection = sqlcnn
            cmd.CommandType = CommandType.Text

            strsql = "SELECT * FROM tblFarmLinesVendorBids WHERE tblFarmLinesVendorBids.FarmLineId = " & SubLineId.ToString
            cmd.CommandText = strsql

            dr = cmd.ExecuteReader
            While dr.Read
                ' A fresh object per row keeps the list entries distinct.
                oFarmLinesVendorBids = New FarmLinesVendorBids
                oFarmLinesVendorBids = LoadFarmLinesVendorBids(dr)

                ' A matching row in tblFarmLinesAcceptedVendorBids marks the bid as accepted, and
                ' the -1 written below is how callers tell accepted bids apart.
                strsql = "SELECT COUNT(FarmLineVendorBidId) FROM tblFarmLinesAcceptedVendorBids WHERE FarmLineVendorBidId = " & oFarmLinesVendorBids.FarmLineVendorBidId.ToString
                If CInt(GetScalar(strsql)) > 0 Then
                    oFarmLinesVendorBids.FarmLineVendorBidId = -1
                End If

                oFarmLinesVendorBidsList.Add(oFarmLinesVendorBids)
            End While


        Catch ex As Exception
            oFarmLinesVendorBidsList = Nothing
        Finally
            sqlcnn.Close()
            sqlcnn.Dispose()
            cmd.Dispose()
        End Try
        Return oFarmLinesVendorBidsList
    End Function


#End Region

End Class

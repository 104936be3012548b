' Builds cost and sales report tables by customer group, setting the cost of dumped flowers and
' quality credits against produced sales, freight and labor cost, for both products (by recipe)
' and bulk flowers (by type, grade, color and variety). The two report functions work the same
' way: small DISTINCT id queries over the date range run through GetDataTable, their ids are
' joined into comma lists, and then one SQL batch fills temp tables, joins them into totals rows,
' selects the rows filtered by customer group and drops the temp tables. Both functions return an
' empty DataTable when a required id list has no rows. GetPWOLaborCostByProduct opens its own
' connection from strConnString and returns a single labor cost sum for one group and recipe.
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Flowers.DataAccess

Partial Public Class DataManagerAccounting
    Inherits DataManagerCommon


    ''' <summary>
    ''' Returns product totals rows followed by bulk totals rows, each with GroupId, GroupName,
    ''' Name, Cost, CreditCost, Boxes, Amount, Freight and LaborCost. Six id queries set the scope
    ''' first. Dumped products come from flower inventory DateOut, sales from order DueDate and work
    ''' order DateAssigned, and credits from DateCreated, so each part of a row is chosen by its own
    ''' date column.
    ''' </summary>
    Public Function GetFlowersDumpedByProduct(ByVal DateFrom As String, ByVal DateTo As String, ByVal CustomerGroupIds As String) As DataTable
        'CustomerGroupIds = "-1" for all groups, "-2,2,3,4,5" including NULL (-2) for No GROUP
        Dim SQLQuery As String
        Dim POLineIdsCond As String = "" 'flower credit cond
        Dim OrderIdsCond As String = "" 'sales amount cond
        Dim POLineIdsCond2 As String = "" 'flower dumping order line cond
        Dim QualityCreditIdsCond As String = ""
        Dim BulkQualityCreditIdsCond As String = ""
        ' Filled before the main check because it is only used to fetch the order lines of the
        ' work orders, and that result is itself one of the required lists.
        Dim ProductionWorkOrderIdsCond As String = ""
        Dim OrderLineIdsCond As String = ""

        ' Doubling each apostrophe keeps it inside the SQL string literal, so a value with one
        ' apostrophe reaches the server as text with two.
        DateFrom = Replace(DateFrom, "'", "''")
        DateTo = Replace(DateTo, "'", "''")
        If CustomerGroupIds IsNot Nothing Then
            ' Keeps only digits, minus, comma and space. For example "-2, 3;x" becomes "-2, 3",
            ' which can go straight into an IN list. A Nothing value is left as Nothing.
            CustomerGroupIds = New String(CustomerGroupIds.Where(Function(c) (c >= "0"c AndAlso c <= "9"c) OrElse c = "-"c OrElse c = ","c OrElse c = " "c).ToArray())
        End If

        ' This range runs from DateFrom 00:00 up to the end of DateTo. The dates must be text SQL
        ' Server can convert once " 00:00" or " 23:59" is appended.
        SQLQuery = "SELECT DISTINCT tblProductOrderLines.POLineId FROM tblProductOrderLines  " & _
                    " INNER JOIN dbo.tblFlowersInventory ON dbo.tblFlowersInventory.POLineId = dbo.tblProductOrderLines.POLineId" & _
                    " WHERE tblFlowersInventory.DateOut >= '" & DateFrom & " 00:00' AND tblFlowersInventory.DateOut < DATEADD(day, 1, '" & DateTo & " 00:00')"

        ' Product order lines with flower inventory taken out in the range. These ids limit
        ' qryProductsDumped in the product flower cost step.
        Dim tblPOLineIds As DataTable = GetDataTable(SQLQuery)

        'order ids
        SQLQuery = "SELECT DISTINCT tblOrders.OrderId " & _
                    " FROM tblOrderLines INNER JOIN tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId" & _
                    " INNER JOIN  tblProductionWorkOrderLines ON tblOrderLines.LineId = tblProductionWorkOrderLines.OrderLineId" & _
                    " INNER JOIN  tblProductionWorkOrders ON " & _
                    " tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId" & _
                    " WHERE tblOrders.DueDate BETWEEN '" & DateFrom & " 00:00' AND '" & DateTo & " 23:59'"


        ' Orders due in the range that have production work order lines. This list limits bulk
        ' sales amounts, together with the flower order line list below.
        Dim tblOrderIds As DataTable = GetDataTable(SQLQuery)

        SQLQuery = "SELECT DISTINCT tblFlowerOrderLines.POLineId FROM tblFlowerOrderLines  " & _
                   " INNER JOIN dbo.tblFlowersInventory ON dbo.tblFlowersInventory.POLineId = dbo.tblFlowerOrderLines.POLineId" & _
                   " WHERE tblFlowersInventory.DateOut >= '" & DateFrom & " 00:00' AND tblFlowersInventory.DateOut < DATEADD(day, 1, '" & DateTo & " 00:00')"

        ' Flower order lines with inventory taken out in the range. This list drives bulk sales,
        ' bulk credits through their join and bulk flower costs.
        Dim tblPOLineIds2 As DataTable = GetDataTable(SQLQuery)


        ' quality credits
        ' product quality credits
        SQLQuery = "SELECT DISTINCT QualityCreditId FROM qryProductQualityCredits" & _
                    " WHERE DateCreated >= '" & DateFrom & " 00:00' AND DateCreated < DATEADD(day, 1, '" & DateTo & " 00:00')"

        ' Product quality credits created in the range, filtered by creation date alone.
        Dim tblProductQualityCreditIds As DataTable = GetDataTable(SQLQuery)

        'bulk quality credits
        SQLQuery = "SELECT DISTINCT QualityCreditId FROM qryBulkQualityCredits" & _
                     " WHERE DateCreated >= '" & DateFrom & " 00:00' AND DateCreated < DATEADD(day, 1, '" & DateTo & " 00:00')"

        ' Bulk quality credits, selected the same way as the product credits but from
        ' qryBulkQualityCredits.
        Dim tblBulkQualityCreditIds As DataTable = GetDataTable(SQLQuery)


        'Flower Costs

        SQLQuery = "SELECT DISTINCT ProductionWorkOrderId FROM tblProductionWorkOrders" & _
                   " WHERE DateAssigned BETWEEN '" & DateFrom & " 00:00' AND '" & DateTo & " 23:59'"


        ' Work orders assigned in the range. BETWEEN with " 23:59" ends at 23:59:00 of DateTo,
        ' unlike the DATEADD form used above.
        Dim tblPWOIds As DataTable = GetDataTable(SQLQuery)
        ' Stays Nothing when no work order matches. The main check treats that the same as an
        ' empty list.
        Dim tblOrderLines As DataTable = Nothing

        If (tblPWOIds.Rows.Count > 0) Then
            For Each RowTblPWO As DataRow In tblPWOIds.Rows
                ProductionWorkOrderIdsCond = ProductionWorkOrderIdsCond + RowTblPWO("ProductionWorkOrderId").ToString + ","
            Next
            ' Drops the trailing comma: rows 7 and 9 give "7,9," and then "7,9". This runs only
            ' inside the row count check, so the string is never empty here.
            ProductionWorkOrderIdsCond = Left(ProductionWorkOrderIdsCond, ProductionWorkOrderIdsCond.Length - 1)

            SQLQuery = "SELECT DISTINCT OrderLineId FROM tblProductionWorkOrderLines" & _
                   " WHERE ProductionWorkOrderId IN (" & ProductionWorkOrderIdsCond & ")"

            ' These order lines are the only route by which the date range reaches the product
            ' sales amounts.
            tblOrderLines = GetDataTable(SQLQuery)
        End If

        ' Every id list must have at least one entry, because each one is pasted into an IN (...)
        ' and an empty list would stop the batch from parsing. An empty quality credit list
        ' is written as NULL and matches nothing. If any other single list is empty, the whole
        ' report comes back empty even when the other parts have data.
        If tblPOLineIds2.Rows.Count > 0 _
            AndAlso tblPOLineIds.Rows.Count > 0 _
            AndAlso tblOrderIds.Rows.Count > 0 _
            AndAlso tblOrderLines IsNot Nothing _
            AndAlso tblOrderLines.Rows.Count > 0 Then


            ' The same build-and-trim pattern repeats for each list, and every list except the
            ' quality credits is known to be non-empty from the check above.
            For Each RowtblPOLineIds As DataRow In tblPOLineIds.Rows
                POLineIdsCond = POLineIdsCond + RowtblPOLineIds("POLineId").ToString + ","
            Next

            POLineIdsCond = Left(POLineIdsCond, POLineIdsCond.Length - 1)

            For Each RowtblOrderIds As DataRow In tblOrderIds.Rows

                OrderIdsCond = OrderIdsCond + RowtblOrderIds("OrderId").ToString + ","
            Next

            OrderIdsCond = Left(OrderIdsCond, OrderIdsCond.Length - 1)

            For Each RowtblPOLineIds2 As DataRow In tblPOLineIds2.Rows

                POLineIdsCond2 = POLineIdsCond2 + RowtblPOLineIds2("POLineId").ToString + ","
            Next

            POLineIdsCond2 = Left(POLineIdsCond2, POLineIdsCond2.Length - 1)

            For Each RowtblProductQualityCreditIds As DataRow In tblProductQualityCreditIds.Rows

                QualityCreditIdsCond = QualityCreditIdsCond + RowtblProductQualityCreditIds("QualityCreditId").ToString + ","
            Next

            ' The NULL fallback keeps "IN ()" out of the batch when no credit was created in the
            ' range.
            QualityCreditIdsCond = If(QualityCreditIdsCond.Length > 0, Left(QualityCreditIdsCond, QualityCreditIdsCond.Length - 1), "NULL")


            For Each RowtblBulkQualityCreditIds As DataRow In tblBulkQualityCreditIds.Rows

                BulkQualityCreditIdsCond = BulkQualityCreditIdsCond + RowtblBulkQualityCreditIds("QualityCreditId").ToString + ","
            Next

            ' Same fallback as the product credits, so an empty bulk credit range also gives IN
            ' (NULL).
            BulkQualityCreditIdsCond = If(BulkQualityCreditIdsCond.Length > 0, Left(BulkQualityCreditIdsCond, BulkQualityCreditIdsCond.Length - 1), "NULL")

            For Each RowOrderLine As DataRow In tblOrderLines.Rows

                OrderLineIdsCond = OrderLineIdsCond + RowOrderLine("OrderLineId").ToString + ","
            Next
            OrderLineIdsCond = Left(OrderLineIdsCond, OrderLineIdsCond.Length - 1)

            ' All statements from here on are concatenated into one batch and sent in a single
            ' GetDataTable call, so the # temp tables live in one session and can be used from one
            ' statement to the next.
            SQLQuery = "CREATE TABLE #tempSalesAmountsProducts(GroupId INT, RecipeId INT, "
            SQLQuery += " GroupName varchar(50),Name varchar(50), "
            ' DECIMAL(18,10) leaves eight digits before the decimal point, so each summed amount
            ' must stay below 100,000,000 or the insert fails with an overflow.
            SQLQuery += " Boxes INT, Amount DECIMAL(18,10), "
            SQLQuery += " Freight DECIMAL(18,10), LaborCost DECIMAL(18,10))" & vbCrLf

            SQLQuery += "CREATE TABLE #tempQualityCreditsByProducts(GroupId INT, RecipeId INT, CreditCost DECIMAL(18,10))" & vbCrLf

            SQLQuery += "CREATE TABLE #tempFlowerCostsProducts (GroupId INT, GroupName varchar(50),RecipeId INT,Name varchar(50),Cost DECIMAL(18,10))" & vbCrLf

            ' Products and bulk totals share this exact column list and order, which the final
            ' SELECT * ... UNION ALL depends on.
            SQLQuery += "CREATE TABLE #tempTotalsRowsProducts (GroupId INT, GroupName varchar(50),Name varchar(50),Cost DECIMAL(18,10),"
            SQLQuery += " CreditCost DECIMAL(18,10),Boxes INT, Amount DECIMAL(18,10), Freight DECIMAL(18,10), LaborCost DECIMAL(18,10))" & vbCrLf

            SQLQuery += "CREATE TABLE #tempSalesAmountsBulk(GroupId INT, TypeId INT, GradeId INT, ColorId INT, VarietyId INT,"
            SQLQuery += " Boxes INT, Amount DECIMAL(18,10), Freight DECIMAL(18,10), LaborCost DECIMAL(18,10))" & vbCrLf

            SQLQuery += "CREATE TABLE #tempQualityCreditsBulk(GroupId INT, TypeId INT, GradeId INT, "
            SQLQuery += " ColorId INT, VarietyId INT, CreditCost DECIMAL(18,10))" & vbCrLf

            SQLQuery += "CREATE TABLE #tempFlowerCostsBulk (GroupId INT, GroupName varchar(50),TypeId INT, GradeId INT, ColorId INT, VarietyId INT,"
            SQLQuery += " Name varchar(50),Cost DECIMAL(18,10))" & vbCrLf
            SQLQuery += "CREATE TABLE #tempTotalsRowsBulk (GroupId INT, GroupName varchar(50),Name varchar(50),Cost DECIMAL(18,10),"
            SQLQuery += " CreditCost DECIMAL(18,10),Boxes INT, Amount DECIMAL(18,10), Freight DECIMAL(18,10), LaborCost DECIMAL(18,10))" & vbCrLf & vbCrLf

            'sales amounts by products 
            SQLQuery += "INSERT INTO #tempSalesAmountsProducts"
            ' One row per customer group and recipe. Amount is boxes × pack × price, so 10 boxes
            ' of pack 12 at 0.5 give 60. Freight and labor are per box, times boxes produced.
            SQLQuery += " SELECT qryGroupsAndCustomers.GroupId,tblOrderLines.RecipeId, "
            SQLQuery += " qryGroupsAndCustomers.CustomerGroup AS GroupName,tblOrderLines.Name, "
            SQLQuery += " ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced),0) AS Boxes, "
            SQLQuery += " ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced * tblOrderLines.Pack * tblOrderLines.Price),0) AS Amount, "
            SQLQuery += " ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced * tblOrderLines.Freight),0) AS Freight,"
            SQLQuery += " ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced * tblBoxes.LaborCost),0) AS LaborCost"
            SQLQuery += " FROM tblOrderLines INNER JOIN"
            ' The tblBoxes code is used as a LIKE pattern. An order line whose code matches more
            ' than one box row is joined, and summed, once per match.
            SQLQuery += " tblBoxes ON tblOrderLines.BoxCode LIKE tblBoxes.BoxCode INNER JOIN"
            SQLQuery += " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN "
            SQLQuery += " tblProductionWorkOrderLines ON tblOrderLines.LineId = tblProductionWorkOrderLines.OrderLineId INNER JOIN "
            SQLQuery += " tblProductionWorkOrders ON "
            SQLQuery += " tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId LEFT OUTER JOIN"
            ' Left join, so orders from customers without a group are still counted under a NULL
            ' GroupId, which the "-2" filter picks up later.
            SQLQuery += " qryGroupsAndCustomers ON tblOrders.CustomerId = qryGroupsAndCustomers.CustomerId"

            SQLQuery += " WHERE tblProductionWorkOrderLines.OrderLineId IN(" + OrderLineIdsCond + ")"
            SQLQuery += " GROUP BY qryGroupsAndCustomers.GroupId,qryGroupsAndCustomers.CustomerGroup,tblOrderLines.RecipeId,tblOrderLines.Name" & vbCrLf & vbCrLf


            ' quality credits by products
            SQLQuery += "INSERT INTO #tempQualityCreditsByProducts"
            ' Credit cost is bunches × flower cost, grouped by the group of the product order
            ' line's customer.
            SQLQuery += " SELECT qryGroupsAndCustomers.GroupId, tblProductOrderLines.RecipeId,"
            SQLQuery += " ISNULL(SUM(qryProductQualityCredits.Bunches*qryProductQualityCredits.FlowerCost),0) AS Cost"
            SQLQuery += " FROM qryProductQualityCredits RIGHT OUTER JOIN tblProductOrderLines"
            SQLQuery += " ON qryProductQualityCredits.POLineId = tblProductORderLines.POLineID"
            SQLQuery += " LEFT OUTER JOIN qryGroupsAndCustomers"
            SQLQuery += " ON tblProductOrderLines.CustomerId = qryGroupsAndCustomers.CustomerId"

            ' The filter is on a column of the outer side of the RIGHT OUTER JOIN, so product
            ' order lines without a listed credit are removed here as well.
            SQLQuery += " WHERE qryProductQualityCredits.QualityCreditId IN (" + QualityCreditIdsCond + ")"
            SQLQuery += " GROUP BY qryGroupsAndCustomers.GroupId,qryGroupsAndCustomers.CustomerGroup,tblProductOrderLines.RecipeId" & vbCrLf & vbCrLf

            SQLQuery += "INSERT INTO #tempFlowerCostsProducts"
            ' Cost is pack × cost summed per group and recipe. The group here comes from the box
            ' customer group in qryProductsDumped, not from an order customer.
            SQLQuery += " SELECT qryProductsDumped.BoxCustomerGroupId AS GroupId, qryProductsDumped.BoxCustomerGroup AS GroupName,"
            SQLQuery += " qryProductsDumped.RecipeId,qryProductsDumped.Name,"
            SQLQuery += " ISNULL(SUM(qryProductsDumped.Pack*qryProductsDumped.Cost),0) AS Cost"
            SQLQuery += " FROM qryProductsDumped WHERE DumpingReASonId IS NOT NULL" ' it must be always true because the credit cond
            SQLQuery += " AND qryProductsDumped.POLineId IN (" + POLineIdsCond + ")"

            SQLQuery += " GROUP BY qryProductsDumped.BoxCustomerGroupId,qryProductsDumped.BoxCustomerGroup,"
            SQLQuery += " qryProductsDumped.RecipeId,qryProductsDumped.Name" & vbCrLf & vbCrLf

            ' final totals products
            SQLQuery += "INSERT INTO #tempTotalsRowsProducts"
            ' Dumped flower cost rows are the base. Credits attach only where a flower cost row
            ' has the same recipe and group, and the FULL OUTER JOIN adds sales rows that have no
            ' cost. For example, cost 40 for group 3, recipe 10, plus a credit of 5 and sales of 2
            ' boxes for 100 give one row (40, 5, 2, 100). A sales-only group 3, recipe 11 row
            ' gives Cost 0 and CreditCost 0, and takes its name from the sales side.
            SQLQuery += " SELECT ISNULL(FlowerCostsProducts.GroupId,SalesAmounts.GroupId) AS GroupId, "
            SQLQuery += " ISNULL(FlowerCostsProducts.GroupName,SalesAmounts.GroupName) AS GroupName,"
            SQLQuery += " ISNULL(FlowerCostsProducts.Name, SalesAmounts.Name) as Name, "
            SQLQuery += " ISNULL(FlowerCostsProducts.Cost,0) AS Cost,ISNULL(QualityCreditsByProducts.CreditCost,0) AS CreditCost,"
            SQLQuery += " ISNULL(SalesAmounts.Boxes,0) AS Boxes,  ISNULL(SalesAmounts.Amount,0) AS Amount,  ISNULL(SalesAmounts.Freight,0) AS Freight, "
            SQLQuery += " ISNULL(SalesAmounts.LaborCost,0) AS LaborCost"
            SQLQuery += " FROM #tempQualityCreditsByProducts AS QualityCreditsByProducts "
            SQLQuery += " RIGHT OUTER JOIN  #tempFlowerCostsProducts AS FlowerCostsProducts "
            SQLQuery += " ON QualityCreditsByProducts.RecipeId = FlowerCostsProducts.RecipeId "
            ' GroupId is matched with plain equality here. Because NULL = NULL is not true in SQL,
            ' a no-group row on either side never pairs up and comes out as a row of its own.
            SQLQuery += " AND QualityCreditsByProducts.GroupId = FlowerCostsProducts.GroupId"
            SQLQuery += " FULL OUTER JOIN #tempSalesAmountsProducts as SalesAmounts "
            SQLQuery += " ON SalesAmounts.RecipeId = FlowerCostsProducts.RecipeId AND SalesAmounts.GroupId = FlowerCostsProducts.GroupId" & vbCrLf & vbCrLf

            ' One row per group and flower type, grade, color and variety. Each flower order line
            ' joins to every order line of its order, so it collects the sales of all boxes
            ' produced for that whole order. An order with two flower lines counts those sales
            ' under each of them.
            SQLQuery += "INSERT INTO #tempSalesAmountsBulk"
            SQLQuery += " SELECT qryGroupsAndCustomers.GroupId, tblFlowerOrderLines.TypeId, "
            SQLQuery += " tblFlowerOrderLines.GradeId, tblFlowerOrderLines.ColorId,"
            SQLQuery += " tblFlowerOrderLines.VarietyId,"
            SQLQuery += " ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced),0) AS Boxes, "
            SQLQuery += " ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced * tblOrderLines.Pack * tblOrderLines.Price),0) AS Amount, "
            SQLQuery += " ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced * tblOrderLines.Freight),0) AS Freight,"
            SQLQuery += " ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced * tblBoxes.LaborCost),0) AS LaborCost"
            SQLQuery += " FROM tblFlowerOrderLines LEFT OUTER JOIN tblOrders ON tblFlowerOrderLines.OrderId = tblOrders.OrderId"
            SQLQuery += " INNER JOIN tblOrderLines ON tblOrderLines.OrderId = tblOrders.OrderId"
            SQLQuery += " INNER JOIN tblBoxes ON tblOrderLines.BoxCode LIKE tblBoxes.BoxCode"
            SQLQuery += " INNER JOIN tblProductionWorkOrderLines ON tblOrderLines.LineId = tblProductionWorkOrderLines.OrderLineId INNER JOIN "
            SQLQuery += " tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId "
            SQLQuery += " LEFT OUTER JOIN qryGroupsAndCustomers ON tblOrders.CustomerId = qryGroupsAndCustomers.CustomerId"

            ' Both lists must match: the order is due in the range and the flower line had
            ' inventory out in the range.
            SQLQuery += " WHERE tblOrders.OrderId IN (" + OrderIdsCond + ") AND tblFlowerOrderLines.POLineID IN (" + POLineIdsCond2 + ")"
            SQLQuery += " GROUP BY qryGroupsAndCustomers.GroupId, tblFlowerOrderLines.TypeId, "
            SQLQuery += " tblFlowerOrderLines.GradeId, tblFlowerOrderLines.ColorId, tblFlowerOrderLines.VarietyId" & vbCrLf & vbCrLf

            'quality credits bulk flowers
            SQLQuery += "INSERT INTO #tempQualityCreditsBulk"
            ' Grouped by the credit's own customer group, while the flower attributes come from
            ' the flower order line the credit points to.
            SQLQuery += " SELECT qryGroupsAndCustomers.GroupId, tblFlowerOrderLines.TypeId, "
            SQLQuery += " tblFlowerOrderLines.GradeId, tblFlowerOrderLines.ColorId,"
            SQLQuery += " tblFlowerOrderLines.VarietyId,"
            SQLQuery += " ISNULL(SUM(qryBulkQualityCredits.Bunches*qryBulkQualityCredits.FlowerCost),0) AS CreditCost"
            SQLQuery += " FROM qryBulkQualityCredits INNER JOIN tblFlowerOrderLines "
            SQLQuery += " ON qryBulkQualityCredits.POLineId = tblFlowerOrderLines.POLineId"
            SQLQuery += " LEFT OUTER JOIN qryGroupsAndCustomers"
            SQLQuery += " ON qryBulkQualityCredits.CustomerId = qryGroupsAndCustomers.CustomerId"

            SQLQuery += " WHERE qryBulkQualityCredits.QualityCreditId IN(" + BulkQualityCreditIdsCond + ")"
            SQLQuery += " GROUP BY qryGroupsAndCustomers.GroupId, tblFlowerOrderLines.TypeId, "
            SQLQuery += " tblFlowerOrderLines.GradeId, tblFlowerOrderLines.ColorId, tblFlowerOrderLines.VarietyId" & vbCrLf & vbCrLf


            'flower costs by bulk flowers
            SQLQuery += "INSERT INTO #tempFlowerCostsBulk"
            ' Here Cost is the sum of pack × stems. Pack 10 with 25 stems adds 250.
            SQLQuery += " SELECT BoxCustomerGroupId AS GroupId, BoxCustomerGroup AS GroupName, "
            SQLQuery += " TypeId, GradeId, ColorId, VarietyId, Name, ISNULL(SUM(Pack*Stems),0) AS Cost"
            SQLQuery += " FROM qryFlowersDumped WHERE POLineID IN (" + POLineIdsCond2 + ")"
            SQLQuery += " GROUP BY BoxCustomerGroupId, BoxCustomerGroup,TypeId, GradeId, ColorId, VarietyId, Name" & vbCrLf & vbCrLf

            ' final totals bulk flowers

            SQLQuery += "INSERT INTO #tempTotalsRowsBulk"
            ' Unlike the product totals, bulk flower cost rows are kept only on the left. Credits
            ' and sales join in by the four flower attributes plus group, so a combination with
            ' sales but no dumped flowers does not appear.
            SQLQuery += " SELECT FlowerCostsBulk.GroupId, FlowerCostsBulk.GroupName, "
            SQLQuery += " FlowerCostsBulk.Name,FlowerCostsBulk.Cost,"
            SQLQuery += " ISNULL(QualityCreditsBulk.CreditCost,0) AS CreditCost,"
            SQLQuery += " ISNULL(SalesAmounts.Boxes,0) AS Boxes,"
            SQLQuery += " ISNULL(SalesAmounts.Amount,0) AS Amount, "
            SQLQuery += " ISNULL(SalesAmounts.Freight,0) AS Freight,"
            SQLQuery += " ISNULL(SalesAmounts.LaborCost,0) AS LaborCost"

            SQLQuery += " FROM #tempQualityCreditsBulk AS QualityCreditsBulk RIGHT OUTER JOIN #tempFlowerCostsBulk AS FlowerCostsBulk"
            SQLQuery += " ON QualityCreditsBulk.TypeId = FlowerCostsBulk.TypeID "
            SQLQuery += " AND QualityCreditsBulk.GradeId = FlowerCostsBulk.GradeId "
            SQLQuery += " AND QualityCreditsBulk.ColorId = FlowerCostsBulk.ColorId "
            SQLQuery += " AND QualityCreditsBulk.VarietyId = FlowerCostsBulk.VarietyId"
            ' The IS NULL pair lets no-group rows match each other, which plain equality would not
            ' do.
            SQLQuery += " AND (QualityCreditsBulk.GroupId = FlowerCostsBulk.GroupId OR (QualityCreditsBulk.GroupId IS NULL AND FlowerCostsBulk.GroupId IS NULL))"
            SQLQuery += " LEFT OUTER JOIN #tempSalesAmountsBulk AS SalesAmounts"
            SQLQuery += " ON FlowerCostsBulk.TypeId = SalesAmounts.TypeID "
            SQLQuery += " AND FlowerCostsBulk.GradeId = SalesAmounts.GradeId "
            SQLQuery += " AND FlowerCostsBulk.ColorId = SalesAmounts.ColorId "
            SQLQuery += " AND FlowerCostsBulk.VarietyId = SalesAmounts.VarietyId"
            SQLQuery += " AND (SalesAmounts.GroupId = FlowerCostsBulk.GroupId OR (SalesAmounts.GroupId IS NULL AND FlowerCostsBulk.GroupId IS NULL))" & vbCrLf & vbCrLf

            ' Each half of the UNION ALL gets its own WHERE, so the filter text is appended twice.
            ' A "-1" anywhere in the list turns the filter off. "-2,2,3" gives "WHERE GroupId IN
            ' (-2,2,3) OR GroupId IS NULL".
            SQLQuery += "SELECT * FROM #tempTotalsRowsProducts"
            If (CustomerGroupIds.IndexOf("-1") < 0) Then
                SQLQuery += " WHERE GroupId IN (" + CustomerGroupIds + ")"
                ' if -2 is included, lets add null groups id
                If (CustomerGroupIds.IndexOf("-2") >= 0) Then
                    SQLQuery += " OR GroupId IS NULL"
                End If
            End If
            ' SELECT * on both sides works only while the two totals tables keep the same nine
            ' columns in the same order.
            SQLQuery += " UNION ALL"
            SQLQuery += " SELECT * FROM #tempTotalsRowsBulk"
            If (CustomerGroupIds.IndexOf("-1") < 0) Then
                SQLQuery += " WHERE GroupId IN (" + CustomerGroupIds + ")"
                ' if -2 is included, lets add null groups id
                If (CustomerGroupIds.IndexOf("-2") >= 0) Then
                    SQLQuery += " OR GroupId IS NULL"
                End If
            End If
            ' The ORDER BY comes after the second SELECT, so it sorts the combined rows, not just
            ' the bulk half.
            SQLQuery += " ORDER BY GroupName"

            ' The drops run after the final SELECT in the same batch, so the session is left
            ' without these temp tables and a later call on it can create them again.
            SQLQuery += vbCrLf + " DROP TABLE #tempQualityCreditsBulk"
            SQLQuery += vbCrLf + " DROP TABLE #tempFlowerCostsBulk"
            SQLQuery += vbCrLf + " DROP TABLE #tempQualityCreditsByProducts"
            SQLQuery += vbCrLf + " DROP TABLE #tempFlowerCostsProducts"
            SQLQuery += vbCrLf + " DROP TABLE #tempSalesAmountsProducts"
            SQLQuery += vbCrLf + " DROP TABLE #tempSalesAmountsBulk"
            SQLQuery += vbCrLf + " DROP TABLE #tempTotalsRowsProducts"
            SQLQuery += vbCrLf + " DROP TABLE #tempTotalsRowsBulk"


            ' The batch's only result set is the final SELECT, so that is what is returned.
            Return GetDataTable(SQLQuery)
        Else
            ' This empty table has no columns as well as no rows, so callers cannot rely on column
            ' names when nothing matched.
            Return New DataTable
        End If
    End Function
  
    ''' <summary>
    ''' Bulk-only version of the report above, returning the same columns as the bulk totals,
    ''' ordered by GroupId. Orders are chosen by work order DateAssigned instead of DueDate. Bulk
    ''' credits are chosen by flower order line instead of credit creation date, so credits on those
    ''' lines count whatever their date.
    ''' </summary>
    Public Function GetFlowersDumpedCostBulk(ByVal DateFrom As String, ByVal DateTo As String, ByVal CustomerGroupIds As String) As DataTable
        Dim SQLQuery As String
        Dim POLineIdsCond As String = ""
        Dim OrderIdsCond As String = "" 'sales amount cond

        DateFrom = Replace(DateFrom, "'", "''")
        DateTo = Replace(DateTo, "'", "''")
        If CustomerGroupIds IsNot Nothing Then
            CustomerGroupIds = New String(CustomerGroupIds.Where(Function(c) (c >= "0"c AndAlso c <= "9"c) OrElse c = "-"c OrElse c = ","c OrElse c = " "c).ToArray())
        End If

        SQLQuery = "SELECT DISTINCT tblFlowerOrderLines.POLineId FROM tblFlowerOrderLines  " & _
                  " INNER JOIN dbo.tblFlowersInventory ON dbo.tblFlowersInventory.POLineId = dbo.tblFlowerOrderLines.POLineId" & _
                  " WHERE tblFlowersInventory.DateOut >= '" & DateFrom & " 00:00' AND tblFlowersInventory.DateOut < DATEADD(day, 1, '" & DateTo & " 00:00')"

        ' Flower order lines with inventory out in the range. This one list scopes sales, credits
        ' and dumped flower costs.
        Dim tblPOLineIds As DataTable = GetDataTable(SQLQuery)

        'order ids
        SQLQuery = "SELECT DISTINCT tblOrders.OrderId " & _
                    " FROM tblOrderLines INNER JOIN tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId" & _
                    " INNER JOIN  tblProductionWorkOrderLines ON tblOrderLines.LineId = tblProductionWorkOrderLines.OrderLineId" & _
                    " INNER JOIN  tblProductionWorkOrders ON " & _
                    " tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId" & _
                    " WHERE tblProductionWOrkOrders.DateAssigned BETWEEN '" & DateFrom & " 00:00' AND '" & DateTo & " 23:59'"

        ' BETWEEN with " 23:59" includes times up to 23:59:00 of DateTo.
        Dim tblOrderIds As DataTable = GetDataTable(SQLQuery)

        ' Only two lists are required here: no work order list is built, and credits are not
        ' filtered by credit id.
        If tblPOLineIds.Rows.Count > 0 _
            AndAlso tblOrderIds.Rows.Count <> 0 Then


            For Each RowtblPOLineIds As DataRow In tblPOLineIds.Rows
                POLineIdsCond = POLineIdsCond + RowtblPOLineIds("POLineId").ToString + ","
            Next

            ' Same trailing-comma trim as in the product report, which is safe from an empty
            ' string because of the row count check above.
            POLineIdsCond = Left(POLineIdsCond, POLineIdsCond.Length - 1)

            For Each RowtblOrderIds As DataRow In tblOrderIds.Rows

                OrderIdsCond = OrderIdsCond + RowtblOrderIds("OrderId").ToString + ","
            Next

            OrderIdsCond = Left(OrderIdsCond, OrderIdsCond.Length - 1)


            SQLQuery = "SELECT qryGroupsAndCustomers.GroupId, tblFlowerOrderLines.TypeId, "
            SQLQuery += " tblFlowerOrderLines.GradeId, tblFlowerOrderLines.ColorId,"
            SQLQuery += " tblFlowerOrderLines.VarietyId,"
            SQLQuery += " ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced),0) AS Boxes, "
            SQLQuery += " ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced * tblOrderLines.Pack * tblOrderLines.Price),0) AS Amount, "
            SQLQuery += " ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced * tblOrderLines.Freight),0) AS Freight,"
            SQLQuery += " ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced * tblBoxes.LaborCost),0) AS LaborCost"
            ' SELECT ... INTO creates #tempSalesAmounts with column types taken from the query, so
            ' no CREATE TABLE is needed.
            SQLQuery += " INTO #tempSalesAmounts"
            SQLQuery += " FROM tblFlowerOrderLines LEFT OUTER JOIN tblOrders ON tblFlowerOrderLines.OrderId = tblOrders.OrderId"
            SQLQuery += " INNER JOIN tblOrderLines ON tblOrderLines.OrderId = tblOrders.OrderId"
            SQLQuery += " INNER JOIN tblBoxes ON tblOrderLines.BoxCode LIKE tblBoxes.BoxCode"
            SQLQuery += " INNER JOIN tblProductionWorkOrderLines ON tblOrderLines.LineId = tblProductionWorkOrderLines.OrderLineId INNER JOIN "
            SQLQuery += " tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId "
            SQLQuery += " LEFT OUTER JOIN qryGroupsAndCustomers ON tblOrders.CustomerId = qryGroupsAndCustomers.CustomerId"

            SQLQuery += " WHERE tblOrders.OrderId IN (" + OrderIdsCond + ") AND tblFlowerOrderLines.POLineID IN (" + POLineIdsCond + ")"
            SQLQuery += " GROUP BY qryGroupsAndCustomers.GroupId, tblFlowerOrderLines.TypeId, "
            SQLQuery += " tblFlowerOrderLines.GradeId, tblFlowerOrderLines.ColorId,tblFlowerOrderLines.VarietyId" & vbCrLf & vbCrLf

            'quality credits bulk flowers
            SQLQuery += "SELECT qryGroupsAndCustomers.GroupId, tblFlowerOrderLines.TypeId, "
            SQLQuery += " tblFlowerOrderLines.GradeId, tblFlowerOrderLines.ColorId,"
            SQLQuery += " tblFlowerOrderLines.VarietyId,"
            SQLQuery += " ISNULL(SUM(qryBulkQualityCredits.Bunches*qryBulkQualityCredits.FlowerCost),0) AS CreditCost"
            SQLQuery += " INTO #tempQualityCreditsBulk"
            SQLQuery += " FROM qryBulkQualityCredits INNER JOIN tblFlowerOrderLines "
            SQLQuery += " ON qryBulkQualityCredits.POLineId = tblFlowerOrderLines.POLineId"
            SQLQuery += " LEFT OUTER JOIN qryGroupsAndCustomers"
            SQLQuery += " ON qryBulkQualityCredits.CustomerId = qryGroupsAndCustomers.CustomerId"

            ' Limited to credits on flower order lines in the range, with no date condition on the
            ' credits themselves.
            SQLQuery += " WHERE qryBulkQualityCredits.POLineID IN(" + POLineIdsCond + ")"
            SQLQuery += " GROUP BY qryGroupsAndCustomers.GroupId, tblFlowerOrderLines.TypeId, "
            SQLQuery += " tblFlowerOrderLines.GradeId, tblFlowerOrderLines.ColorId,tblFlowerOrderLines.VarietyId" & vbCrLf & vbCrLf


            'flower costs by bulk flowers
            SQLQuery += "SELECT BoxCustomerGroupId AS GroupId, BoxCustomerGroup AS GroupName, "
            SQLQuery += " TypeId, GradeId, ColorId, VarietyId, Name, ISNULL(SUM(Pack*Stems),0) AS Cost"
            SQLQuery += " INTO #tempFlowerCostsBulk"
            ' Same flower cost step as in GetFlowersDumpedByProduct, but it writes to a table
            ' created by SELECT INTO.
            SQLQuery += " FROM qryFlowersDumped WHERE POLineID IN (" + POLineIdsCond + ")"
            SQLQuery += " GROUP BY BoxCustomerGroupId, BoxCustomerGroup,TypeId, GradeId, ColorId, VarietyId, Name" & vbCrLf & vbCrLf

            ' Same join as #tempTotalsRowsBulk in GetFlowersDumpedByProduct. t2 (dumped flower
            ' costs) is the base, and t1 credits and t3 sales attach by flower attributes with a
            ' NULL-safe group match.
            SQLQuery += "SELECT t2.GroupId, t2.GroupName, "
            SQLQuery += " t2.Name,t2.Cost,"
            SQLQuery += " ISNULL(t1.CreditCost,0) AS CreditCost,"
            SQLQuery += " ISNULL(t3.Boxes,0) AS Boxes,"
            SQLQuery += " ISNULL(t3.Amount,0) AS Amount, "
            SQLQuery += " ISNULL(t3.Freight,0) AS Freight,"
            SQLQuery += " ISNULL(t3.LaborCost,0) AS LaborCost"
            SQLQuery += " FROM #tempQualityCreditsBulk AS t1 RIGHT OUTER JOIN #tempFlowerCostsBulk AS t2"
            SQLQuery += " ON t1.TypeId = t2.TypeID "
            SQLQuery += " AND t1.GradeId = t2.GradeId "
            SQLQuery += " AND t1.ColorId = t2.ColorId "
            SQLQuery += " AND t1.VarietyId = t2.VarietyId"
            SQLQuery += " AND (t1.GroupId = t2.GroupId OR (t1.GroupId IS NULL AND t2.GroupId IS NULL))"
            SQLQuery += " LEFT OUTER JOIN #tempSalesAmounts AS t3"
            SQLQuery += " ON t2.TypeId = t3.TypeID "
            SQLQuery += " AND t2.GradeId = t3.GradeId "
            SQLQuery += " AND t2.ColorId = t3.ColorId "
            SQLQuery += " AND t2.VarietyId = t3.VarietyId"
            SQLQuery += " AND (t3.GroupId = t2.GroupId OR (t3.GroupId IS NULL AND t2.GroupId IS NULL))"

            ' "-1" means all groups. Otherwise "-2" also brings in rows with a NULL t2.GroupId
            ' through the OR, which is correct here because this WHERE has no other condition to
            ' bind to.
            If (CustomerGroupIds.IndexOf("-1") < 0) Then
                SQLQuery += " WHERE t2.GroupId IN (" + CustomerGroupIds + ")"
                ' if -2 is included, lets add null groups id
                If (CustomerGroupIds.IndexOf("-2") >= 0) Then
                    SQLQuery += " OR t2.GroupId IS NULL "
                End If
            End If
            ' Sorted by group id, while the product report sorts by group name.
            SQLQuery += " ORDER BY t2.GroupId"

            ' Dropped in the same batch after the result SELECT, so a new call can create the same
            ' temp tables again.
            SQLQuery += vbCrLf + "DROP TABLE #tempSalesAmounts"
            SQLQuery += vbCrLf + "DROP TABLE #tempQualityCreditsBulk"
            SQLQuery += vbCrLf + "DROP TABLE #tempFlowerCostsBulk"



            ' The three SELECT INTO statements return no rows, so the final SELECT supplies the
            ' returned table.
            Return GetDataTable(SQLQuery)
        Else
            Return New DataTable
        End If
    End Function

    ''' <summary>
    ''' Sums boxes produced × box labor cost for work orders assigned in the range, for one customer
    ''' group and recipe. A CustomerGroupId of -2 selects customers with no group. For example, 5
    ''' boxes with labor 1.2 plus 3 boxes with labor 2 return 12.
    ''' </summary>
    Public Function GetPWOLaborCostByProduct(ByVal CustomerGroupId As Integer, ByVal RecipeId As Integer, ByVal DateFrom As String, ByVal DateTo As String) As Single

        ' The connection belongs to this method: it is opened here and closed and disposed in the
        ' Finally block.
        Dim con As New SqlConnection(strConnString)
        Dim command As New SqlCommand
        Dim val As Single

        con.Open()
        command.Connection = con

        ' The two integers are written into the text as numbers, while the dates are sent as
        ' parameters. The GROUP BY is on the single RecipeId, so all matching lines add into one
        ' row.
        command.CommandText = "SELECT ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced*tblBoxes.LaborCost),0) AS LaborCost" + _
                                " FROM tblOrderLines INNER JOIN tblOrders ON tblOrderLines.OrderId = tblOrders.OrderID" + _
                                " INNER JOIN tblProductionWorkOrderLines ON tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId" + _
                                " INNER JOIN tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId" + _
                                " INNER JOIN tblBoxes ON tblOrderLines.BoxCode LIKE tblBoxes.BoxCode" + _
                                " LEFT OUTER JOIN qryCustomers ON qryCustomers.CustomerId = tblOrders.CustomerId" + _
                                " WHERE tblProductionWorkOrders.DateAssigned BETWEEN @DateFrom AND @DateTo" + _
                                " AND CustomerGroupId " + IIf(CustomerGroupId = -2, " IS NULL", " = " & CustomerGroupId.ToString) + _
                                " AND RecipeId = " + RecipeId.ToString + _
                                " GROUP BY tblOrderLines.RecipeId"
        ' The dates are sent as text with a time added, and SQL Server converts them when
        ' comparing with DateAssigned. The range runs from 00:00 of DateFrom through 23:59:00 of
        ' DateTo.
        command.Parameters.AddWithValue("@DateFrom", DateFrom & " 00:00")
        command.Parameters.AddWithValue("@DateTo", DateTo & " 23:59")

        Try
            ' When no lines match there is no row, ExecuteScalar returns Nothing, and that becomes
            ' 0. Any query error is passed on to the caller.
            val = command.ExecuteScalar()
        Catch ex As Exception
            ' Rethrowing with Throw alone keeps the original stack trace, and the Finally block
            ' still releases the connection.
            Throw
        Finally
            ' Closed before disposal. Both happen whether the query succeeded or failed.
            con.Close()
            command.Dispose()
            con.Dispose()
        End Try
        ' The query sums DECIMAL values, which become Single on assignment to val, so large or
        ' very precise sums lose digits.
        Return val

    End Function

End Class

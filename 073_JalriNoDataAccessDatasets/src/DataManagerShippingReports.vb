''' <summary>
''' Builds and runs shipping-report SQL through the inherited GetDataTable, with "-1" meaning no
''' filter for each id list. GetShippingOrdersReport groups qryShippingOrders by the requested
''' columns and moves TrailerNumber and LoadNumber out of the grouping into per-order subqueries.
''' GetFlowersShippedReport sends one batch: CreateTempTableFromFlowersShippedReport declares #temp
''' from the checked column list, and single-product and combo-product rows are inserted into it. A
''' final SELECT then regroups and sorts the merged rows, and the table is dropped. IsDataRowEqual
''' and SortDataTable work on in-memory DataTables, comparing rows and copying a sorted view.
''' </summary>
Public Class DataManagerShippingReports
    Inherits DataManagerCommon

    Public Sub New(ByVal ConnectionString As String)
        ' Passes an empty string as the base constructor's second argument.
        MyBase.New(ConnectionString, "")
    End Sub

    ''' <summary>
    ''' Columns is used as a comma-terminated list such as "Customer,Carrier,": the SUM expressions
    ''' follow it with no separator, and the GROUP BY cuts its last character. WorkTypeId picks the
    ''' date column. DateFrom and DateTo are date strings to which fixed times are appended.
    ''' </summary>
    Public Function GetShippingOrdersReport(ByVal Columns As String, ByVal CustomerIds As String, ByVal SaleTypeIds As String, ByVal CarrierIds As String, ByVal ConsolidationPointIds As String, ByVal WorkTypeId As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal SortBy As String, ByVal SortMode As String, Optional ByVal IsMultiStoreOrder As String = "-1") As DataTable
        Dim sql As String
        Dim DateColumn As String
        Dim TrailerNumberCol As String = Nothing
        Dim isTrailerNumber As Boolean = False
        Dim LoadNumberCol As String = Nothing
        Dim isLoadNumber As Boolean = False
        ' TrailerNumber is taken out of the grouped columns because its value comes from a
        ' subquery. The first Replace handles it in a middle or last position, and the second
        ' handles it when it leads: "TrailerNumber,Customer," contains no ",TrailerNumber", so the
        ' second Replace leaves "Customer,".
        If Columns.Contains("TrailerNumber") Then
            Columns = Columns.Replace(",TrailerNumber", String.Empty)
            If Columns.Contains("TrailerNumber,") Then
                Columns = Columns.Replace("TrailerNumber,", String.Empty)
            End If
            ' The subquery reads OrderNumber outside any aggregate, so OrderNumber has to be among
            ' the GROUP BY columns, which is why it is appended further down.
            TrailerNumberCol = "  ,(SELECT TOP(1)TrailerNumber FROM [dbo].[GetTrailerLoadNumber](OrderNumber))TrailerNumber"
            isTrailerNumber = True
        End If
        ' Uses the same removal as for TrailerNumber. Both may be requested, and each adds its own
        ' subquery.
        If Columns.Contains("LoadNumber") Then
            Columns = Columns.Replace(",LoadNumber", String.Empty)
            If Columns.Contains("LoadNumber,") Then
                Columns = Columns.Replace("LoadNumber,", String.Empty)
            End If
            LoadNumberCol = "  ,(SELECT TOP(1)LoadNumber FROM [dbo].[GetTrailerLoadNumber](OrderNumber))LoadNumber"
            isLoadNumber = True
        End If
        ' WorkTypeId 0 filters on DueDate; every other value filters on ConsolidationDate.
        If WorkTypeId = 0 Then
            DateColumn = "DueDate"
        Else
            DateColumn = "ConsolidationDate"
        End If


        ' SqlName is passed as the pattern for the column list, and the third argument labels the
        ' parameter being checked.
        sql = "SELECT " & CheckedList(Columns, SqlName, "Columns")

        sql += " SUM(Boxes) AS Boxes, SUM(Pallets) AS Pallets, SUM(Cube) AS Cube "
        If isTrailerNumber Then
            sql += TrailerNumberCol
        End If
        If isLoadNumber Then
            sql += LoadNumberCol
        End If
        sql += " FROM qryShippingOrders "
        ' Single quotes in the date strings are doubled before quoting. The range runs from the
        ' From day at 00:00 through the To day at 23:59 inclusive.
        sql += " WHERE (" & DateColumn & " >= '" & Replace(DateFrom, "'", "''") & " 00:00') AND (" & DateColumn & " <= '" & Replace(DateTo, "'", "''") & " 23:59') "

        If CustomerIds <> "-1" Then
            sql += " AND CustomerId IN (" & CheckedList(CustomerIds, "-?\d+", "CustomerIds") & ") "
        End If
        If SaleTypeIds <> "-1" Then
            sql += " AND SaleTypeId IN (" & CheckedList(SaleTypeIds, "-?\d+", "SaleTypeIds") & ") "
        End If
        If CarrierIds <> "-1" Then
            sql += " AND CarrierId IN (" & CheckedList(CarrierIds, "-?\d+", "CarrierIds") & ") "
        End If
        If ConsolidationPointIds <> "-1" Then
            sql += " AND ConsolidationPointId IN (" & CheckedList(ConsolidationPointIds, "-?\d+", "ConsolidationPointIds") & ") "
        End If

        ' The optional IsMultiStoreOrder filter is skipped both at its default "-1" and when the
        ' value is empty.
        If IsMultiStoreOrder <> "-1" AndAlso IsMultiStoreOrder <> String.Empty Then
            sql += " AND IsMultiStoreOrder IN (" & CheckedList(IsMultiStoreOrder, "-?\d+", "IsMultiStoreOrder") & ") "
        End If
        ' VB compares a Nothing string as equal to String.Empty, so column texts that were never
        ' set fail these tests. OrderNumber is appended, keeping the trailing comma, whenever a
        ' trailer subquery is used. It is also appended when a load subquery is used and
        ' OrderNumber is not already listed.
        If TrailerNumberCol <> String.Empty OrElse (LoadNumberCol <> String.Empty AndAlso Not Columns.Contains("OrderNumber")) Then
            Columns += "OrderNumber,"
        End If
        ' With no grouping columns left, the SELECT holds only the sums, returns a single row, and
        ' no GROUP BY is written. Otherwise the trailing comma is cut, so "Customer,OrderNumber,"
        ' becomes GROUP BY Customer,OrderNumber.
        If Columns.Length > 0 Then
            sql += " Group BY " + Columns.Substring(0, Columns.Length - 1)
        End If
        ' SortBy may carry its own ASC or DESC after the name, and SortMode is appended after it.
        sql += " ORDER BY " & CheckedList(SortBy, SqlName & "(\s+(ASC|DESC))?", "SortBy") & " " & CheckedList(SortMode, "ASC|DESC", "SortMode")
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Builds a CREATE TABLE #temp statement with one typed column per item of the comma-split
    ''' list, kept in list order. The INSERT ... SELECT that fills #temp names no target columns and
    ''' so matches by position. Items are tested against the names in sequence and the first match
    ''' wins; an item matching no name adds no definition.
    ''' </summary>
    Private Function CreateTempTableFromFlowersShippedReport(ByVal Columns As String) As String
        Dim CreateTemp As String = "CREATE TABLE #temp ("
        Dim ColsArray() As String = Columns.Split(","c)
        For I As Integer = 0 To ColsArray.Length - 1
            ' Most tests look for the name followed by a space, so an item holding the bare name
            ' with nothing after it does not match. Only OrderShipmentLineBoxes and StemsShipped
            ' are tested without the space.
            If ColsArray(I).Contains("InvoiceId ") Then
                CreateTemp += "InvoiceId int,"
            Else
                If ColsArray(I).Contains("PONumber ") Then
                    CreateTemp += "PONumber varchar(50),"
                Else
                    If ColsArray(I).Contains("ExternalSequenceNumber ") Then
                        CreateTemp += "ExternalSequenceNumber int,"
                    Else
                        If ColsArray(I).Contains("SaleType ") Then
                            CreateTemp += "SaleType varchar(20),"
                        Else
                            If ColsArray(I).Contains("CustomerGroup ") Then
                                CreateTemp += "CustomerGroup  char(50),"
                            Else
                                ' StartsWith is used instead of Contains because "FinalCustomer "
                                ' also contains "Customer ". An item beginning "CustomerGroup "
                                ' has already been caught by the earlier test.
                                If ColsArray(I).StartsWith("Customer ", StringComparison.Ordinal) Then
                                    CreateTemp += "Customer varchar(150),"
                                Else
                                    If ColsArray(I).Contains("CustomerSubGroup ") Then
                                        CreateTemp += "CustomerSubGroup varchar(150),"
                                    Else
                                        If ColsArray(I).Contains("FinalCustomer ") Then
                                            CreateTemp += "FinalCustomer varchar(150),"
                                        Else
                                            If ColsArray(I).Contains("Carrier ") Then
                                                CreateTemp += "Carrier char(30),"
                                            Else
                                                If ColsArray(I).Contains("ShipmentWeek ") Then
                                                    CreateTemp += "ShipmentWeek int,"
                                                Else
                                                    If ColsArray(I).Contains("ShipmentYear ") Then
                                                        CreateTemp += "ShipmentYear int,"
                                                    Else
                                                        If ColsArray(I).Contains("DueDate ") Then
                                                            CreateTemp += "DueDate smalldatetime,"
                                                        Else
                                                            If ColsArray(I).Contains("ShipmentDate ") Then
                                                                CreateTemp += "ShipmentDate smalldatetime,"
                                                            Else
                                                                If ColsArray(I).Contains("ShipmentName ") Then
                                                                    CreateTemp += "ShipmentName varchar(50),"
                                                                Else
                                                                    If ColsArray(I).Contains("VendorCode ") Then
                                                                        CreateTemp += "VendorCode  char(20),"
                                                                    Else
                                                                        If ColsArray(I).Contains("ProductType ") Then
                                                                            CreateTemp += "ProductType  varchar(15),"
                                                                        Else
                                                                            If ColsArray(I).Contains("RecipeId ") Then
                                                                                CreateTemp += "RecipeId  int,"
                                                                            Else
                                                                                If ColsArray(I).Contains("ProductName ") Then
                                                                                    CreateTemp += "ProductName  varchar(100),"
                                                                                Else
                                                                                    If ColsArray(I).Contains("BoxCode ") Then
                                                                                        CreateTemp += "BoxCode char(10),"
                                                                                    Else
                                                                                        If ColsArray(I).Contains("Slot ") Then
                                                                                            CreateTemp += "Slot  char(30),"
                                                                                        Else
                                                                                            If ColsArray(I).Contains("SleeveCode ") Then
                                                                                                CreateTemp += "SleeveCode varchar(10),"
                                                                                            Else
                                                                                                If ColsArray(I).Contains("Flower ") Then
                                                                                                    CreateTemp += "Flower  char(50),"
                                                                                                Else
                                                                                                    If ColsArray(I).Contains("Grade ") Then
                                                                                                        CreateTemp += "Grade  char(50),"
                                                                                                    Else
                                                                                                        If ColsArray(I).Contains("Color ") Then
                                                                                                            CreateTemp += "Color  char(50),"
                                                                                                        Else
                                                                                                            If ColsArray(I).Contains("Variety ") Then
                                                                                                                CreateTemp += "Variety  varchar(100),"
                                                                                                            Else
                                                                                                                If ColsArray(I).Contains("OrderShipmentLineBoxes") Then
                                                                                                                    CreateTemp += "OrderShipmentLineBoxes int,"
                                                                                                                Else
                                                                                                                    If ColsArray(I).Contains("StemsShipped") Then
                                                                                                                        CreateTemp += "StemsShipped decimal (18,2),"
                                                                                                                    Else

                                                                                                                    End If
                                                                                                                End If
                                                                                                            End If
                                                                                                        End If
                                                                                                    End If
                                                                                                End If
                                                                                            End If
                                                                                        End If
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Cuts the comma after the last definition and closes the column list.
        CreateTemp = CreateTemp.Substring(0, CreateTemp.Length - 1) + ")"
        Return CreateTemp

    End Function

    ''' <summary>
    ''' Fills #temp in one batch, first from qrySingleProductFlowersShipped and then from
    ''' qryComboProductFlowersShipped with the same filters. It then regroups the temp rows, so a
    ''' key shipped both ways comes back as a single row. Columns sets the select list and
    ''' GroupByColumns the grouping used in all three SELECTs. The CompanyId filter is always
    ''' applied.
    ''' </summary>
    Public Function GetFlowersShippedReport(ByVal CompanyId As Integer, ByVal Columns As String, ByVal GroupByColumns As String, ByVal CustomerGroupIds As String, ByVal Customers As String, ByVal FinalCustomerSubGroupIds As String,
                                            ByVal FinalCustomerIds As String, ByVal ProductTypes As String, ByVal FlowerTypes As String, ByVal SaleTypes As String, ByVal DateFrom As String, ByVal DateTo As String,
                                            ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sql As String
        Dim dt As DataTable
        Dim sColumns As String

        ' The pattern admits a name, or a function applied to a name such as SUM(StemsShipped),
        ' each with an optional alias with or without AS. The checked list is reused for the temp
        ' table, both inserts and the final select.
        sColumns = CheckedList(Columns, "(\w+\(\s*" & SqlName & "\s*\)|" & SqlName & ")(\s+(AS\s+)?" & SqlName & ")?", "Columns")
        sql = CreateTempTableFromFlowersShippedReport(sColumns)

        sql = sql & " INSERT INTO #temp SELECT " & sColumns & " FROM qrySingleProductFlowersShipped WHERE CompanyId = " & CompanyId.ToString()

        ' DateFrom always sets a lower bound; an empty DateTo leaves the upper end open.
        sql = sql & " AND ShipmentDate >= '" & Replace(DateFrom, "'", "''") & " 00:00'"
        If DateTo <> "" Then
            sql = sql & " AND ShipmentDate <= '" & Replace(DateTo, "'", "''") & " 23:59'"
        End If
        If CDbl(CustomerGroupIds) <> -1 Then
            sql = sql & " AND GroupId IN ( " & CheckedList(CustomerGroupIds, "-?\d+", "CustomerGroupIds") & " ) "
        End If
        If Customers <> "-1" Then
            sql = sql & " AND CustomerId IN (" & CheckedList(Customers, "-?\d+", "Customers") & ")"
        End If
        If ProductTypes <> "-1" Then
            sql = sql & " AND ProductId IN (" & CheckedList(ProductTypes, "-?\d+", "ProductTypes") & ")"
        End If
        If FlowerTypes <> "-1" Then
            sql = sql & " AND TypeId IN (" & CheckedList(FlowerTypes, "-?\d+", "FlowerTypes") & ")"
        End If
        If SaleTypes <> "-1" Then
            sql = sql & " AND SaleTypeId IN (" & CheckedList(SaleTypes, "-?\d+", "SaleTypes") & ")"
        End If
        If FinalCustomerSubGroupIds <> "-1" Then
            sql = sql & " AND CustomerSubGroupId IN (" & CheckedList(FinalCustomerSubGroupIds, "-?\d+", "FinalCustomerSubGroupIds") & ")"
        End If
        If FinalCustomerIds <> "-1" Then
            sql = sql & " AND FinalCustomerId IN (" & CheckedList(FinalCustomerIds, "-?\d+", "FinalCustomerIds") & ")"
        End If

        ' Every non-aggregated item of sColumns has to appear in GroupByColumns for the grouped
        ' SELECT to be valid.
        sql = sql & " GROUP BY " & CheckedList(GroupByColumns, SqlName, "GroupByColumns")

        ' The combo query reuses the lists checked in the single-product query above.
        sql = sql & " INSERT INTO #temp SELECT " & sColumns

        sql = sql & " FROM qryComboProductFlowersShipped WHERE CompanyId = " & CompanyId.ToString()

        sql = sql & " AND ShipmentDate >= '" & Replace(DateFrom, "'", "''") & " 00:00'"
        If DateTo <> "" Then
            sql = sql & " AND ShipmentDate <= '" & Replace(DateTo, "'", "''") & " 23:59'"
        End If
        If CDbl(CustomerGroupIds) <> -1 Then
            sql = sql & " AND GroupId IN ( " & CustomerGroupIds.ToString() & " ) "
        End If
        If Customers <> "-1" Then
            sql = sql & " AND CustomerId IN (" & Customers & ")"
        End If
        If ProductTypes <> "-1" Then
            sql = sql & " AND ProductId IN (" & ProductTypes & ")"
        End If
        If FlowerTypes <> "-1" Then
            sql = sql & " AND TypeId IN (" & FlowerTypes & ")"
        End If
        If SaleTypes <> "-1" Then
            sql = sql & " AND SaleTypeId IN (" & SaleTypes & ")"
        End If

        If FinalCustomerSubGroupIds <> "-1" Then
            sql = sql & " AND CustomerSubGroupId IN (" & FinalCustomerSubGroupIds & ")"
        End If
        If FinalCustomerIds <> "-1" Then
            sql = sql & " AND FinalCustomerId IN (" & FinalCustomerIds & ")"
        End If

        sql = sql & " GROUP BY " & GroupByColumns
        ' This ORDER BY only orders the rows as they are inserted. The order returned to the
        ' caller is set by the final SELECT.
        sql = sql & " ORDER BY " & CheckedList(SortBy, SqlName & "(\s+(ASC|DESC))?", "SortBy") & " " & CheckedList(SortMode, "ASC|DESC", "SortMode")

        ' Regrouping merges the partial totals of both views. If sColumns holds SUM(StemsShipped)
        ' AS StemsShipped, a key with 120 stems from single products and 30 from combos returns
        ' 150. The alias must match the temp column name for the outer SUM to find it.
        sql = sql & " SELECT " & sColumns & " FROM #temp "
        sql = sql & " GROUP BY " & GroupByColumns
        sql = sql & " ORDER BY " & SortBy & " " & SortMode
        ' Dropping #temp at the end of the batch frees the name for the next call on the same
        ' connection.
        sql = sql & " DROP TABLE #temp "

        ' The INSERT statements return no rows, so the only result set of the batch is the final
        ' SELECT. The value 900 goes to GetDataTable as its second argument.
        dt = GetDataTable(sql, 900)

        Return dt

    End Function

    ''' <summary>
    ''' Compares two rows column by column over dcs, reading each column by name from both rows and
    ''' skipping the column named NotCompare. The first difference returns False. Two DBNull values
    ''' count as equal, and a DBNull in dr1 against a value in dr2 counts as different.
    ''' </summary>
    Private Function IsDataRowEqual(ByVal dr1 As DataRow, ByVal dr2 As DataRow, ByVal dcs As DataColumnCollection, ByVal NotCompare As String) As Boolean
        Dim dc As DataColumn
        Dim col As String
        Dim obj1, obj2 As Object
        For Each dc In dcs
            col = dc.ColumnName
            obj1 = dr1(col)
            obj2 = dr2(col)
            If col <> NotCompare Then
                If obj1 IsNot DBNull.Value Then
                    ' The two values are typed Object, so this comparison is late-bound and uses
                    ' their runtime types.
                    If obj1 <> obj2 Then
                        Return False
                    End If
                Else
                    If obj1 Is DBNull.Value AndAlso Not obj2 Is DBNull.Value Then
                        Return False
                    End If
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns a copy of objDt with its rows in the order given by SortBy and SortMode. The two are
    ''' joined with a space into the DataView sort expression, for example "Customer DESC".
    ''' </summary>
    Private Function SortDataTable(ByVal objDt As DataTable, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim objDv As New DataView(objDt)
        Dim objRow As DataRowView
        Dim objDc As DataColumn
        Dim objNewDr As DataRow
        Dim k As Integer

        objDv.Sort = SortBy + " " + SortMode
        Dim objNewDt As New DataTable

        ' objDv.Table is objDt itself, so the column count read here matches every row the view
        ' yields.
        Dim objResultDt As DataTable = objDv.Table
        Dim ColCount As Integer = objResultDt.Columns.Count

        For Each objDc In objResultDt.Columns
            ' Columns.Add with only a name creates String columns, so the copy holds every value
            ' as text, and later sorts or comparisons on it are textual.
            objNewDt.Columns.Add(objDc.ColumnName)
        Next


        For Each objRow In objDv

            objNewDr = objNewDt.NewRow()

            For k = 0 To ColCount - 1
                ' Values are copied by position, which relies on the new columns having been added
                ' in source order.
                objNewDr(k) = objRow(k)
            Next
            objNewDt.Rows.Add(objNewDr)

        Next

        Return objNewDt

    End Function


End Class

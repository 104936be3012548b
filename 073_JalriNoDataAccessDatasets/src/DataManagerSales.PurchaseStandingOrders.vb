Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Writes the UPC-related columns of one order line from the first row of dt and ignores any
    ''' further rows. An empty table makes dt.Rows(0) throw before anything is written. The row must
    ''' supply all ten named columns. DBNull values go through AddWithValue and are stored as NULL.
    ''' </summary>
    Public Sub ChangeUPCOrderLine(dt As DataTable)

        Dim sSQL As String
        Dim sqlConn As New SqlClient.SqlConnection(ConnectionString)
        Dim sqlCmd As New SqlClient.SqlCommand()

        Try

            sqlConn.Open()
            sqlCmd.Connection = sqlConn
            sqlCmd.CommandType = CommandType.Text
            ' The SET list and the parameters below must stay paired by name. Adding a column
            ' means adding both its clause and its AddWithValue call.
            sSQL = "UPDATE tblOrderLines SET "
            sSQL += "UPCName = @UPCName,"
            sSQL += "UPC = @UPC,"
            sSQL += "PullDate = @PullDate,"
            sSQL += "RetailPrice = @RetailPrice,"
            sSQL += "Pack = @Pack,"
            sSQL += "UPCBox = @UPCBox,"

            sSQL += "RetailPriceBox = @RetailPriceBox,"
            sSQL += "PullDateBox = @PullDateBox"

            ' The row is matched on both OrderId and LineId. A LineId under a different OrderId
            ' updates nothing, and ExecuteNonQuery's row count is not checked, so that case is
            ' silent.
            sSQL += " WHERE OrderId = @OrderId"
            sSQL += " AND LineId = @LineId"

            sqlCmd.CommandText = sSQL
            sqlCmd.Parameters.AddWithValue("@UPCName", dt.Rows(0)("UPCName"))
            sqlCmd.Parameters.AddWithValue("@UPC", dt.Rows(0)("UPC"))
            sqlCmd.Parameters.AddWithValue("@PullDate", dt.Rows(0)("PullDate"))
            sqlCmd.Parameters.AddWithValue("@RetailPrice", dt.Rows(0)("RetailPrice"))
            sqlCmd.Parameters.AddWithValue("@Pack", dt.Rows(0)("Pack"))
            sqlCmd.Parameters.AddWithValue("@UPCBox", dt.Rows(0)("UPCBox"))
            sqlCmd.Parameters.AddWithValue("@RetailPriceBox", dt.Rows(0)("RetailPriceBox"))
            sqlCmd.Parameters.AddWithValue("@PullDateBox", dt.Rows(0)("PullDateBox"))
            sqlCmd.Parameters.AddWithValue("@OrderId", dt.Rows(0)("OrderId"))
            sqlCmd.Parameters.AddWithValue("@LineId", dt.Rows(0)("LineId"))

            sqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex

        Finally
            ' Runs on success and on error, so the connection opened above is always closed before
            ' the command and connection are disposed.
            sqlConn.Close()
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Picks which barcode to return for an order line. IsCombo decides whether UPCBox is
    ''' considered at all, and FirstUPCBox decides whether UPCBox or UPC is tried first. Returns
    ''' Nothing when the line does not exist or no usable value is found.
    ''' </summary>
    Public Function GetUPCFromOrderLine(ByVal LineId As Integer, ByVal FirstUPCBox As Boolean) As String

        Dim sSql As String
        Dim sqlConn As New SqlClient.SqlConnection(ConnectionString)
        Dim sqlCmd As SqlClient.SqlCommand
        Dim rs As SqlClient.SqlDataReader
        Dim UPC As String

        Try
            sqlConn.Open()

            sSql = "SELECT UPC,UPCBox,IsCombo FROM tblOrderLines"
            sSql = sSql + " WHERE LineId = " + LineId.ToString
            sqlCmd = New SqlClient.SqlCommand(sSql, sqlConn)
            rs = sqlCmd.ExecuteReader()
            ' When no row matches LineId, this block is skipped and UPC keeps its initial Nothing.
            If rs.Read Then
                If FirstUPCBox Then
                    ' Combo line with UPCBox preferred. UPCBox is returned as stored, without
                    ' trimming, and UPC is only a fallback.
                    If rs("IsCombo") = 1 Then
                        'UPCBox
                        If rs("UPCBox") IsNot System.DBNull.Value Then
                            UPC = rs("UPCBox")

                        ElseIf rs("UPC") IsNot System.DBNull.Value Then
                            ' Only the first 12 characters of UPC are used. A value shorter than
                            ' 12 characters makes Substring throw, and the Catch rethrows it.
                            UPC = rs("UPC").ToString().Substring(0, 12).Trim
                            ' Catches UPCs padded with trailing spaces. For example, "12345"
                            ' padded to 12 trims to length 5 and becomes Nothing, while
                            ' "012345678905" is kept.
                            If UPC.Length < 12 Then
                                UPC = Nothing
                            End If
                        Else
                            UPC = Nothing
                        End If
                    Else
                        'UPC
                        If rs("UPC") IsNot System.DBNull.Value Then
                            UPC = rs("UPC").ToString().Substring(0, 12).Trim
                            If UPC.Length < 12 Then
                                UPC = Nothing
                            End If
                        Else
                            UPC = Nothing
                        End If
                    End If
                Else
                    ' Combo line with UPC preferred. If UPC is present but too short after
                    ' trimming, the result is Nothing; it does not fall back to UPCBox.
                    If rs("IsCombo") = 1 Then
                        'UPC
                        If rs("UPC") IsNot System.DBNull.Value Then
                            UPC = rs("UPC").ToString().Substring(0, 12).Trim
                            If UPC.Length < 12 Then
                                UPC = Nothing
                            End If
                        ElseIf rs("UPCBox") IsNot System.DBNull.Value Then
                            UPC = rs("UPCBox")
                        Else
                            UPC = Nothing
                        End If
                    Else
                        If rs("UPC") IsNot System.DBNull.Value Then
                            UPC = rs("UPC").ToString().Substring(0, 12).Trim
                            If UPC.Length < 12 Then
                                UPC = Nothing
                            End If
                        Else

                            UPC = Nothing
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' rs stays Nothing if Open or ExecuteReader failed, so it is checked before closing.
            ' The reader is closed before the connection it reads from.
            If Not rs Is Nothing AndAlso Not rs.IsClosed Then
                rs.Close()
                rs.Dispose()
            End If
            sqlConn.Close()
            If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try
        Return UPC

    End Function

    ''' <summary>
    ''' Id is read as an OrderId when ByOrderId is True, and otherwise as a LineId whose order is
    ''' looked up first.
    ''' </summary>
    Public Function IsMultiStoreOrder(ByVal Id As Integer, ByVal ByOrderId As Boolean) As Boolean

        Dim sqlConn As New SqlClient.SqlConnection(ConnectionString)
        Dim sSqlCmd As New SqlClient.SqlCommand
        Dim rs As IDataReader
        Dim sSQL As String = ""
        Dim bIsMultiStoreOrder As Boolean = False

        Try
            sqlConn.Open()
            If ByOrderId Then
                sSQL = " SELECT IsMultiStoreOrder FROM tblOrders WHERE OrderId = " + Id.ToString
            Else
                ' The subquery maps the line to its OrderId. An unknown LineId yields no row, and
                ' the method returns False.
                sSQL = " SELECT IsMultiStoreOrder FROM tblOrders WHERE OrderId = (SELECT TOP 1 OrderId FROM tblOrderLines WHERE LineId = " + Id.ToString + ")"
            End If
            sSqlCmd.CommandText = sSQL
            sSqlCmd.Connection = sqlConn

            rs = sSqlCmd.ExecuteReader

            If Not rs.Read Then
                bIsMultiStoreOrder = False
            Else
                ' Assumes the column is not NULL; CType of DBNull to Boolean throws, and the Catch
                ' rethrows it.
                bIsMultiStoreOrder = CType(rs.Item("IsMultiStoreOrder"), Boolean)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If Not rs Is Nothing AndAlso Not rs.IsClosed Then
                rs.Close()
                rs.Dispose()
            End If
            sqlConn.Close()
            sqlConn.Dispose()
            sSqlCmd.Dispose()
        End Try

        Return bIsMultiStoreOrder

    End Function

    ''' <summary>
    ''' Treats the pair OrderId/StoreId as a key. It returns the single matching row, Nothing when
    ''' there is none, and raises an error naming both ids when there are duplicates.
    ''' </summary>
    Public Function GetStoreOrderHeader(ByVal OrderId As Integer, ByVal StoreId As Integer) As DataRow

        Dim sSQL As String
        Dim dt As DataTable

        sSQL = " SELECT * FROM tblStoreOrders " &
        " WHERE OrderId = " + OrderId.ToString &
        " AND StoreId = " + StoreId.ToString
        dt = GetDataTable(sSQL)
        If dt.Rows.Count = 0 Then
            Return Nothing
        ElseIf dt.Rows.Count = 1 Then
            Return dt.Rows(0)
        Else
            Throw New Exception("There is more than one store order for OrderID = '" + OrderId.ToString + "' StoreID = '" + StoreId.ToString + "'")
        End If

    End Function


    ''' <summary>
    ''' Free-text search over standing orders. SearchText is matched as a substring of the id,
    ''' vendor name, reference, creator, country name and country code.
    ''' </summary>
    Public Function GetPurchaseStandingOrders(ByVal SearchText As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sSQL As String
        ' Doubling single quotes keeps SearchText inside the SQL string literals below. An empty
        ' SearchText gives LIKE '%%', which matches every row the joins return.
        SearchText = Replace(SearchText, "'", "''")
        ' All joins are inner, so only orders whose vendor has a state with a country are listed.
        sSQL = _
          " SELECT  tblFlowerPurchaseStandingOrders.*, tblVendors.Name AS Vendor, tblStates.Name AS State, " & _
          " tblCountries.Name AS Country " & _
          " FROM dbo.tblStates INNER JOIN " & _
          " dbo.tblVendors ON dbo.tblStates.StateId = dbo.tblVendors.StateId INNER JOIN " & _
          " dbo.tblCountries ON dbo.tblStates.CountryId = dbo.tblCountries.CountryId INNER JOIN " & _
          " dbo.tblFlowerPurchaseStandingOrders ON dbo.tblVendors.VendorId = dbo.tblFlowerPurchaseStandingOrders.VendorId " & _
          " WHERE ( " & _
            " CONVERT(nvarchar(20), FlowerPurchaseStandingOrderId) LIKE '%" + SearchText + "%' OR " & _
            " tblVendors.Name LIKE '%" + SearchText + "%' OR " & _
            " tblFlowerPurchaseStandingOrders.Reference LIKE '%" + SearchText + "%' OR " & _
            " tblFlowerPurchaseStandingOrders.CreatedBy LIKE '%" + SearchText + "%' OR " & _
            " tblCountries.Name LIKE '%" + SearchText + "%' OR " & _
            " tblCountries.Code LIKE '%" + SearchText + "%')" & _
          OrderByClause(SortBy, SortMode)
        Return GetDataTable(sSQL)
    End Function

    ''' <summary>
    ''' Filtered listing of standing orders. A value of -1 for VendorId, CountryId, POType or
    ''' WeekDays turns that filter off. A date filter is built only when DateFrom is set and no
    ''' weekday filter is requested, so the two are never combined.
    ''' </summary>
    Public Function GetPurchaseStandingOrders(ByVal CompanyId As Integer, ByVal VendorId As Integer, ByVal CountryId As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal IsActive As Boolean?, POType As Enums.POTypes, WeekDays As String, ByVal FilterDate As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim DateFilter As String
        Dim sSQL As String
        DateFrom = Replace(DateFrom, "'", "''")
        DateTo = Replace(DateTo, "'", "''")
        ' Date strings are assumed to hold only a date. " 00:00" and " 23:59" are appended so that
        ' DateFrom starts its day and DateTo covers its day.
        If DateFrom <> "" And WeekDays = "-1" Then
            If FilterDate = "StartDate" Then
                DateFilter = " (StartDate >='" + DateFrom + " 00:00' "
                If DateTo <> "" Then
                    DateFilter += " AND StartDate <='" + DateTo + " 23:59')"
                Else
                    DateFilter += ") "
                End If
            ElseIf FilterDate = "EndDate" Then
                DateFilter = " (EndDate >='" + DateFrom + " 00:00' "
                If DateTo <> "" Then
                    DateFilter += " AND EndDate <='" + DateTo + " 23:59')"
                Else
                    DateFilter += ") "
                End If
            ElseIf FilterDate = "Active" OrElse (FilterDate = "Both" AndAlso DateTo = "") Then
                DateFilter = " ('" + DateFrom + " 00:00' <= EndDate" + If(DateTo <> "", " AND '" + DateTo + " 23:59' >= startDate", "") + ") "
            ElseIf FilterDate = "Both" Then
                DateFilter = " ((StartDate >='" + DateFrom + " 00:00'  AND EndDate >= '" + DateTo + " 23:59' AND StartDate <= '" + DateTo + " 23:59' AND EndDate >= '" + DateFrom + " 00:00' ) OR "
                DateFilter += " (StartDate <= '" + DateFrom + " 00:00' AND EndDate >= '" + DateTo + " 23:59' AND StartDate <= '" + DateTo + " 23:59' AND EndDate >= '" + DateFrom + " 00:00') OR "
                DateFilter += " (StartDate <= '" + DateFrom + " 00:00' AND EndDate <= '" + DateTo + " 23:59' AND StartDate <= '" + DateTo + " 23:59' AND EndDate >= '" + DateFrom + " 00:00') OR "
                DateFilter += " (StartDate >= '" + DateFrom + " 00:00' AND EndDate <= '" + DateTo + " 23:59' AND StartDate <= '" + DateTo + " 23:59' AND EndDate >= '" + DateFrom + " 00:00'))"
            End If
        Else
            ' A FilterDate outside the handled values leaves DateFilter as Nothing. VB compares
            ' Nothing equal to "", so no date condition is added in that case either.
            DateFilter = ""
        End If

        ' The outer joins keep every standing order even without a vendor, state or country; those
        ' columns then come back NULL. A CountryId filter still drops such orders, because their
        ' country is NULL.
        sSQL = _
            " SELECT  tblFlowerPurchaseStandingOrders.FlowerPurchaseStandingOrderId, tblFlowerPurchaseStandingOrders.VendorId, " & _
            " tblFlowerPurchaseStandingOrders.Reference, tblFlowerPurchaseStandingOrders.POType, tblFlowerPurchaseStandingOrders.Comments, " & _
            "    tblFlowerPurchaseStandingOrders.StartDate, tblFlowerPurchaseStandingOrders.EndDate, tblFlowerPurchaseStandingOrders.IsActive, " & _
            "    tblFlowerPurchaseStandingOrders.CreatedBy, tblFlowerPurchaseStandingOrders.DateCreated, tblFlowerPurchaseStandingOrders.ModifiedBy, " & _
            "    tblFlowerPurchaseStandingOrders.DateModified, tblFlowerPurchaseStandingOrders.RelatedOrderId, " & _
            "    tblFlowerPurchaseStandingOrders.SentByCompanyId, tblFlowerPurchaseStandingOrders.SentToCompanyId, " & _
            "    tblFlowerPurchaseStandingOrders.DateTransferred, tblVendors.Name AS Vendor, tblStates.Name AS State, tblCountries.Name AS Country  " & _
            " FROM  tblStates RIGHT OUTER JOIN " & _
            "    tblVendors ON tblStates.StateId = tblVendors.StateId LEFT OUTER JOIN " & _
            "    tblCountries ON tblStates.CountryId = tblCountries.CountryId RIGHT OUTER JOIN " & _
            "    tblFlowerPurchaseStandingOrders ON tblVendors.VendorId = tblFlowerPurchaseStandingOrders.VendorId " & _
            " WHERE  tblFlowerPurchaseStandingOrders.IsActive = " + FormatSQLString(IsActive) + _
                    IIf(VendorId <> -1, " AND tblFlowerPurchaseStandingOrders.VendorId = " + VendorId.ToString, "") + _
                    IIf(CountryId <> -1, " AND tblCountries.CountryId = " + CountryId.ToString, "") + _
                    IIf(POType <> -1, " AND tblFlowerPurchaseStandingOrders.POType = " + FormatSQLString(POType), "") + _
                  IIf(DateFilter <> "", " AND" + DateFilter, "")

        ' Keeps an order when at least one of its linked weekdays is in the list. An order with no
        ' weekday rows is dropped.
        If WeekDays <> "-1" Then
            sSQL &= " AND EXISTS(SELECT * FROM tblFlowerPurchaseStandingOrdersAndWeekDays " & _
" WHERE  tblFlowerPurchaseStandingOrdersAndWeekDays.FlowerPurchaseStandingOrderId = tblFlowerPurchaseStandingOrders.FlowerPurchaseStandingOrderId AND " & _
" tblFlowerPurchaseStandingOrdersAndWeekDays.WeekDay IN (" + IdList(WeekDays) + "))"
        End If

        ' The sort clause must come last, after every WHERE condition, including the weekday
        ' EXISTS.
        sSQL += OrderByClause(SortBy, SortMode)

        Return GetDataTable(sSQL)
    End Function

    ''' <summary>
    ''' Returns every weekday link row for the standing order, or an empty table when there are
    ''' none.
    ''' </summary>
    Public Function GetPurchaseStandingOrderWeekDays(ByVal PurchaseStandingOrderId As Integer) As DataTable
        Dim sSQL As String
        sSQL = "SELECT * FROM tblFlowerPurchaseStandingOrdersAndWeekDays WHERE FlowerPurchaseStandingOrderId = " + PurchaseStandingOrderId.ToString
        Return GetDataTable(sSQL)
    End Function

    ''' <summary>
    ''' Flower lines of a standing order, each with a display name and its box equivalence. Passing
    ''' DayOfWeek adds a leading Boxes column holding that day's total.
    ''' </summary>
    Public Function GetFlowerPurchaseStandingOrderLines(ByVal PurchaseStandingOrderId As Integer, ByVal DayOfWeek As Integer?) As DataTable
        Dim sSQL As String
        Dim sBox As String = ""
        If DayOfWeek.HasValue Then
            ' The correlated SUM is NULL for a line with no rows for that day, not zero.
            sBox = "(SELECT SUM(Boxes) FROM tblFlowerPurchaseStandingOrderLinesAndDays WHERE PurchaseStandingOrderLineId = tblFlowerPurchaseStandingOrderLines.PurchaseStandingOrderLineId AND [DayOfWeek] = " + DayOfWeek.Value.ToString + ") AS Boxes,"
        End If
        ' The display name concatenates with +, so a NULL grade or variety makes the whole Name
        ' NULL under SQL Server's default null handling. Hyphens are then stripped from the
        ' result. Grade and Variety are shown as '-' when NULL, and the constant POType marks
        ' these rows as flower lines.
        sSQL = " SELECT " + sBox + " tblFlowerPurchaseStandingOrderLines.*, REPLACE(RTRIM(tblFlowerTypes.Name) + ' ' + RTRIM(tblFlowerGrades.Name) + ' ' + RTRIM(tblFlowerColors.Name) + ' ' + RTRIM(tblFlowers.Variety), '-',  '') AS Name, tblFlowerTypes.Name AS Flower, ISNULL(tblFlowerGrades.Name, '-') AS Grade, tblFlowerColors.Name AS Color, ISNULL(tblFlowers.Variety,  '-') AS Variety, 'Flower' AS POType, tblBoxes.FullEquivalent " & _
        " FROM tblFlowerGrades RIGHT OUTER JOIN " & _
        " tblFlowerPurchaseStandingOrderLines INNER JOIN " & _
        " tblFlowerTypes ON tblFlowerPurchaseStandingOrderLines.TypeId = tblFlowerTypes.TypeId INNER JOIN " & _
        " tblFlowerColors ON tblFlowerPurchaseStandingOrderLines.ColorId = tblFlowerColors.ColorId LEFT OUTER JOIN " & _
        " tblBoxes ON tblFlowerPurchaseStandingOrderLines.BoxCode = tblBoxes.BoxCode ON" & _
        " tblFlowerGrades.GradeId = tblFlowerPurchaseStandingOrderLines.GradeId LEFT OUTER JOIN " & _
        " tblFlowers ON tblFlowerPurchaseStandingOrderLines.VarietyId = tblFlowers.FlowerId " & _
        " WHERE FlowerPurchaseStandingOrderId = " + PurchaseStandingOrderId.ToString
        Return GetDataTable(sSQL)
    End Function


    ''' <summary>
    ''' Product lines of a standing order. DayOfWeek adds the same per-day Boxes total as the flower
    ''' version does.
    ''' </summary>
    Public Function GetProductPurchaseStandingOrderLines(ByVal PurchaseStandingOrderId As Integer, ByVal DayOfWeek As Integer?) As DataTable
        Dim sSQL As String
        Dim sBox As String = ""
        If DayOfWeek.HasValue Then
            sBox = "(SELECT SUM(Boxes) FROM tblProductPurchaseStandingOrderLinesAndDays WHERE PurchaseStandingOrderLineId = tblProductPurchaseStandingOrderLines.PurchaseStandingOrderLineId AND [DayOfWeek] = " + DayOfWeek.Value.ToString + ") AS Boxes,"
        End If
        ' RecipeId holds either a recipe id or a combo id, and IsCombo = 0 selects which table the
        ' name comes from. The inner join to tblBoxes drops lines whose BoxCode has no box.
        sSQL = " SELECT " + sBox + " tblProductPurchaseStandingOrderLines.*, tblBoxes.FullEquivalent, Name = (CASE WHEN tblProductPurchaseStandingOrderLines.IsCombo = 0 THEN " & _
" (SELECT Name FROM tblRecipes WHERE RecipeId = tblProductPurchaseStandingOrderLines.RecipeId) " & _
 " ELSE " & _
 " (SELECT Name FROM tblCombos WHERE ComboId = tblProductPurchaseStandingOrderLines.RecipeId) " & _
 " END) " & _
 " FROM tblProductPurchaseStandingOrderLines INNER JOIN " & _
 " tblBoxes ON tblProductPurchaseStandingOrderLines.BoxCode = tblBoxes.BoxCode " & _
 " WHERE tblProductPurchaseStandingOrderLines.FlowerPurchaseStandingOrderId = " + PurchaseStandingOrderId.ToString
        Return GetDataTable(sSQL)
    End Function


    ''' <summary>
    ''' Product lines for a printed standing order, with vendor contact columns taken from
    ''' qryVendors. Those columns are NULL when the vendor has no match, because of the LEFT JOIN.
    ''' </summary>
    Public Function GetProductPurchasesStandingOrderLinesPDF(ByVal PurchaseStandingOrderId As Integer) As DataTable
        Dim sSql As String


        ' CostProduct is the per-stem cost when CostUnit is 1 and Cost unchanged otherwise.
        ' FullBoxes converts boxes to full-box units: for example, 4 boxes with FullEquivalent 2
        ' gives 2.0. It is NULL when FullEquivalent is not positive.
        sSql = " SELECT  tblProductPurchaseStandingOrderLines.*, tblBoxes.FullEquivalent, dbo.qryVendors.City, " & _
               " dbo.qryVendors.Country, " & _
               " dbo.qryVendors.Name AS Vendor, " & _
               " dbo.tblProductPurchaseStandingOrderLines.Cost / dbo.tblProductPurchaseStandingOrderLines.Stems AS CostByStems, " & _
               " dbo.tblProductPurchaseStandingOrderLines.Comments, dbo.tblProductPurchaseStandingOrderLines.Reference AS LineReference, " & _
               " dbo.qryVendors.Address, dbo.qryVendors.Phone,  " & _
               " (CASE WHEN dbo.tblProductPurchaseStandingOrderLines.CostUnit = 1 THEN dbo.tblProductPurchaseStandingOrderLines.Cost/dbo.tblProductPurchaseStandingOrderLines.Stems ELSE dbo.tblProductPurchaseStandingOrderLines.Cost END) AS CostProduct, " & _
               " (CASE WHEN dbo.tblBoxes.FullEquivalent > 0 THEN CONVERT(float, dbo.tblProductPurchaseStandingOrderLines.Boxes) / CONVERT(float, dbo.tblBoxes.FullEquivalent) ELSE NULL END) AS FullBoxes, " & _
               " Name = (CASE WHEN tblProductPurchaseStandingOrderLines.IsCombo = 0 THEN " & _
               " (SELECT Name FROM tblRecipes WHERE RecipeId = tblProductPurchaseStandingOrderLines.RecipeId) " & _
                " ELSE " & _
                " (SELECT Name FROM tblCombos WHERE ComboId = tblProductPurchaseStandingOrderLines.RecipeId) " & _
                " END) " & _
               " FROM tblProductPurchaseStandingOrderLines INNER JOIN " & _
               " tblBoxes ON tblProductPurchaseStandingOrderLines.BoxCode = tblBoxes.BoxCode " & _
               " INNER JOIN tblFlowerPurchaseStandingOrders ON dbo.tblFlowerPurchaseStandingOrders.FlowerPurchaseStandingOrderId = dbo.tblProductPurchaseStandingOrderLines.FlowerPurchaseStandingOrderId  " & _
               " LEFT JOIN dbo.qryVendors ON dbo.tblFlowerPurchaseStandingOrders.VendorId = dbo.qryVendors.VendorId " & _
               " WHERE tblProductPurchaseStandingOrderLines.FlowerPurchaseStandingOrderId = " + PurchaseStandingOrderId.ToString

        Return GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Returns the Boxes that a sale order line assigns to the store of its order's temporary store
    ''' order. The line's customer row must match the StoreId of a store order flagged IsTemporary.
    ''' </summary>
    Public Function GetSaleOrderLineTemporaryStoreBoxes(ByVal SaleOrderLineId As Integer) As Integer?
        Dim SqlConnection As New SqlClient.SqlConnection(ConnectionString)
        Dim SqlCommand As New SqlClient.SqlCommand()
        Dim TemporaryBoxes As Integer?
        ' The connection is opened outside the Try, so a failure to connect reaches the caller
        ' instead of returning Nothing.
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        SqlCommand.CommandText = " SELECT tblOrderLinesAndCustomers.Boxes " & _
 " FROM tblOrderLines INNER JOIN " & _
 " tblOrderLinesAndCustomers ON tblOrderLines.LineId = tblOrderLinesAndCustomers.LineId INNER JOIN " & _
 " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN " & _
 " tblStoreOrders ON tblOrders.OrderId = tblStoreOrders.OrderId AND tblOrderLinesAndCustomers.CustomerId = tblStoreOrders.StoreId " & _
 " WHERE tblOrderLines.LineId = " + SaleOrderLineId.ToString + " AND tblStoreOrders.IsTemporary = 1 "
        Try
            ' ExecuteScalar gives Nothing when no row matches, which becomes an empty Integer?.
            ' Any error, including a NULL Boxes value that cannot be cast, also yields Nothing, so
            ' callers cannot tell failure from absence.
            TemporaryBoxes = CType(SqlCommand.ExecuteScalar, System.Nullable(Of Integer))
        Catch ex As Exception
            TemporaryBoxes = Nothing
        Finally
            SqlConnection.Close()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
        Return TemporaryBoxes
    End Function

    ''' <summary>
    ''' Saves every row's TemporaryBoxes in one transaction. It returns True only when all rows
    ''' succeed; otherwise everything is rolled back and it returns False without rethrowing. An
    ''' empty table commits nothing and returns True.
    ''' </summary>
    Public Function SaveSaleOrderLineTemporaryStoreBoxes(ByVal dtSaleOrderLinesAndTemporaryStoreBoxes As DataTable) As Boolean
        Dim SqlConnection As New SqlClient.SqlConnection(ConnectionString)
        Dim SqlCommand As New SqlClient.SqlCommand()
        Dim SqlTransaction As SqlClient.SqlTransaction
        Dim SuccessfulSave As Boolean = False

        SqlConnection.Open()
        SqlTransaction = SqlConnection.BeginTransaction
        SqlCommand.Connection = SqlConnection
        SqlCommand.Transaction = SqlTransaction

        Try
            For Each dr As DataRow In dtSaleOrderLinesAndTemporaryStoreBoxes.Rows
                ' The first statement sets the temporary store's share of the line. The CustomerId
                ' subquery must find exactly one temporary store order for the line's order;
                ' otherwise the statement errors and the whole save rolls back.
                SqlCommand.CommandText = " UPDATE tblOrderLinesAndCustomers SET " & _
" Boxes = " + dr("TemporaryBoxes").ToString + _
" WHERE LineId = " + dr("LineId").ToString + " AND CustomerId = ( " & _
" SELECT StoreId FROM tblStoreOrders WHERE OrderId = (SELECT OrderId FROM tblOrderLines WHERE LineId = " + dr("LineId").ToString + ") AND IsTemporary = 1) " & _
" UPDATE tblOrderLines SET Boxes = (SELECT SUM(Boxes) FROM tblOrderLinesAndCustomers WHERE LineId = tblOrderLines.LineId) "
                SqlCommand.CommandText += " WHERE LineId = " + dr("LineId").ToString
                SqlCommand.ExecuteNonQuery()
            Next
            SuccessfulSave = True
            ' SuccessfulSave is set before Commit, but a Commit failure lands in the Catch, which
            ' sets it back to False.
            SqlTransaction.Commit()
        Catch ex As Exception
            SqlTransaction.Rollback()
            SuccessfulSave = False
        Finally
            SqlConnection.Close()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
            SqlTransaction.Dispose()
        End Try
        Return SuccessfulSave
    End Function

    ''' <summary>
    ''' Joins the ids into a comma list; for example, [4, 7] becomes "4,7," and the trailing comma
    ''' is then cut.
    ''' </summary>
    Public Function GetStoreOrderLines(ByVal StoreOrders As List(Of Integer)) As DataTable
        Dim SQL As String
        Dim StoreOrderIds As String = ""
        For Each StoreOrderId As Integer In StoreOrders
            StoreOrderIds += StoreOrderId.ToString + ","
        Next
        If StoreOrderIds.Length > 0 Then
            StoreOrderIds = StoreOrderIds.Substring(0, StoreOrderIds.Length - 1)
        Else
            ' An empty list becomes IN(NULL), which matches no rows, so an empty table comes back
            ' instead of a syntax error.
            StoreOrderIds = "NULL"
        End If

        ' Only store order lines with a positive box count are returned.
        SQL = "SELECT * FROM qryStoreOrderLines WHERE Boxes > 0 AND StoreOrderId IN(" + StoreOrderIds + ")"
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Both the column and the argument are trimmed, so trailing padding on either side does not
    ''' stop a match. With several matches, TOP 1 without ORDER BY returns any one of them. Returns
    ''' Nothing when none match.
    ''' </summary>
    Public Function GetSaleOrderLineByUPCNumber(ByVal UPCNumber As String) As DataRow
        Dim SQL As String
        Dim dtSaleOrderLine As DataTable

        SQL = "SELECT TOP 1 * FROM tblOrderLines WHERE RTRIM(UPC) = " + _
        FormatSQLString(UPCNumber.Trim)
        dtSaleOrderLine = GetDataTable(SQL)
        If dtSaleOrderLine.Rows.Count > 0 Then
            Return dtSaleOrderLine.Rows(0)
        Else
            Return Nothing
        End If


    End Function

    ''' <summary>
    ''' Finds the store's line in the given slot from the most recent order that is already due,
    ''' looking only at lines where that store has a positive price. StorePrice is the
    ''' store-specific price from the customer row.
    ''' </summary>
    Public Function GetSaleOrderLineBySlot(ByVal Slot As String, ByVal StoreId As Integer) As DataRow
        Dim SQL As String
        Dim dtSaleOrderLine As DataTable

        SQL = " SELECT TOP 1  tblOrderLines.*, tblOrderLinesAndCustomers.Price AS StorePrice " &
" FROM tblOrders INNER JOIN " &
" tblStoreOrders ON tblOrders.OrderId = tblStoreOrders.OrderId INNER JOIN " &
" tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId INNER JOIN " &
" tblOrderLinesAndCustomers ON tblOrderLines.LineId = tblOrderLinesAndCustomers.LineId AND " &
" tblStoreOrders.StoreId = tblOrderLinesAndCustomers.CustomerId " &
" WHERE RTRIM(tblOrderLines.Slot) = " + FormatSQLString(Slot.Trim) + " AND tblStoreOrders.StoreId = " + StoreId.ToString + " AND tblOrders.DueDate <= GETDATE() " &
" AND tblOrderLinesAndCustomers.Price > 0 " &
" ORDER BY tblOrders.DueDate DESC "


        dtSaleOrderLine = GetDataTable(SQL, 900)
        ' Only the first row is used; because of ORDER BY DueDate DESC, it is the latest due
        ' order. Returns Nothing when no line qualifies.
        If dtSaleOrderLine.Rows.Count > 0 Then
            Return dtSaleOrderLine.Rows(0)
        Else
            Return Nothing
        End If


    End Function


End Class

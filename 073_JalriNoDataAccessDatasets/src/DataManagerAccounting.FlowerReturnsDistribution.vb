' Closes a month's flower returns in two stages. Returned stems are totalled per flower group
' (type, grade, color, variety), split among vendors by a distribution percentage, and written to
' tblFlowerVendorReturns. Each vendor's share is then spread over that vendor's individual
' purchase order lines, and the result is written to tblFlowerOrderLinesReturns.
' DistributeFlowerReturns drives the chain: SaveFlowerVendorReturns, then
' DistributeFlowerOrderLinesReturns, which ends in SaveFlowerOrderLinesReturns. Every step shares
' the one SqlCommand passed ByRef and overwrites its CommandText, so all work runs on whatever
' connection and transaction the caller set on it.
#Region "Namespaces"
Imports JalriNo.DataAccess
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Data.SqlClient
Imports System.Data
Imports JalriNo.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.Tools.StringExtensions
Imports System.Collections.Generic
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.Edi.DataAccess

#End Region

Partial Public Class DataManagerAccounting
    Inherits DataManagerCommon

#Region "Public Methods"

#Region "Flowers"


    ''' <summary>
    ''' Entry point of the month-end distribution for one closing. The returns to split are the
    ''' tblFlowerReturns rows of AccountingMonthEndClosingId, and the purchases come from orders
    ''' received in Year/Month. VendorIds is a comma-separated list that passes through ToSafeIdList
    ''' before it reaches SQL.
    ''' </summary>
    Public Sub DistributeFlowerReturns(ByVal AccountingMonthEndClosingId As Integer, ByVal Year As Integer, ByVal Month As Integer, ByVal VendorIds As String, ByRef Command As SqlCommand)

        Dim dtPurchases As DataTable = New DataTable
        Dim dtPurchasesToDistribute As DataTable
        Dim dtReturns As DataTable
        Dim dtFlowerVendorReturns As DataTable = GetDataTableStructure("tblFlowerVendorReturns")
        Dim dtFlowerVendorReturnsTemp As DataTable
        Dim drFv As DataRow
        Dim drFlowerVendorReturn() As DataRow

        Dim dtVendors As DataTable

        Dim dtVendorsToDistribute As DataTable
        Dim strSql As String = ""

        Dim Stems As Integer
        Dim StemsTotal As Integer
        Dim StemCost As Single
        Dim StemCostTotal As Single
        Dim Amount As Single
        Dim AmountTotal As Single

        Dim TotalQty As Integer

        Dim Column As String
        Dim list As New List(Of String)
        Dim list2 As New List(Of Integer)

        ' Received stems per line are BoxesReceived * Pack * Stems, and a NULL in any factor
        ' counts as 0. The stems are summed per vendor and flower group. The ordering puts each
        ' flower type's vendors together.
        strSql = " SELECT tblFlowerOrders.VendorId, tblFlowerOrderLines.TypeId AS FlowerTypeId, " & _
          " tblFlowerOrderLines.GradeId AS FlowerGradeId, tblFlowerOrderLines.ColorId AS FlowerColorId, tblFlowerOrderLines.VarietyId AS FlowerVarietyId, " & _
          " SUM(ISNULL(tblFlowerOrderLines.BoxesReceived * tblFlowerOrderLines.Pack * tblFlowerOrderLines.Stems, 0)) AS StemsPurchased, " & _
          " YEAR(tblFlowerOrders.DateReceived) AS Year, MONTH(tblFlowerOrders.DateReceived) AS Month " & _
          " FROM tblFlowerOrderLines INNER JOIN " & _
          " tblFlowerOrders ON tblFlowerOrders.FlowerOrderId = tblFlowerOrderLines.FlowerOrderId " & _
          " WHERE Month(tblFlowerOrders.DateReceived) = " & _
        Month.ToString & " And Year(tblFlowerOrders.DateReceived) = " & _
            Year.ToString & " AND VendorId IN (" & ToSafeIdList(VendorIds) & ")" _
              & " GROUP BY tblFlowerOrders.VendorId, tblFlowerOrderLines.TypeId, tblFlowerOrderLines.GradeId, tblFlowerOrderLines.ColorId, " & _
              " tblFlowerOrderLines.VarietyId, YEAR(tblFlowerOrders.DateReceived), MONTH(tblFlowerOrders.DateReceived)  " & _
              " ORDER BY  FlowerTypeId ASC, FlowerGradeId DESC, FlowerColorId DESC, FlowerVarietyId DESC, VendorId ASC"

        'Obtener listado de vendedores para ciclo en distribución
        list.Add("VendorId")

        ' Obtener sumatoria de flor comprada por grupo y por proveedor
        dtPurchases = GetDataTable(strSql, Command)
        ' Distinct vendor ids taken from the purchase totals. Vendors with no purchases in the
        ' month therefore never take part in the split.
        dtVendors = SystemData.Data.SelectDistinctRows(dtPurchases, list)
        ' The returns to distribute are read from the current closing only, not by date.
        strSql = "SELECT * FROM tblFlowerReturns WHERE AccountingMonthEndClosingId = " & AccountingMonthEndClosingId.ToString
        dtReturns = GetDataTable(strSql, Command)

        ' Obtener vendedores y su parte proporcional de distribución
        dtPurchasesToDistribute = GetPurchasesToDistributeByVendor(dtPurchases, dtReturns, dtVendors)
        ' Each row returned here carries a vendor, a flower group and a PercentageOfDistribution.
        ' The loop below creates one vendor-return row per such row that has matching returns.
        dtVendorsToDistribute = GetVendorsAndPercentageOfDistribution(Year, Month, dtPurchasesToDistribute, dtReturns)
        Dim CriteriaVendorToDistribute As String

        ' Distribuir la flor a pagar por vendedor
        For Each dr As DataRow In dtVendorsToDistribute.Rows
            ' Builds a DataTable.Select filter for the group. A null id becomes IS NULL rather
            ' than being dropped, so null-grade returns match only null-grade vendor rows.
            CriteriaVendorToDistribute = "FlowerTypeId=" & dr("FlowerTypeId").ToString()
            If dr("FlowerGradeId") IsNot DBNull.Value Then
                CriteriaVendorToDistribute = CriteriaVendorToDistribute & " AND FlowerGradeId = " & dr("FlowerGradeId").ToString()
            Else
                CriteriaVendorToDistribute = CriteriaVendorToDistribute & " AND FlowerGradeId IS NULL"
            End If
            If dr("FlowerColorId") IsNot DBNull.Value Then
                CriteriaVendorToDistribute = CriteriaVendorToDistribute & " AND FlowerColorId = " & dr("FlowerColorId").ToString()
            Else
                CriteriaVendorToDistribute = CriteriaVendorToDistribute & " AND FlowerColorId IS NULL"
            End If
            If dr("FlowerVarietyId") IsNot DBNull.Value Then
                CriteriaVendorToDistribute = CriteriaVendorToDistribute & " AND FlowerVarietyId = " & dr("FlowerVarietyId").ToString()
            Else
                CriteriaVendorToDistribute = CriteriaVendorToDistribute & " AND FlowerVarietyId IS NULL"
            End If

            ' With no matching returns for this vendor's group, no vendor-return row is created.
            drFlowerVendorReturn = dtReturns.Select(CriteriaVendorToDistribute)

            If drFlowerVendorReturn.Length > 0 Then
                drFv = dtFlowerVendorReturns.NewRow
                ' TotalQty is all returned units of the group across every returns row, and it is
                ' the divisor for the per-unit figures below.
                TotalQty = CInt(DataManagerCommon.TryParse(dtReturns.Compute("SUM(Units)", CriteriaVendorToDistribute), TypeCode.Int32, False))
                ' The vendor's share of the group's returned units. CInt rounds the product to the
                ' nearest integer. For example, returns of 100 and 50 units with a
                ' PercentageOfDistribution of 0.4 give 150 * 0.4 = 60 stems.
                Stems = CInt(DataManagerCommon.TryParse(dtReturns.Compute("SUM(Units)", CriteriaVendorToDistribute), TypeCode.Int32, False) * dr("PercentageOfDistribution"))
                ' Amount and StemCost start as group totals. They are turned into per-unit values
                ' by dividing by TotalQty. For example, a summed Amount of 300 over 150 units
                ' gives a StemPrice of 2.
                Amount = CSng(DataManagerCommon.TryParse(dtReturns.Compute("SUM(Amount)", CriteriaVendorToDistribute), TypeCode.Single, False))
                StemCost = CSng(DataManagerCommon.TryParse(dtReturns.Compute("SUM(PurchasesAmount)", CriteriaVendorToDistribute), TypeCode.Single, False))
                ' A zero or negative total would make the division meaningless, so both per-unit
                ' values fall back to 0.
                If TotalQty > 0 Then
                    Amount = Amount / TotalQty
                Else
                    Amount = 0.0
                End If

                If TotalQty > 0 Then
                    StemCost = StemCost / TotalQty
                Else
                    StemCost = 0.0
                End If

                ' Year and Month come from the parameters, not from the returns rows. They become
                ' part of the key that SaveFlowerVendorReturns uses to find an existing row.
                drFv("VendorId") = dr("VendorId")
                drFv("Year") = Year
                drFv("Month") = Month
                drFv("FlowerTypeId") = dr("FlowerTypeId")
                If dr("FlowerGradeId") IsNot DBNull.Value Then
                    drFv("FlowerGradeId") = dr("FlowerGradeId")
                End If
                If dr("FlowerColorId") IsNot DBNull.Value Then
                    drFv("FlowerColorId") = dr("FlowerColorId")
                End If
                If dr("FlowerVarietyId") IsNot DBNull.Value Then
                    drFv("FlowerVarietyId") = dr("FlowerVarietyId")
                End If
                ' RemainingUnits starts at 0. Only UpdateRemainingUnits, called from the line
                ' distribution, sets it afterwards, and prior months are picked up again only
                ' while their RemainingUnits is above 0.
                drFv("RemainingUnits") = 0
                drFv("Units") = Stems
                drFv("StemPrice") = Amount
                drFv("StemCost") = StemCost

                dtFlowerVendorReturns.Rows.Add(drFv)
            End If
        Next

        ' Saving must happen before the line distribution, because that stage reads earlier months
        ' back from tblFlowerVendorReturns.
        SaveFlowerVendorReturns(dtFlowerVendorReturns, Command)

        ' Same totals as the first query, but grouped per order and PO line, so each row is one
        ' order line. They are ordered by vendor first for the line-by-line allocation.
        strSql = " SELECT tblFlowerOrders.FlowerOrderId, tblFlowerOrderLines.POLineId, tblFlowerOrders.VendorId, " & _
            "tblFlowerOrderLines.TypeId AS FlowerTypeId, " & _
            " tblFlowerOrderLines.GradeId AS FlowerGradeId, tblFlowerOrderLines.ColorId AS FlowerColorId, tblFlowerOrderLines.VarietyId AS FlowerVarietyId, " & _
            " SUM(ISNULL(tblFlowerOrderLines.BoxesReceived * tblFlowerOrderLines.Pack * tblFlowerOrderLines.Stems, 0)) AS StemsPurchased, " & _
          " YEAR(tblFlowerOrders.DateReceived) AS Year, MONTH(tblFlowerOrders.DateReceived) AS Month " & _
            " FROM tblFlowerOrderLines INNER JOIN " & _
            " tblFlowerOrders ON tblFlowerOrders.FlowerOrderId = tblFlowerOrderLines.FlowerOrderId " & _
            " WHERE Month(tblFlowerOrders.DateReceived) = " & _
        Month.ToString & " And Year(tblFlowerOrders.DateReceived) = " & _
            Year.ToString & " AND VendorId IN (" & ToSafeIdList(VendorIds) & ")" & _
            " GROUP BY tblFlowerOrders.FlowerOrderId, tblFlowerOrderLines.POLineId, tblFlowerOrders.VendorId, tblFlowerOrderLines.TypeId, " & _
            " YEAR(tblFlowerOrders.DateReceived), MONTH(tblFlowerOrders.DateReceived), tblFlowerOrderLines.GradeId, tblFlowerOrderLines.ColorId, " & _
            " tblFlowerOrderLines.VarietyId " & _
            " ORDER BY VendorId ASC, FlowerTypeId ASC, FlowerGradeId DESC, FlowerColorId DESC, FlowerVarietyId DESC"

        ' Obtener sumatoria de flor comprada por grupo y por proveedor
        dtPurchases = GetDataTable(strSql, Command)

        ' Distribuir la flor a pagar por proveedor 
        DistributeFlowerOrderLinesReturns(dtFlowerVendorReturns, dtPurchases, Command)

    End Sub
    ''' <summary>
    ''' Upserts each row by its natural key: vendor, year, month, type, and the null-aware grade,
    ''' color and variety. Running the same closing again updates existing rows instead of adding
    ''' new ones. Afterwards each row holds its FlowerVendorReturnId and is marked unchanged.
    ''' </summary>
    Public Sub SaveFlowerVendorReturns(ByRef dtFlowerVendorReturns As DataTable, ByRef Command As SqlCommand)
        Dim strSql As String
        Dim strColumns As String
        Dim strValues As String
        Dim strSet As String
        Dim ExceptFields As List(Of String)


        ' Amount is left out of both the INSERT and the UPDATE column lists, so any Amount column
        ' in the table is never written here.
        ExceptFields = New List(Of String)
        ExceptFields.Add("Amount")

        For Each dr As DataRow In dtFlowerVendorReturns.Rows
            ' The lookup key mirrors the grouping used in DistributeFlowerReturns. Null ids are
            ' matched with IS NULL so that null and non-null groups stay distinct rows.
            Command.CommandText = "SELECT FlowerVendorReturnId FROM tblFlowerVendorReturns WHERE " & _
             " VendorId = " & dr("VendorId").ToString & " AND " & _
            " Year = " & dr("Year").ToString & " AND " & _
            " Month = " & dr("Month").ToString & " AND " & _
            " FlowerTypeId = " & dr("FlowerTypeId").ToString()

            If dr("FlowerGradeId") IsNot DBNull.Value Then
                Command.CommandText = Command.CommandText & " AND FlowerGradeId = " & dr("FlowerGradeId").ToString
            Else
                Command.CommandText = Command.CommandText & " AND FlowerGradeId IS NULL"
            End If
            If dr("FlowerColorId") IsNot DBNull.Value Then
                Command.CommandText = Command.CommandText & " AND FlowerColorId = " & dr("FlowerColorId").ToString
            Else
                Command.CommandText = Command.CommandText & " AND FlowerColorId IS NULL"
            End If
            If dr("FlowerVarietyId") IsNot DBNull.Value Then
                Command.CommandText = Command.CommandText & " AND FlowerVarietyId = " & dr("FlowerVarietyId").ToString
            Else
                Command.CommandText = Command.CommandText & " AND FlowerVarietyId IS NULL"
            End If

            ' ExecuteScalar returns Nothing when no row matches. Only then does the id stay unset,
            ' which sends the row to the INSERT branch.
            If Not Command.ExecuteScalar Is Nothing Then
                dr("FlowerVendorReturnId") = DataManagerCommon.TryParse(Command.ExecuteScalar, TypeCode.Int32, False)
            End If

            Try
                If dr("FlowerVendorReturnId") Is DBNull.Value Then
                    ' A provisional id is MAX + 1 of the existing ids. It is written with the
                    ' other columns and then replaced by SELECT @@IDENTITY below.
                    Command.CommandText = "SELECT MAX(FlowerVendorReturnId) FROM tblFlowerVendorReturns"
                    dr("FlowerVendorReturnId") = DataManagerCommon.TryParse(Command.ExecuteScalar, TypeCode.Int32, False) + 1
                    strSql = " INSERT INTO tblFlowerVendorReturns( "
                    strColumns = ""
                    strValues = ""

                    ' Column names come straight from the DataTable schema, so the table structure
                    ' and the database columns must share names.
                    For Each Column As DataColumn In dtFlowerVendorReturns.Columns
                        If Not ExceptFields.Contains(Column.ColumnName) Then
                            strColumns = strColumns & Column.ColumnName & ","
                            strValues = strValues & FormatSQLString(dr(Column)) & ","
                        End If
                    Next

                    ' Removes the trailing comma left by the loop, for example "VendorId,Year,"
                    ' becomes "VendorId,Year".
                    strSql = strSql & strColumns.Remove(strColumns.Length - 1, 1) & ")"

                    strSql = strSql & " VALUES ("
                    strSql = strSql & strValues.Remove(strValues.Length - 1, 1) & ")"
                    Command.CommandText = strSql
                    Command.ExecuteNonQuery()
                    ' @@IDENTITY is the last identity value produced on this connection in any
                    ' scope, and the row keeps whatever it returns.
                    Command.CommandText = "SELECT @@IDENTITY"
                    dr("FlowerVendorReturnId") = Command.ExecuteScalar
                    dr.AcceptChanges()
                Else
                    ' The SET list covers every column except Amount, including
                    ' FlowerVendorReturnId itself, which is set to its own value.
                    strSql = " UPDATE tblFlowerVendorReturns" & " SET "
                    strSet = ""

                    For Each Column As DataColumn In dtFlowerVendorReturns.Columns
                        If Not ExceptFields.Contains(Column.ColumnName) Then
                            strSet = strSet & Column.ColumnName & " = " & FormatSQLString(dr(Column)) & ","
                        End If
                    Next

                    ' Drops the final comma of the SET list before the WHERE clause is added.
                    strSql = strSql & strSet.Remove(strSet.Length - 1, 1)

                    strSql = strSql & " WHERE FlowerVendorReturnId = " & dr("FlowerVendorReturnId").ToString
                    Command.CommandText = strSql
                    Command.ExecuteNonQuery()
                End If

            Catch ex As Exception
                Throw ex
            End Try
            ' Marks the row unchanged whichever branch ran, so the DataTable no longer reports it
            ' as added or modified.
            dr.AcceptChanges()
        Next
    End Sub

    ''' <summary>
    ''' Spreads each vendor-return row's Units over that vendor's purchase order lines. Older months
    ''' that still have RemainingUnits are added to the candidate lines first, and lines are
    ''' consumed until the units run out. dtPurchases is also pruned as rows are handled, so each
    ''' order line is considered for only one vendor-return row. Allocations are collected in memory
    ''' and saved at the end.
    ''' </summary>
    Public Sub DistributeFlowerOrderLinesReturns(ByRef dtFlowerVendorReturns As DataTable, ByRef dtPurchases As DataTable, ByRef Command As SqlCommand)
        Dim dtFlowerOrderLinesReturns As DataTable = GetDataTableStructure("tblFlowerOrderLinesReturns")
        Dim Criteria As String
        Dim drFlowerOrderLineReturns() As DataRow
        Dim drVentas() As DataRow
        Dim drFlowerOrderLineReturn As DataRow
        Dim Sql As String
        Dim dtPurchasedFlower As New DataTable
        Dim dtFv As New DataTable
        Dim UnitsSold As Integer
        Dim UnitsReceived As Integer
        Dim UnitsPurchased As Integer
        Dim UnitsLeft As Integer = 0
        Dim PricePerStem As Decimal
        Dim ToPay As Decimal

        Dim TotalSold As Integer = 0
        Dim TotalReceived As Integer
        Dim RecordsCount As Integer
        Dim Remaining As Integer = 0
        Dim Received As Integer = 0
        Dim Purchased As Integer = 0

        Dim VendorId As Integer
        Dim FlowerTypeId As Integer
        Dim Year As Integer
        Dim Month As Integer
        Dim YearMonth As String
        Dim Units As Integer

        Dim FirstDay As DateTime

        ' Units is the stem count to allocate, and StemCost is the price per stem written to every
        ' allocation made for this row.
        For Each drv As DataRow In dtFlowerVendorReturns.Rows
            VendorId = drv("VendorId")
            FlowerTypeId = drv("FlowerTypeId")
            UnitsSold = drv("Units")
            Year = drv("Year")
            Month = drv("Month")
            PricePerStem = drv("StemCost")

            ' Builds a zero-padded YYYYMM string, for example Year 2023 and Month 7 give "202307".
            ' This is compared as an integer with the same form computed in SQL.
            If Month.ToString.Length = 1 Then
                YearMonth = Year.ToString & "0" & Month.ToString
            Else
                YearMonth = Year.ToString & Month.ToString
            End If

            FirstDay = New DateTime(Year, Month, 1, 0, 0, 0)

            ' The SQL expression builds an integer YYYYMM from Year and Month, padding Month to
            ' two digits with replicate. That makes "earlier than this month" a plain numeric
            ' comparison.
            Sql = "  SELECT *, CAST(CAST([Year] as varchar) + replicate('0', 2 - len(CAST([Month] as varchar))) + CAST([Month] as varchar) AS int) "
            Sql = Sql & " FROM tblFlowerVendorReturns WHERE  "
            Sql = Sql & " CAST(CAST([Year] as varchar) + replicate('0', 2 - len(CAST([Month] as varchar))) + CAST([Month] as varchar) AS int)< " & YearMonth
            Sql = Sql & " AND FlowerTypeId = " & FlowerTypeId.ToString

            If drv("FlowerGradeId") IsNot DBNull.Value Then
                Sql = Sql & " AND FlowerGradeId = " & drv("FlowerGradeId").ToString
            Else
                Sql = Sql & " AND FlowerGradeId IS NULL"
            End If
            If drv("FlowerColorId") IsNot DBNull.Value Then
                Sql = Sql & " AND FlowerColorId = " & drv("FlowerColorId").ToString
            Else
                Sql = Sql & " AND FlowerColorId IS NULL"
            End If
            If drv("FlowerVarietyId") IsNot DBNull.Value Then
                Sql = Sql & " AND FlowerVarietyId = " & drv("FlowerVarietyId").ToString
            Else
                Sql = Sql & " AND FlowerVarietyId IS NULL"
            End If

            ' Only earlier months of the same vendor and group that still have units left over
            ' bring their purchases back into play.
            Sql = Sql & " AND VendorId = " & VendorId.ToString & " AND RemainingUnits > 0 "

            dtFv = GetDataTable(Sql, Command)

            If dtFv.Rows.Count > 0 Then
                'Obtener sumatoria de compras de flor del mes pasado (flor y cliente)
                For Each drFv As DataRow In dtFv.Rows
                    ' For each earlier month with leftovers, that month's purchase lines for the
                    ' vendor and type are loaded. Unlike the filters above, a null grade, color or
                    ' variety adds no condition here.
                    Sql = " SELECT tblFlowerOrders.FlowerOrderId, tblFlowerOrderLines.POLineId, tblFlowerOrders.VendorId, " & _
                        "tblFlowerOrderLines.TypeId AS FlowerTypeId, " & _
                        " tblFlowerOrderLines.GradeId AS FlowerGradeId, tblFlowerOrderLines.ColorId AS FlowerColorId, tblFlowerOrderLines.VarietyId AS FlowerVarietyId, " & _
                        " SUM(ISNULL(tblFlowerOrderLines.BoxesReceived * tblFlowerOrderLines.Pack * tblFlowerOrderLines.Stems, 0)) AS StemsPurchased, " & _
                      " YEAR(tblFlowerOrders.DateReceived) AS Year, MONTH(tblFlowerOrders.DateReceived) AS Month " & _
                        " FROM tblFlowerOrderLines INNER JOIN " & _
                        " tblFlowerOrders ON tblFlowerOrders.FlowerOrderId = tblFlowerOrderLines.FlowerOrderId " & _
                        " WHERE Month(tblFlowerOrders.DateReceived) = " & _
                    drFv("Month").ToString & " And Year(tblFlowerOrders.DateReceived) = " & _
                        drFv("Year").ToString & " AND VendorId = " & VendorId.ToString & " AND TypeId = " & FlowerTypeId.ToString

                    If drFv("FlowerGradeId") IsNot DBNull.Value Then
                        Sql = Sql & " AND FlowerGradeId = " & drFv("FlowerGradeId").ToString
                    End If
                    If drFv("FlowerColorId") IsNot DBNull.Value Then
                        Sql = Sql & " AND FlowerColorId = " & drFv("FlowerColorId").ToString
                    End If
                    If drFv("FlowerVarietyId") IsNot DBNull.Value Then
                        Sql = Sql & " AND FlowerVarietyId = " & drFv("FlowerVarietyId").ToString
                    End If
                    Sql = Sql & " GROUP BY tblFlowerOrders.FlowerOrderId, tblFlowerOrderLines.POLineId, tblFlowerOrders.VendorId, tblFlowerOrderLines.TypeId, "
                    Sql = Sql & " YEAR(tblFlowerOrders.DateReceived), MONTH(tblFlowerOrders.DateReceived), tblFlowerOrderLines.GradeId, tblFlowerOrderLines.ColorId, "
                    Sql = Sql & " tblFlowerOrderLines.VarietyId "

                    dtPurchasedFlower = GetDataTable(Sql, Command)

                    ' Merge with preserveChanges True appends the earlier month's lines to the
                    ' current ones.
                    dtPurchases.Merge(dtPurchasedFlower, True)
                    ' Sorting by Year and Month puts lines from earlier months ahead of the
                    ' current month, so those lines sit first in dtPurchases.
                    dtPurchases = SystemData.Data.SortDataTable(dtPurchases, "Year,Month,PoLineId ASC")
                    dtPurchasedFlower.Clear()
                Next
            End If

            'Obtener sumatoria de compras de flor (flor y cliente)
            Criteria = "FlowerTypeId=" & drv("FlowerTypeId").ToString
            ' This filter only adds a grade, color or variety condition when the value is present.
            ' A null therefore matches lines of any grade, color or variety of the type, unlike
            ' the IS NULL filter used for the returns.
            If drv("FlowerGradeId") IsNot DBNull.Value Then
                Criteria = Criteria & " AND FlowerGradeId = " & drv("FlowerGradeId").ToString
            End If
            If drv("FlowerColorId") IsNot DBNull.Value Then
                Criteria = Criteria & " AND FlowerColorId = " & drv("FlowerColorId").ToString
            End If
            If drv("FlowerVarietyId") IsNot DBNull.Value Then
                Criteria = Criteria & " AND FlowerVarietyId = " & drv("FlowerVarietyId").ToString
            End If

            ' Restricting to the row's vendor keeps each vendor's share on its own order lines.
            Criteria = Criteria & " AND VendorId=" & drv("VendorId").ToString

            ' All candidate lines for this vendor and group, from the current month plus any
            ' earlier months merged above.
            drFlowerOrderLineReturns = dtPurchases.Select(Criteria)

            If drFlowerOrderLineReturns.Length > 0 Then

                For Each dr As DataRow In drFlowerOrderLineReturns
                    ' Obtener el total de sumatoria de flor comprada por grupo
                    UnitsReceived = CInt(dr("StemsPurchased").ToString)

                    ' Stems already allocated to this line in any month. When the sum cannot be
                    ' parsed, for example NULL because the line has no allocations yet, the
                    ' exception is caught and the value counts as 0.
                    Sql = " SELECT SUM(Stems) FROM tblFlowerOrderLinesReturns WHERE FlowerOrderLineId = " & _
                         dr("PoLineId").ToString
                    Command.CommandText = Sql
                    Try
                        UnitsPurchased = Integer.Parse(Command.ExecuteScalar)

                    Catch ex As Exception
                        UnitsPurchased = 0
                    End Try

                    ' Counts allocations this line already has for the month being closed. A
                    ' non-zero count means the line was handled by an earlier run for this month.
                    Sql = " SELECT COUNT(*) FROM tblFlowerOrderLinesReturns WHERE Year = " & Year.ToString & " AND Month = " & Month.ToString & ""
                    Sql = Sql & " AND FlowerOrderLineId = " & dr("PoLineId").ToString
                    Command.CommandText = Sql
                    Try
                        RecordsCount = Integer.Parse(Command.ExecuteScalar)
                    Catch ex As Exception
                        RecordsCount = 0
                    End Try


                    ' Allocation happens only while stems remain to place. Once UnitsSold reaches
                    ' 0, every further line adds its whole received quantity to UnitsLeft.
                    If UnitsSold > 0 Then
                        ' revisar si hay sumatoria
                        If UnitsReceived <> UnitsPurchased AndAlso UnitsReceived > 0 AndAlso RecordsCount = 0 Then
                            If dr("StemsPurchased") > 0 Then
                                ' Remaining is how many stems on the line are not yet allocated.
                                ' For example, 50 received with 10 allocated earlier leaves 40.
                                Remaining = UnitsReceived - UnitsPurchased
                                drFlowerOrderLineReturn = dtFlowerOrderLinesReturns.NewRow
                                drFlowerOrderLineReturn("FlowerOrderLineId") = dr("PoLineId")
                                drFlowerOrderLineReturn("Year") = Year
                                drFlowerOrderLineReturn("Month") = Month
                                ' With 60 to place and 40 remaining, the line takes all 40 and 20
                                ' carry on to the next line. With 20 to place and 40 remaining,
                                ' the line takes 20, the other 20 go to UnitsLeft, and UnitsSold
                                ' becomes 0.
                                If UnitsSold > Remaining Then
                                    UnitsSold = UnitsSold - Remaining
                                    drFlowerOrderLineReturn("Stems") = Remaining
                                    ToPay = Remaining * PricePerStem
                                Else
                                    ' The line absorbs everything still to place, and ToPay is
                                    ' those stems times the row's StemCost.
                                    drFlowerOrderLineReturn("Stems") = UnitsSold
                                    UnitsLeft = UnitsLeft + (Remaining - UnitsSold)
                                    ToPay = UnitsSold * PricePerStem
                                    UnitsSold = 0
                                End If
                                drFlowerOrderLineReturn("StemCost") = PricePerStem
                                drFlowerOrderLineReturn("ToPay") = ToPay
                                dtFlowerOrderLinesReturns.Rows.Add(drFlowerOrderLineReturn)
                            End If
                        Else
                            ' If the line already has an allocation for this month, its total
                            ' allocated stems from all months are counted against UnitsSold
                            ' instead of creating a new row.
                            If RecordsCount > 0 Then
                                UnitsSold = UnitsSold - UnitsPurchased
                            End If
                        End If
                    Else
                        ' Once nothing is left to place, the line's full received stems count
                        ' toward the leftover passed to UpdateRemainingUnits. If UnitsSold is
                        ' negative, subtracting it adds even more.
                        UnitsLeft = UnitsLeft + (dr("StemsPurchased") - UnitsSold)
                    End If
                Next

                ' Eliminar la sumatoria de flores compradas por grupo (tipo,variedad, color y grado)
                Do
                    ' Removes one matched line per pass and re-selects until none match. This
                    ' stops a later vendor-return row with an overlapping filter, such as one with
                    ' null grade, from reusing these lines.
                    dtPurchases.Rows.RemoveAt(dtPurchases.Rows.IndexOf(drFlowerOrderLineReturns(0)))
                    dtPurchases.AcceptChanges()
                    drFlowerOrderLineReturns = dtPurchases.Select(Criteria)
                Loop Until drFlowerOrderLineReturns.Length = 0
                dtPurchases.AcceptChanges()
            End If

            ' The leftover is reported for this vendor, month and type even when no line matched.
            ' It is then reset so each vendor-return row starts counting from zero.
            UpdateRemainingUnits(VendorId, Year, Month, FlowerTypeId, UnitsLeft, Command)
            UnitsLeft = 0

        Next
        SaveFlowerOrderLinesReturns(dtFlowerOrderLinesReturns, Command)

    End Sub
    ''' <summary>
    ''' Reads RemainingUnits for one vendor and flower type in the month and year of LastMonth.
    ''' Grade, color and variety are not filtered, so when several rows match, ExecuteScalar gives
    ''' the first row's value.
    ''' </summary>
    Public Function GetLastRemainingUnits(ByVal LastMonth As DateTime, ByVal FlowerTypeId As Integer, ByVal VendorId As Integer, ByRef Command As SqlCommand) As Integer
        Dim Units As Integer = 0
        Command.CommandType = CommandType.Text
        Dim Sql As String = " SELECT RemainingUnits FROM tblFlowerVendorReturns WHERE Month = " & LastMonth.Month.ToString & " AND Year = " & LastMonth.Year.ToString & _
          " AND FlowerTypeId = " & FlowerTypeId.ToString & " AND VendorId = " & VendorId.ToString
        Command.CommandText = Sql
        ' The scalar is parsed as text, so the stored value must be convertible to an Integer.
        Units = Integer.Parse(Command.ExecuteScalar)
        Return Units
    End Function
    ''' <summary>
    ''' Writes each allocation to tblFlowerOrderLinesReturns, at most one row per order line per
    ''' month. After each insert it recomputes StemsReturned on the matching tblFlowerOrderLines row
    ''' as the sum of all that line's allocations. Rows for a line and month that already exist are
    ''' skipped, not updated.
    ''' </summary>
    Public Sub SaveFlowerOrderLinesReturns(ByRef dtFlowerOrderLinesReturns As DataTable, ByRef Command As SqlCommand)
        Dim Sql As String
        Dim POLineId As Integer
        Dim RecordsPerLine As Integer
        Dim RecordsCount As Integer
        Dim month As Integer
        Dim year As Integer
        For Each drFoLine As DataRow In dtFlowerOrderLinesReturns.Rows

            Try
                ' The line id is converted from its string form into an Integer before being used
                ' in the count query.
                POLineId = drFoLine("FlowerOrderLineId").ToString
                Command.CommandText = " SELECT COUNT(*) FROM tblFlowerOrderLinesReturns WHERE FlowerOrderLineId = " & POLineId.ToString
                RecordsPerLine = Integer.Parse(Command.ExecuteScalar)

                ' A line with no allocations at all is inserted directly. Otherwise the month
                ' check below decides.
                If RecordsPerLine = 0 Then
                    Command.CommandText = "SELECT MAX(FlowerOrderLineReturnId) FROM tblFlowerOrderLinesReturns"
                    ' The new id is MAX + 1 of the existing ids. The value from the table is
                    ' written as is and is not replaced afterwards.
                    drFoLine("FlowerOrderLineReturnId") = DataManagerCommon.TryParse(Command.ExecuteScalar, TypeCode.Int32, False) + 1
                    Sql = " INSERT INTO tblFlowerOrderLinesReturns(FlowerOrderLineReturnId,FlowerOrderLineId, "
                    Sql = Sql & " Year,Month,Stems,StemCost,ToPay) VALUES ( "
                    Sql = Sql & drFoLine("FlowerOrderLineReturnId").ToString & ","
                    Sql = Sql & drFoLine("FlowerOrderLineId").ToString & ","
                    Sql = Sql & drFoLine("Year").ToString & ","
                    Sql = Sql & drFoLine("Month").ToString & ","
                    Sql = Sql & drFoLine("Stems").ToString & ","
                    Sql = Sql & drFoLine("StemCost").ToString & ","
                    Sql = Sql & drFoLine("ToPay").ToString & " )"
                    Command.CommandText = Sql
                    Command.ExecuteNonQuery()

                    ' StemsReturned is recomputed from all allocations of the line, not
                    ' incremented, so it matches the allocation table after each insert. ISNULL
                    ' turns an empty sum into 0.
                    Command.CommandText = " UPDATE tblFlowerOrderLines SET StemsReturned = (SELECT ISNULL(SUM(Stems),0) "
                    Command.CommandText = Command.CommandText & " FROM tblFlowerOrderLinesReturns WHERE FlowerOrderLineId = " & drFoLine("FlowerOrderLineId").ToString & ")"
                    Command.CommandText = Command.CommandText & " WHERE POLineId = " & drFoLine("FlowerOrderLineId").ToString

                    Command.ExecuteNonQuery()
                Else
                    'Revisar si ya existe la linea de devolucion
                    Command.CommandText = " SELECT COUNT(*) FROM  tblFlowerOrderLinesReturns WHERE FlowerOrderLineId = " & POLineId.ToString & " AND "
                    ' Matches on line, month and year. An allocation already saved for this month,
                    ' for example by an earlier run of the same closing, blocks a second insert.
                    Command.CommandText = Command.CommandText & " Month = " & drFoLine("Month").ToString & " AND Year = " & drFoLine("Year").ToString
                    RecordsCount = Integer.Parse(Command.ExecuteScalar)

                    ' Only a missing month allocation is inserted. Changed Stems or ToPay values
                    ' for an existing month row are not written.
                    If RecordsCount = 0 Then
                        'Insertar devolucion de flor
                        Command.CommandText = "SELECT MAX(FlowerOrderLineReturnId) FROM tblFlowerOrderLinesReturns"
                        drFoLine("FlowerOrderLineReturnId") = DataManagerCommon.TryParse(Command.ExecuteScalar, TypeCode.Int32, False) + 1
                        Sql = " INSERT INTO tblFlowerOrderLinesReturns(FlowerOrderLineReturnId,FlowerOrderLineId, "
                        Sql = Sql & " Year,Month,Stems,StemCost,ToPay) VALUES ( "
                        Sql = Sql & drFoLine("FlowerOrderLineReturnId").ToString & ","
                        Sql = Sql & drFoLine("FlowerOrderLineId").ToString & ","
                        Sql = Sql & drFoLine("Year").ToString & ","
                        Sql = Sql & drFoLine("Month").ToString & ","
                        Sql = Sql & drFoLine("Stems").ToString & ","
                        Sql = Sql & drFoLine("StemCost").ToString & ","
                        Sql = Sql & drFoLine("ToPay").ToString & " )"
                        Command.CommandText = Sql
                        Command.ExecuteNonQuery()
                        'Actualizar/Calcular unidades en devolucion por linea de PO 
                        Command.CommandText = " UPDATE tblFlowerOrderLines SET StemsReturned = (SELECT ISNULL(SUM(Stems),0) "
                        Command.CommandText = Command.CommandText & " FROM tblFlowerOrderLinesReturns WHERE FlowerOrderLineId = " & drFoLine("FlowerOrderLineId").ToString & ")"
                        Command.CommandText = Command.CommandText & " WHERE POLineId = " & drFoLine("FlowerOrderLineId").ToString

                        Command.ExecuteNonQuery()
                    End If
                End If

            Catch ex As Exception
                Throw ex
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Turns a comma-separated id string into a list containing only integers, so it can be placed
    ''' inside an SQL IN clause. For example, " 12, x,7" becomes "12,7". A Nothing input gives an
    ''' empty string, and so does a string with no parseable ids.
    ''' </summary>
    Private Shared Function ToSafeIdList(ByVal Ids As String) As String
        Dim SafeIds As New List(Of String)
        If Ids Is Nothing Then
            Return ""
        End If
        ' Each part is trimmed and parsed as a Long. Parts that are not numbers are dropped
        ' instead of failing the whole list.
        For Each Part As String In Ids.Split(","c)
            Dim Id As Long
            If Long.TryParse(Part.Trim(), Id) Then
                SafeIds.Add(Id.ToString())
            End If
        Next
        ' The ids are rebuilt from the parsed values, so only digits and an optional minus sign
        ' can reach the query text.
        Return String.Join(",", SafeIds)
    End Function

#End Region
#End Region

End Class

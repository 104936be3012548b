Imports System.Web
Imports System.Data.SqlClient
Imports JalriNo.DataAccess
Imports System.Data.SqlDbType

Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon

#Region "POAjustments"


    ''' <summary>
    ''' Returns every adjustment attached to one hardgood purchase order, joined to its adjustment
    ''' type so that each row carries the type's Name, AdjustmentType and Comments next to the
    ''' order-specific ApplicationMode and Amount. Rows are sorted by type name. The filter is built
    ''' from an Integer, so only a number can reach the WHERE clause.
    ''' </summary>
    Public Function GetPOHardgoodAdjustments(ByVal HardgoodOrderId As Integer) As DataTable

        Dim sSQL As String

        sSQL = "SELECT  tblPOAdjustmentTypes.Name, tblPOAdjustmentTypes.AdjustmentType, tblPOAdjustmentTypes.Comments, tblHardgoodOrderAdjustments.HardgoodOrderId,"
        sSQL &= " tblHardgoodOrderAdjustments.POAdjustmentTypeId, tblHardgoodOrderAdjustments.ApplicationMode, tblHardgoodOrderAdjustments.Amount,"
        sSQL &= " tblHardgoodOrderAdjustments.POAdjustmentId"
        sSQL &= " FROM tblPOAdjustmentTypes INNER JOIN"
        sSQL &= " tblHardgoodOrderAdjustments ON tblPOAdjustmentTypes.POAdjustmentTypeId = tblHardgoodOrderAdjustments.POAdjustmentTypeId"
        sSQL += " WHERE (tblHardgoodOrderAdjustments.HardgoodOrderId = " + HardgoodOrderId.ToString() + ")"
        sSQL += " ORDER BY  tblPOAdjustmentTypes.Name"

        Return GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Flower-order counterpart of GetPOHardgoodAdjustments: it uses the same join and the same
    ''' column list against tblFlowerOrderAdjustments, keyed by FlowerOrderId.
    ''' </summary>
    Public Function GetPOFlowerAdjustments(ByVal FlowerOrderId As Integer) As DataTable
        Dim sSQL As String

        sSQL = "SELECT  tblPOAdjustmentTypes.Name, tblPOAdjustmentTypes.AdjustmentType, tblPOAdjustmentTypes.Comments, tblFlowerOrderAdjustments.FlowerOrderId,"
        sSQL &= " tblFlowerOrderAdjustments.POAdjustmentTypeId, tblFlowerOrderAdjustments.ApplicationMode, tblFlowerOrderAdjustments.Amount,"
        sSQL &= " tblFlowerOrderAdjustments.POAdjustmentId"
        sSQL &= " FROM tblPOAdjustmentTypes INNER JOIN"
        sSQL &= " tblFlowerOrderAdjustments ON tblPOAdjustmentTypes.POAdjustmentTypeId = tblFlowerOrderAdjustments.POAdjustmentTypeId"
        sSQL += " WHERE (tblFlowerOrderAdjustments.FlowerOrderId = " + FlowerOrderId.ToString() + ")"
        sSQL += " ORDER BY  tblPOAdjustmentTypes.Name"

        Return GetDataTable(sSQL)
    End Function

    ''' <summary>
    ''' Writes the global charge and discount amounts to pay onto hardgood order lines, one UPDATE
    ''' per row, all inside one transaction. dtProducts is late-bound: whatever is passed needs a
    ''' Rows collection whose rows have GlobalChargesToPay, GlobalDiscountsToPay and POLineId
    ''' columns. The method returns True only after the commit. An empty Rows collection commits
    ''' nothing and still returns True.
    ''' </summary>
    Public Function UpdateHardgoodOrderAdjustmentsToPay(ByVal dtProducts As Object) As Boolean
        Dim sSQL As String
        Dim oConn As New SqlConnection(ConnectionString)
        Dim oCmd As New SqlCommand()
        Dim oTrans As SqlTransaction = Nothing
        Try
            oConn.Open()
            oTrans = oConn.BeginTransaction()
            oCmd.Connection = oConn
            oCmd.Transaction = oTrans
            oCmd.CommandType = CommandType.Text

            ' A single command object is reused for every row, so the text and parameters are
            ' reset on each pass instead of building a new SqlCommand per line.
            For Each drRow As DataRow In dtProducts.Rows
                sSQL = "UPDATE tblHardgoodOrderLines SET"
                sSQL &= " GlobalChargesToPay = @GlobalChargesToPay"
                sSQL &= ", GlobalDiscountsToPay = @GlobalDiscountsToPay"
                sSQL &= " WHERE POLineId = @POLineId"
                oCmd.CommandText = sSQL
                ' Clearing is required because AddWithValue appends; without it the second row
                ' would add duplicate parameter names and the command would fail.
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("@GlobalChargesToPay", drRow.Item("GlobalChargesToPay"))
                oCmd.Parameters.AddWithValue("@GlobalDiscountsToPay", drRow.Item("GlobalDiscountsToPay"))
                oCmd.Parameters.AddWithValue("@POLineId", drRow.Item("POLineId"))
                oCmd.ExecuteNonQuery()
            Next
            ' The commit is reached only when every row's UPDATE succeeded, so a failure partway
            ' leaves none of the rows changed.
            oTrans.Commit()
            Return True

        Catch ex As Exception
            ' oTrans is Nothing when Open or BeginTransaction threw. SqlTransaction.Connection
            ' becomes Nothing once the transaction has completed, so this check avoids a second
            ' rollback. Any exception, including a Nothing dtProducts, ends up here and is
            ' reported only as False.
            If oTrans IsNot Nothing AndAlso oTrans.Connection IsNot Nothing Then oTrans.Rollback()
            Return False
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same transactional per-row update as UpdateHardgoodOrderAdjustmentsToPay, aimed at
    ''' tblFlowerOrderLines; the input needs the same three columns.
    ''' </summary>
    Public Function UpdateFlowerOrderAdjustmentsToPay(ByVal dtProducts As Object) As Boolean
        Dim sSQL As String
        Dim oConn As New SqlConnection(ConnectionString)
        Dim oCmd As New SqlCommand()
        Dim oTrans As SqlTransaction = Nothing
        Try
            oConn.Open()
            oTrans = oConn.BeginTransaction()
            oCmd.Connection = oConn
            oCmd.Transaction = oTrans
            oCmd.CommandType = CommandType.Text

            For Each drRow As DataRow In dtProducts.Rows
                sSQL = "UPDATE tblFlowerOrderLines SET"
                sSQL &= " GlobalChargesToPay = @GlobalChargesToPay"
                sSQL &= ", GlobalDiscountsToPay = @GlobalDiscountsToPay"
                sSQL &= " WHERE POLineId = @POLineId"
                oCmd.CommandText = sSQL
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("@GlobalChargesToPay", drRow.Item("GlobalChargesToPay"))
                oCmd.Parameters.AddWithValue("@GlobalDiscountsToPay", drRow.Item("GlobalDiscountsToPay"))
                oCmd.Parameters.AddWithValue("@POLineId", drRow.Item("POLineId"))
                oCmd.ExecuteNonQuery()
            Next
            oTrans.Commit()
            Return True

        Catch ex As Exception
            If oTrans IsNot Nothing AndAlso oTrans.Connection IsNot Nothing Then oTrans.Rollback()
            Return False
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same transactional per-row update as the hardgood and flower versions, aimed at
    ''' tblProductOrderLines.
    ''' </summary>
    Public Function UpdateProductOrderAdjustmentsToPay(ByVal dtProducts As Object) As Boolean
        Dim sSQL As String
        Dim oConn As New SqlConnection(ConnectionString)
        Dim oCmd As New SqlCommand()
        Dim oTrans As SqlTransaction = Nothing
        Try
            oConn.Open()
            oTrans = oConn.BeginTransaction()
            oCmd.Connection = oConn
            oCmd.Transaction = oTrans
            oCmd.CommandType = CommandType.Text

            For Each drRow As DataRow In dtProducts.Rows
                sSQL = "UPDATE tblProductOrderLines SET"
                sSQL &= " GlobalChargesToPay = @GlobalChargesToPay"
                sSQL &= ", GlobalDiscountsToPay = @GlobalDiscountsToPay"
                sSQL &= " WHERE POLineId = @POLineId"
                oCmd.CommandText = sSQL
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("@GlobalChargesToPay", drRow.Item("GlobalChargesToPay"))
                oCmd.Parameters.AddWithValue("@GlobalDiscountsToPay", drRow.Item("GlobalDiscountsToPay"))
                oCmd.Parameters.AddWithValue("@POLineId", drRow.Item("POLineId"))
                oCmd.ExecuteNonQuery()
            Next
            oTrans.Commit()
            Return True

        Catch ex As Exception
            If oTrans IsNot Nothing AndAlso oTrans.Connection IsNot Nothing Then oTrans.Rollback()
            Return False
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Builds a printable list of the distinct customers on one order, one per line in the form " -
    ''' Name" followed by CRLF. For example, two customers give " - A" CRLF " - B" CRLF. Customers
    ''' that are NULL are skipped, and an order without lines returns an empty string.
    ''' </summary>
    Public Function GetCustomersInProductOrder(ByVal FlowerOrderId As Integer, ByVal POType As Enums.POTypes) As String
        Dim customerStr As String = ""
        Dim connection As New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand = New SqlCommand()
        connection.Open()
        Dim sdr As SqlDataReader = Nothing
        Try
            cmd.Connection = connection
            cmd.CommandType = CommandType.Text
            Dim strQuery As String
            ' Direct orders read their lines from qryFlowerOrderLines and every other POType reads
            ' from qryProductOrderLines; both views are filtered on a FlowerOrderId column.
            If POType = Enums.POTypes.Direct Then
                strQuery = "SELECT DISTINCT Customer FROM qryFlowerOrderLines WHERE FlowerOrderId = " + FlowerOrderId.ToString()
            Else
                strQuery = "SELECT DISTINCT Customer FROM qryProductOrderLines WHERE FlowerOrderId = " + FlowerOrderId.ToString()
            End If
            cmd.CommandText = strQuery
            sdr = cmd.ExecuteReader
            While sdr.Read
                If sdr("Customer") IsNot DBNull.Value Then
                    ' Trim removes padding from the stored name before the prefix and line break
                    ' are added.
                    customerStr += " - " & CType(sdr("Customer"), String).Trim() & vbCrLf
                End If
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If sdr IsNot Nothing Then sdr.Close()
            connection.Close()
            connection.Dispose()
            cmd.Dispose()
        End Try
        Return customerStr
    End Function


    ''' <summary>
    ''' Tells whether a recipe has ever been bought with a real quantity and price: it looks for at
    ''' least one product order line with positive Cost and positive Boxes. TOP 1 stops the query at
    ''' the first match.
    ''' </summary>
    Public Function ProductWasBought(ByVal RecipeId As Integer) As Boolean

        Dim sSQL As String = "SELECT TOP 1 RecipeId FROM tblProductOrderLines WHERE recipeId = " + RecipeId.ToString()
        sSQL += " AND Cost > 0 AND Boxes > 0"

        Dim dt As DataTable = GetDataTable(sSQL)

        ' GetDataTable returning Nothing is treated the same as finding no rows.
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Else
          Return False
        End If

    End Function


    ''' <summary>
    ''' Returns one aggregate row of flower cost statistics across all vendors for a flower type
    ''' within an inclusive due-date range. Zero-cost lines are excluded. The four id filters use
    ''' sentinel values that mean "no filter".
    ''' </summary>
    Public Function GetFlowerCostPerStemAVG(ByVal FlowerId As String, ByVal ColorId As String, ByVal GradeId As String, ByVal VarietyId As String, ByVal VendorIds As Integer, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable

        Dim sSQL As String

        sSQL = "SELECT SUM(Boxes) AS Boxes, SUM(cost) AS Cost, "
        sSQL &= " SUM(Pack) AS Packs, SUM(stems) AS Stems, COUNT(*) AS Lines, "
        ' AVGCostP divides total Amount by total units, where a zero in Stems, Boxes or Pack
        ' counts as 1. For example, one line with Amount 120, Stems 25, Boxes 2 and Pack 4 gives
        ' 120 / 200 = 0.6.
        sSQL += " AVGStemPerPack = SUM(stems)/COUNT(*) , AVGCostP = (SUM(Amount)/SUM((CASE WHEN Stems = 0 THEN 1 ELSE Stems END) * (CASE WHEN Boxes = 0 THEN 1 ELSE Boxes END) * (CASE WHEN Pack = 0 THEN 1 ELSE Pack END))),"
        ' AVGCostStems is the plain mean of each line's Cost/Stems, so every line weighs the same
        ' whatever its size. For example, costs 10 over 20 stems and 6 over 12 stems give (0.5 +
        ' 0.5) / 2 = 0.5.
        sSQL &= " AVGCostStems = SUM((Cost/(CASE WHEN Stems = 0 THEN 1 ELSE Stems END)))/COUNT(*), "
        sSQL &= " MAX(Pack) AS maxPack, MIN(pack) AS minPack"
        ' Dates are written as yyyyMMdd HH:mm:ss with the invariant culture, so the literal does
        ' not depend on the server's culture. Both ends of the range are inclusive.
        sSQL += " FROM qryFlowerOrderLines WHERE cost <> 0.0 AND DueDate >= '" + DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND DueDate <= '" + DateTo.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        ' CInt throws if FlowerId is not numeric, so callers must pass a numeric string.
        sSQL += " AND TypeId = " + CInt(FlowerId).ToString()

        ' VendorIds is a single Integer, so the IN list holds exactly one vendor. A value of -1
        ' drops the vendor filter.
        If Not VendorIds = -1 Then
            sSQL += " AND VendorId IN  (" + VendorIds.ToString() + ")"
        End If

        ' GradeId -2 means any grade. GradeId -3 selects only lines stored with GradeId -1. Any
        ' other value filters on that grade.
        If GradeId <> -2 Then
            If GradeId <> -3 Then
                sSQL += " AND GradeId = " + GradeId.ToString()
            Else
                sSQL += " AND GradeId = " + "-1"

            End If
        End If

        ' ColorId -3 means any color.
        If ColorId <> -3 Then
            sSQL += " AND ColorId = " + ColorId.ToString()
        End If

        ' VarietyId -1 means any variety.
        If VarietyId <> -1 Then
            sSQL += " AND VarietyId = " + VarietyId.ToString()
        End If
        sSQL += " ORDER BY AVGCostStems ASC"

        Return GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Per-vendor version of GetFlowerCostPerStemAVG: it applies the same filters and formulas, but
    ''' there is one row per vendor.
    ''' </summary>
    Public Function GetFlowerCostPerStem(ByVal FlowerId As String, ByVal ColorId As String, ByVal GradeId As String, ByVal VarietyId As String, ByVal VendorIds As Integer, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable

        Dim sSQL As String
        sSQL = "SELECT Vendor, VendorId, SUM(Boxes) AS Boxes, SUM(cost) AS Cost, "
        sSQL &= " SUM(Pack) AS Packs, SUM(stems) AS Stems, COUNT(*) AS Lines, "
        sSQL += " AVGStemPerPack = SUM(stems)/COUNT(*) , AVGCostP = (SUM(Amount)/SUM((CASE WHEN Stems = 0 THEN 1 ELSE Stems END) * (CASE WHEN Boxes = 0 THEN 1 ELSE Boxes END) * (CASE WHEN Pack = 0 THEN 1 ELSE Pack END))),"
        sSQL &= " AVGCostStems = SUM((Cost/(CASE WHEN Stems = 0 THEN 1 ELSE Stems END)))/COUNT(*), "
        sSQL &= " MAX(Pack) AS  maxPack, MIN(pack) AS minPack"
        sSQL += " FROM qryFlowerOrderLines WHERE cost <> 0.0 AND DueDate >= '" + DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND DueDate <= '" + DateTo.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND TypeId = " + CInt(FlowerId).ToString()

        If Not VendorIds = -1 Then
            sSQL += " AND VendorId IN  (" + VendorIds.ToString() + ")"
        End If

        If GradeId <> -2 Then
            If GradeId <> -3 Then
                sSQL += " AND GradeId = " + GradeId.ToString()
            Else
                sSQL += " AND GradeId = " + "-1"

            End If
        End If

        If ColorId <> -3 Then
            sSQL += " AND ColorId = " + ColorId.ToString()
        End If

        If VarietyId <> -1 Then
            sSQL += " AND VarietyId = " + VarietyId.ToString()
        End If
        ' Grouping by vendor turns every aggregate into a per-vendor figure, and the ORDER BY
        ' lists the vendor with the cheapest average stem cost first.
        sSQL += " GROUP BY Vendor, VendorId "
        sSQL += " ORDER BY AVGCostStems ASC"

        Return GetDataTable(sSQL)

    End Function


    ''' <summary>
    ''' Returns the raw flower order lines behind the cost statistics, limited to the most recent
    ''' NumberOfOrders by due date. It uses the same date, type, vendor, grade, color and variety
    ''' filters as GetFlowerCostPerStem.
    ''' </summary>
    Public Function GetTheLastNFlowerOrders(ByVal NumberOfOrders As Integer, ByVal FlowerId As String, ByVal ColorId As String, ByVal GradeId As String, ByVal VarietyId As String, ByVal VendorIds As Integer, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable

        Dim sSQL As String

        ' NumberOfOrders is placed straight into TOP, so 0 returns no rows.
        sSQL = " SELECT TOP " + NumberOfOrders.ToString() + " * "
        sSQL += " FROM qryFlowerOrderLines WHERE cost <> 0.0 AND DueDate >= '" + DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND DueDate <= '" + DateTo.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND TypeId = " + CInt(FlowerId).ToString()

        If Not VendorIds = -1 Then
            sSQL += " AND VendorId IN  (" + VendorIds.ToString() + ")"
        End If

        If GradeId <> -2 Then
            If GradeId <> -3 Then
                sSQL += " AND GradeId = " + GradeId.ToString()
            Else
                sSQL += " AND GradeId = " + "-1"

            End If
        End If

        If ColorId <> -3 Then
            sSQL += " AND ColorId = " + ColorId.ToString()
        End If

        If VarietyId <> -1 Then
            sSQL += " AND VarietyId = " + VarietyId.ToString()
        End If
        sSQL += " ORDER BY DueDate DESC"

        Return GetDataTable(sSQL)

    End Function


    ''' <summary>
    ''' Per-vendor hardgood cost statistics for one hardgood of one Type within an inclusive
    ''' due-date range. Lines with zero cost are left out.
    ''' </summary>
    Public Function GetHardgoodCost(ByVal Type As String, ByVal HardgoodId As Integer, ByVal VendorIds As Integer, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable

        Dim sSQL As String


        sSQL = "SELECT Vendor, VendorId, SUM(Boxes) AS Boxes, SUM(cost) AS Cost, SUM(Pack) AS Packs, "
        sSQL += " COUNT(*) AS Lines, MAX(Pack) AS  maxPack, MIN(pack) AS minPack, "
        ' avgCostHardgood is the plain mean cost per line. AVGCostP weights each line's cost by
        ' Pack*Boxes: for lines (Pack 10, Boxes 2, cost 3) and (Pack 5, Boxes 4, cost 4) it is (60
        ' + 80) / 40 = 3.5. The CASE guards turn a zero divisor into 1.
        sSQL += " avgCostHardgood = SUM(cost)/ (CASE WHEN COUNT(*) = 0 THEN 1 ELSE count(*) END) , AVGCostP = (SUM(Pack * Boxes * cost)/(CASE WHEN SUM(Pack * Boxes) = 0 THEN 1 ELSE SUM(Pack * Boxes) END))"
        sSQL += " FROM qryHardgoodOrderLines WHERE cost <> 0.0 AND DueDate >= '" + DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND DueDate <= '" + DateTo.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        ' Single quotes in Type are doubled so the value stays inside the SQL string literal.
        sSQL += " AND Type = '" + Type.ToString().Replace("'", "''") + "'"
        ' The HardgoodId is compared as a quoted literal, which leaves the type conversion to SQL
        ' Server.
        sSQL += " AND HardgoodId = '" + HardgoodId.ToString() + "'"

        If Not VendorIds = -1 Then
            sSQL += " AND VendorId IN  (" + VendorIds.ToString() + ")"
        End If
        sSQL += " GROUP BY Vendor, VendorId "
        sSQL += " ORDER BY avgCostHardgood ASC"
        
        Return GetDataTable(sSQL)
    End Function

    ''' <summary>
    ''' Single-row version of GetHardgoodCost: without a GROUP BY, the same formulas are computed
    ''' over all matching vendors together.
    ''' </summary>
    Public Function GetHardgoodAVGCost(ByVal Type As String, ByVal HardgoodId As Integer, ByVal VendorIds As Integer, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable

        Dim sSQL As String

        sSQL = "SELECT SUM(Boxes)as Boxes, SUM(cost)as Cost, SUM(Pack) AS Packs,  "
        sSQL += " COUNT(*) AS Lines, MAX(Pack) AS  maxPack, MIN(pack) AS minPack, "
        sSQL += " avgCostHardgood = SUM(cost)/ (CASE WHEN COUNT(*) = 0 THEN 1 ELSE COUNT(*) END) , AVGCostP = (SUM(Pack * Boxes * cost)/(CASE WHEN SUM(Pack * Boxes) = 0 THEN 1 ELSE SUM(Pack * Boxes) END))"
        sSQL += " FROM qryHardgoodOrderLines WHERE cost <> 0.0 AND DueDate >= '" + DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND DueDate <= '" + DateTo.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND Type = '" + Type.ToString().Replace("'", "''") + "'"
        sSQL += " AND HardgoodId = '" + HardgoodId.ToString() + "'"

        If Not VendorIds = -1 Then
            sSQL += " AND VendorId IN  (" + VendorIds.ToString() + ")"
        End If

        sSQL += " ORDER BY avgCostHardgood ASC"

        Return GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Most recent NumberOfOrders hardgood order lines that match the same filters as
    ''' GetHardgoodCost, newest due date first.
    ''' </summary>
    Public Function GetTheLastNHardgoodOrders(ByVal NumberOfOrders As Integer, ByVal Type As String, ByVal HardgoodId As Integer, ByVal VendorIds As Integer, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable

        Dim sSQL As String

        sSQL = " SELECT TOP " + NumberOfOrders.ToString() + "* "
        sSQL += " FROM qryHardgoodOrderLines WHERE cost <> 0.0 AND DueDate >= '" + DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND DueDate <= '" + DateTo.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND Type = '" + Type.ToString().Replace("'", "''") + "'"
        sSQL += " AND HardgoodId = '" + HardgoodId.ToString() + "'"

        If Not VendorIds = -1 Then
            sSQL += " AND VendorId IN  (" + VendorIds.ToString() + ")"
        End If

        sSQL += " ORDER BY DueDate DESC"

        Return GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Per-vendor product cost statistics. Lines are matched through tblcombos: any line whose
    ''' OriginalRecipeId is a ParentRecipeId of the combo whose id equals RecipeId is counted.
    ''' </summary>
    Public Function GetProductCostPerStem(ByVal RecipeId As Integer, ByVal VendorIds As Integer, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable

        Dim sSQL As String


        sSQL = "SELECT Vendor, VendorId, SUM(Boxes) AS Boxes, SUM(cost) AS Cost,   "
        sSQL &= " SUM(Pack) AS Packs, COUNT(*) AS Lines, MAX(Pack) AS maxPack, "
        sSQL &= " MIN(pack) AS minPack, avgCostProduct = SUM(cost)/COUNT(*),"
        ' AVGCostP is total Amount over total Boxes*Pack, with zeros counted as 1. For example,
        ' Amount 80 with Boxes 4 and Pack 5 gives 4.
        sSQL &= " AVGCostP =(SUM(Amount)/SUM((CASE WHEN Boxes = 0 THEN 1 ELSE Boxes END)*(CASE WHEN Pack = 0 THEN 1 ELSE Pack END)))"


        sSQL += " FROM qryProductOrderLines WHERE cost <> 0.0 AND DueDate >= '" + DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND DueDate <= '" + DateTo.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        ' The subquery can return several parent recipes, so lines for all of them are pooled
        ' together.
        sSQL += " AND OriginalRecipeId in ( SELECT ParentRecipeId FROM tblcombos WHERE comboid = " + RecipeId.ToString() + " )"

        If Not VendorIds = -1 Then
            sSQL += " AND VendorId IN  (" + VendorIds.ToString() + ")"
        End If
        sSQL += " GROUP BY Vendor, VendorId  Order by avgCostProduct ASC"


        Return GetDataTable(sSQL)
    End Function


    ''' <summary>
    ''' Single-row version of GetProductCostPerStem: the same filters and formulas apply, but the
    ''' figures are pooled across all vendors.
    ''' </summary>
    Public Function GetProductCostPerStemAVG(ByVal RecipeId As Integer, ByVal VendorIds As Integer, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable

        Dim sSQL As String

        sSQL = "SELECT SUM(Boxes) AS Boxes, SUM(cost) AS Cost, "
        sSQL &= " SUM(Pack) AS Packs, COUNT(*) AS Lines, MAX(Pack) AS maxPack, "
        sSQL &= " MIN(pack) AS minPack, avgCostProduct = SUM(cost)/COUNT(*), "
        sSQL &= " AVGCostP =(SUM(Amount)/SUM((CASE WHEN Boxes = 0 THEN 1 ELSE Boxes END)*(CASE WHEN Pack = 0 THEN 1 ELSE Pack END)))"


        sSQL += " FROM qryProductOrderLines WHERE cost <> 0.0 AND DueDate >= '" + DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND DueDate <= '" + DateTo.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND OriginalRecipeId in ( SELECT ParentRecipeId FROM tblcombos WHERE comboid = " + RecipeId.ToString() + " )"

        If Not VendorIds = -1 Then
            sSQL += " AND VendorId IN  (" + VendorIds.ToString() + ")"
        End If
        sSQL += "Order by avgCostProduct ASC"


        Return GetDataTable(sSQL)


    End Function

    ''' <summary>
    ''' Most recent NumberOfOrders product order lines that match the combo-parent and vendor
    ''' filters, newest due date first.
    ''' </summary>
    Public Function GetTheLastNProductOrders(ByVal NumberOfOrders As Integer, ByVal RecipeId As Integer, ByVal VendorIds As Integer, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable

        Dim sSQL As String

        sSQL = " SELECT TOP " + NumberOfOrders.ToString() + "* "
        sSQL += " FROM qryProductOrderLines WHERE cost <> 0.0 AND DueDate >= '" + DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND DueDate <= '" + DateTo.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'"
        sSQL += " AND OriginalRecipeId in ( SELECT ParentRecipeId FROM tblcombos WHERE comboid = " + RecipeId.ToString() + " )"

        If Not VendorIds = -1 Then
            sSQL += " AND VendorId IN  (" + VendorIds.ToString() + ")"
        End If
        sSQL += " ORDER BY DueDate DESC"

        Return GetDataTable(sSQL)


    End Function

#Region "Demand"

    ''' <summary>
    ''' Expands the order lines due within a range into their component recipes. A combo line yields
    ''' one row per recipe linked in tblComboRecipes. A line with no combo link yields one row that
    ''' names itself as its own component.
    ''' </summary>
    Public Function GetSingleProductNeeds(ByVal DueDateFrom As Date, ByVal DueDateTo As Date) As DataTable
        Dim sSQL As String
        Dim p_Componentfields As String
        Dim p_groups As String

        sSQL = ""
        p_Componentfields = ""
        p_groups = ""
        ' This list serves as the GROUP BY. Since no aggregate is selected, grouping only removes
        ' duplicate line/component pairs.
        p_groups = " dbo.tblOrderLines.ProductId, dbo.tblOrderLines.RecipeId, dbo.tblOrderLines.IsCombo,  dbo.tblOrderLines.Name, dbo.tblRecipes.ProductId, dbo.tblRecipes.RecipeId, dbo.tblRecipes.Name "
        p_Componentfields = p_groups
        ' Each Replace turns a tblRecipes column in the SELECT list into an IsNull fallback to the
        ' order line's own value. The GROUP BY still uses the raw columns from p_groups.
        p_Componentfields = p_Componentfields.Replace("dbo.tblRecipes.ProductId", "IsNull(dbo.tblRecipes.ProductId, dbo.tblOrderLines.ProductId) AS ComponentProductId")
        p_Componentfields = p_Componentfields.Replace("dbo.tblRecipes.RecipeId", "IsNull(dbo.tblRecipes.RecipeId, dbo.tblOrderLines.RecipeId) AS ComponentRecipeId")
        p_Componentfields = p_Componentfields.Replace("dbo.tblRecipes.Name", "IsNull(dbo.tblRecipes.Name, dbo.tblOrderLines.Name) AS ComponentName")

        ' The RIGHT OUTER JOIN keeps every order line, even one with no combo link, which is why
        ' the IsNull fallbacks are needed. The range runs from 00:00 of DueDateFrom to 23:59 of
        ' DueDateTo, and lines with Boxes of 0 or less are excluded.
        sSQL = "  SELECT " & p_Componentfields & _
               " FROM dbo.tblComboRecipes INNER JOIN  " & _
               " dbo.tblRecipes ON dbo.tblComboRecipes.RecipeId = dbo.tblRecipes.RecipeId RIGHT OUTER JOIN  " & _
               " dbo.tblOrderLines INNER JOIN  " & _
               " dbo.tblOrders ON dbo.tblOrderLines.OrderId = dbo.tblOrders.OrderId ON" & _
               " dbo.tblComboRecipes.ComboId = dbo.tblOrderLines.RecipeId" & _
               " WHERE dbo.tblOrders.DueDate >= '" & DueDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND dbo.tblOrders.DueDate <= '" & DueDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' AND dbo.tblOrderLines.Boxes > 0" & _
               " GROUP BY " & p_groups & _
               " ORDER BY ComponentProductId, ComponentRecipeId ASC "

        Return GetDataTable(sSQL, 3600)

    End Function

    ''' <summary>
    ''' Sums the bunches sold and the bunches still pending per recipe from qrySingleProductSold
    ''' over a date range, on a date column chosen by the caller. Every id list uses "-1" to mean
    ''' "no filter". Daily adds one row per date, and IncludeCustomer adds one row per customer.
    ''' </summary>
    Public Function GetNeeds(ByVal SaleOrderTypes As String, ByVal ProductTypeIds As String, ByVal CustomerIds As String, ByVal CustomerGroupIds As String, _
                             ByVal DateColumn As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal Daily As Boolean, ByVal IncludeCustomer As Boolean, _
                             ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sSQL As String
        Dim HasNull As Boolean = False
        DateColumn = SqlIdentifier(DateColumn)

        ' Code prefixes the recipe id with two letters chosen by ProductId 0–4 and zero-pads it to
        ' five digits, so RecipeId 42 with ProductId 1 becomes "BR-00042". Any other ProductId
        ' makes the CASE NULL, and with it the whole Code.
        sSQL = " SELECT CASE ProductId WHEN 0 THEN 'BQ' WHEN 1 THEN 'BR' WHEN 2 THEN 'AR' WHEN 3 THEN 'CB' WHEN 4 THEN 'BK' END + '-' + REPLICATE('0', 5 - LEN(RecipeId)) + CAST(RecipeId AS varchar) AS Code, "
        sSQL &= " ProductId, RecipeId, Name, SUM(Bunches) AS Bunches, SUM(BunchesPending) AS BunchesPending, MIN(" + DateColumn + ") AS MinDueDate "
        ' With Daily set, the date column is selected under the fixed alias DueDate and grouped as
        ' well, so MinDueDate equals that day.
        If Daily Then
            sSQL &= ", " + DateColumn + " AS DueDate "
        End If
        If IncludeCustomer Then
            sSQL &= ", CustomerId, Customer "
        End If
        sSQL &= " FROM qrySingleProductSold "
        ' The dates are passed as text with " 00:00" and " 23:59" appended, so callers supply
        ' date-only values that the server can read.
        sSQL += " WHERE (" + DateColumn + " >= '" + SqlText(DateFrom) + " 00:00') AND (" + DateColumn + " <= '" + SqlText(DateTo) + " 23:59') "

        If Not SaleOrderTypes = "-1" Then
            sSQL += " AND SaleTypeId IN(" + IdList(SaleOrderTypes) + ") "
        End If

        If Not ProductTypeIds = "-1" Then
            sSQL += " AND ProductId IN(" + IdList(ProductTypeIds) + ") "
        End If

        ' The customer-group filter overrides the customer filter: when group ids are given,
        ' CustomerIds is ignored.
        If Not CustomerGroupIds = "-1" Then
            ' NULL entries stay in the list; every other entry must be an integer id.
            IdList(CustomerGroupIds.Replace("NULL", ""))
            If Not CustomerGroupIds.IndexOf("NULL") = -1 Then
                HasNull = True
            End If

            sSQL += " AND "
            ' For example, "3,5,NULL" becomes "(GroupId IN(3,5,NULL) OR GroupId IS NULL)". The IN
            ' never matches NULL, so the OR clause is what brings in rows with no group.
            If HasNull Then
                sSQL += "("
            End If
            sSQL += "GroupId IN(" + CustomerGroupIds + ") "
            If HasNull Then
                sSQL += " OR GroupId IS NULL )"
            End If

        Else
            ' CustomerIds is used only when no customer-group filter is set.
            If Not CustomerIds = "-1" Then
                sSQL += " AND CustomerId IN(" + IdList(CustomerIds) + ") "
            End If
        End If

        ' The GROUP BY must list the same optional columns added to the SELECT above, or the query
        ' would fail for Daily and IncludeCustomer.
        sSQL += " GROUP BY ProductId, Name, RecipeId "
        If Daily Then
            sSQL += ", " + DateColumn
        End If
        If IncludeCustomer Then
            sSQL &= ", CustomerId, Customer "
        End If
        sSQL += OrderByClause(SortBy, SortMode)

        Return GetDataTable(sSQL, 3600)
    End Function

    ''' <summary>
    ''' Builds a dated production plan from daily needs. Each recipe's due date is moved earlier by
    ''' a lead time that depends on its task in dtNeeds. Excluded recipes are removed. Inventory,
    ''' transit and to-buy columns are added for the caller to fill in.
    ''' </summary>
    Public Function GetProductionPlan(ByVal SaleOrderTypes As String, ByVal ProductTypeIds As String, ByVal CustomerIds As String, ByVal CustomerGroupIds As String, _
                             ByVal DateColumn As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal CutoffTime As String, _
                             ByVal HMDaysInAdvance As Integer, ByVal FMDaysInAdvance As Integer, ByVal ExcludedProductsRecipeId As List(Of Integer), ByVal dtNeeds As DataTable) As DataTable

        ' The plan is always daily and never split by customer, sorted by DueDate and then
        ' RecipeId. Only DateColumn, DateFrom, DateTo and the filter lists come from the caller.
        Dim dtPlan As DataTable = GetNeeds(SaleOrderTypes, ProductTypeIds, CustomerIds, CustomerGroupIds, DateColumn, DateFrom, DateTo, True, False, "DueDate, RecipeId", "ASC")

        ' TaskId starts empty and is filled only for recipes that appear in dtNeeds.
        dtPlan.Columns.Add("TaskId", Type.GetType("System.Int16"))

        ' The date shift is applied once per matching need row, so a recipe listed twice in
        ' dtNeeds is moved back twice.
        For Each Need As DataRow In dtNeeds.Rows
            Dim aRows() As DataRow = dtPlan.Select("RecipeId = " & Need("RecipeId").ToString())

            For Each Row As DataRow In aRows
                Dim Date2 As Date = CDate(Row("DueDate"))

                ' TaskId 0 uses HMDaysInAdvance and any other value uses FMDaysInAdvance. For
                ' example, a due date on the 10th with HMDaysInAdvance 2 becomes the 8th.
                If Need("TaskId") = 0 Then
                    Date2 = Date2.Subtract(New System.TimeSpan(HMDaysInAdvance, 0, 0, 0))
                Else
                    Date2 = Date2.Subtract(New System.TimeSpan(FMDaysInAdvance, 0, 0, 0))
                End If
                Row("DueDate") = Date2
                Row("TaskId") = Need("TaskId")
                Row.AcceptChanges()
            Next
        Next
        dtPlan.AcceptChanges()

        ' Each deleted row is still present, marked Deleted, until AcceptChanges runs;
        ' AcceptChanges then removes it from Rows for good.
        For Each ProductId As Integer In ExcludedProductsRecipeId
            Dim aRows() As DataRow = dtPlan.Select("RecipeId = " & ProductId.ToString())
            For Each Row As DataRow In aRows
                Row.Delete()
            Next
            dtPlan.AcceptChanges()
        Next

        'Inventory stuff
        Dim Column As DataColumn
        Column = New DataColumn("BunchesInInventory", Type.GetType("System.Double"))
        ' When a column with a DefaultValue is added to a table that already has rows, those rows
        ' take the default, so every plan row starts at 0.
        Column.DefaultValue = 0
        If Not dtPlan.Columns.Contains("BunchesInInventory") Then dtPlan.Columns.Add(Column)

        Column = New DataColumn("BunchesInTransit", Type.GetType("System.Double"))
        Column.DefaultValue = 0
        If Not dtPlan.Columns.Contains("BunchesInTransit") Then dtPlan.Columns.Add(Column)

        'To buy stuff
        If Not dtPlan.Columns.Contains("BunchesToBuy") Then dtPlan.Columns.Add("BunchesToBuy", Type.GetType("System.Double"), "BunchesPending")

        ' The BunchesToBuy column on the returned table is an expression column equal to
        ' BunchesPending, so it is read-only and follows any change to BunchesPending.
        Return dtPlan

    End Function

    ''' <summary>
    ''' Current stock per single-product recipe, summed from qrySingleProductsPurchased. The HAVING
    ''' clause drops recipes whose total is zero or negative.
    ''' </summary>
    Public Function GetProductsInventory() As DataTable
        Dim sSQL As String

        sSQL = " SELECT ProductId, RecipeId, Name, SUM(BunchesInInventory) AS BunchesInInventory "
        sSQL &= " FROM qrySingleProductsPurchased "
        sSQL &= " GROUP BY ProductId, RecipeId, Name "
        sSQL &= " HAVING SUM(BunchesInInventory) > 0 "

        Return GetDataTable(sSQL, 3600)
    End Function

#End Region

End Class

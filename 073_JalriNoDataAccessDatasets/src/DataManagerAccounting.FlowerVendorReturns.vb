' Keeps monthly flower return figures per vendor: it reads rows from tblFlowerVendorReturns,
' writes remaining units back, and works out how returned stems are split among vendors. The split
' takes two private steps over in-memory DataTables. GetPurchasesToDistributeByVendor totals
' non-rejected purchased stems per vendor for each flower key found in the returns.
' GetVendorsAndPercentageOfDistribution then turns those totals, plus the previous month's
' remaining units, into a share for each vendor and key, so it must be given the first step's
' output. Both steps use the column layout from GetTableStructure, where a key is a type plus
' whichever grade, color and variety are set, and a missing part is DBNull.
Imports System.Data.SqlClient
Imports System.Linq
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities.Accounting
Imports System.Collections.Generic
Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities

Partial Public Class DataManagerAccounting
    Inherits DataManagerCommon

#Region "Flower Vendor Returns"

    ''' <summary>
    ''' Runs on the caller's command, so the update uses whatever connection and transaction the
    ''' caller has attached to it. Grade, color and variety are not in the WHERE clause, so every
    ''' row of that vendor and type for the month gets the same RemainingUnits value.
    ''' </summary>
    Public Sub UpdateRemainingUnits(ByVal VendorId As Integer, ByVal Year As Integer, ByVal Month As Integer, ByVal FlowerTypeId As Integer, ByVal RemainingUnits As Integer, ByRef Command As SqlCommand)
        Try
            ' Replaces any earlier text on the shared command; all four filter values are
            ' Integers, so only their digits are spliced into the statement.
            Command.CommandType = CommandType.Text
            Dim sQuery = "UPDATE tblFlowerVendorReturns SET "
            sQuery += " RemainingUnits = " & RemainingUnits.ToString
            sQuery += " WHERE VendorId = " & VendorId.ToString & " AND "
            sQuery += " Year = " & Year.ToString & " AND "
            sQuery += " Month = " & Month.ToString & " AND "
            sQuery += " FlowerTypeId = " & FlowerTypeId.ToString


            Command.CommandText = sQuery
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try


    End Sub

    ''' <summary>
    ''' Builds one row per vendor and flower key holding the stems that vendor bought for the keys
    ''' named in the returns. dtPurchases needs FlowerTypeId, VendorId, FlowerGradeId,
    ''' FlowerColorId, FlowerVarietyId, Rejected and StemsPurchased, and dtDistinctVendors needs
    ''' VendorId.
    ''' </summary>
    Private Function GetPurchasesToDistributeByVendor(ByVal dtPurchases As DataTable, ByVal dtFlowerReturns As DataTable, ByVal dtDistinctVendors As DataTable) As DataTable

        ' VendorId is added on top of the shared layout because the percentage step filters and
        ' totals by vendor.
        Dim dtPurchasesToDistributeByVendor As DataTable = GetTableStructure()

        Dim dataColumnVendor As New DataColumn()
        dataColumnVendor.ColumnName = "VendorId"
        dataColumnVendor.DataType = Type.GetType("System.Int32")
        dataColumnVendor.AllowDBNull = False
        dtPurchasesToDistributeByVendor.Columns.Add(dataColumnVendor)

        ' Each return row picks one branch below, from most to least specific. When color is
        ' missing, the row falls to the type-only branch even if grade or variety is set.
        For Each drFlowerReturns As DataRow In dtFlowerReturns.Rows
            Dim FlowerTypeId As Integer
            Dim FlowerColorId As System.Nullable(Of Integer) = Nothing
            Dim FlowerVarietyId As System.Nullable(Of Integer) = Nothing
            Dim FlowerGradeId As System.Nullable(Of Integer) = Nothing

            ' The values pass through ToString and are converted back to Integer implicitly, so a
            ' DBNull type would fail here; the other three parts stay Nothing when DBNull.
            FlowerTypeId = drFlowerReturns("FlowerTypeId").ToString

            If drFlowerReturns("FlowerColorId") IsNot DBNull.Value Then FlowerColorId = drFlowerReturns("FlowerColorId").ToString

            If drFlowerReturns("FlowerGradeId") IsNot DBNull.Value Then FlowerGradeId = drFlowerReturns("FlowerGradeId").ToString

            If drFlowerReturns("FlowerVarietyId") IsNot DBNull.Value Then FlowerVarietyId = drFlowerReturns("FlowerVarietyId").ToString

            For Each dr As DataRow In dtDistinctVendors.Rows
                Dim VendorId As Integer = dr("VendorId")
                Dim StemsPurchased As Object

                Dim Stems As Object

                ' With the full key known, the matching purchases are summed and added as they
                ' are, without subtracting anything the result already holds.
                If FlowerColorId IsNot Nothing AndAlso FlowerVarietyId IsNot Nothing AndAlso FlowerGradeId IsNot Nothing Then
 
                        ' Example: vendor 5 has non-rejected purchases of 40 and 20 stems for type
                        ' 1, grade 1, color 2, variety 3, so a row with 60 stems is added; a sum
                        ' of 0 adds nothing.
                        StemsPurchased = dtPurchases.AsEnumerable().Where(Function(Rows As DataRow) Rows.Field(Of Integer)("FlowerTypeId") = FlowerTypeId AndAlso Rows.Field(Of Integer)("VendorId") = VendorId AndAlso Rows.Field(Of Integer)("FlowerGradeId") = FlowerGradeId AndAlso Rows.Field(Of Integer)("FlowerColorId") = FlowerColorId AndAlso Rows.Field(Of Integer)("FlowerVarietyId") = FlowerVarietyId And Rows.Field(Of Boolean)("Rejected") = False).Select(Function(Rows As DataRow) Rows.Field(Of Integer)("StemsPurchased")).Sum

                        If StemsPurchased > 0 Then
                            Dim drPurchase As DataRow = dtPurchasesToDistributeByVendor.NewRow()
                            drPurchase("VendorId") = VendorId
                            drPurchase("FlowerTypeId") = FlowerTypeId
                            drPurchase("FlowerColorId") = FlowerColorId
                            drPurchase("FlowerGradeId") = FlowerGradeId
                            drPurchase("FlowerVarietyId") = FlowerVarietyId
                            drPurchase("Stems") = StemsPurchased
                            dtPurchasesToDistributeByVendor.Rows.Add(drPurchase)
                        End If
                ElseIf FlowerColorId IsNot Nothing AndAlso FlowerVarietyId IsNot Nothing Then
                        ' Grade is not part of this filter, so purchases of every grade with this
                        ' color and variety are counted.
                        StemsPurchased = dtPurchases.AsEnumerable().Where(Function(Rows As DataRow) Rows.Field(Of Integer)("FlowerTypeId") = FlowerTypeId AndAlso Rows.Field(Of Integer)("VendorId") = VendorId AndAlso Rows.Field(Of Integer)("FlowerColorId") = FlowerColorId AndAlso Rows.Field(Of Integer)("FlowerVarietyId") = FlowerVarietyId And Rows.Field(Of Boolean)("Rejected") = False).Select(Function(Rows As DataRow) Rows.Field(Of Integer)("StemsPurchased")).Sum

                        ' Stems already given to this vendor for the same type, color and variety,
                        ' including rows with a grade, are subtracted. Example: 100 stems bought,
                        ' 60 already added by an earlier grade-1 return, so 40 is added with grade
                        ' left DBNull. This depends on the more specific return rows coming
                        ' earlier in dtFlowerReturns.
                        Stems = dtPurchasesToDistributeByVendor.AsEnumerable().Where(Function(Records As DataRow) Records.Field(Of Integer)("FlowerTypeId") = FlowerTypeId AndAlso Records.Field(Of Integer)("VendorId") = VendorId AndAlso Records.Field(Of Integer)("FlowerVarietyId") = FlowerVarietyId AndAlso Records.Field(Of Integer)("FlowerColorId") = FlowerColorId).Select(Function(Records As DataRow) Records.Field(Of Integer)("Stems")).Sum

                        ' Nothing is added when the difference is zero or negative, so a vendor
                        ' whose stems are all accounted for gets no extra row.
                        Dim TStems As Integer = StemsPurchased - Stems
                        If TStems > 0 Then
                            Dim drPurchase As DataRow = dtPurchasesToDistributeByVendor.NewRow()
                            drPurchase("VendorId") = VendorId
                            drPurchase("FlowerTypeId") = FlowerTypeId
                            drPurchase("FlowerColorId") = FlowerColorId
                            drPurchase("FlowerVarietyId") = FlowerVarietyId
                            drPurchase("Stems") = TStems
                            dtPurchasesToDistributeByVendor.Rows.Add(drPurchase)
                        End If
                ElseIf FlowerColorId IsNot Nothing AndAlso FlowerGradeId IsNot Nothing Then
                        ' Same pattern as the color and variety branch, but keyed on grade and
                        ' color; variety is ignored in the sum.
                        StemsPurchased = dtPurchases.AsEnumerable().Where(Function(Rows As DataRow) Rows.Field(Of Integer)("FlowerTypeId") = FlowerTypeId AndAlso Rows.Field(Of Integer)("VendorId") = VendorId AndAlso Rows.Field(Of Integer)("FlowerGradeId") = FlowerGradeId AndAlso Rows.Field(Of Integer)("FlowerColorId") = FlowerColorId And Rows.Field(Of Boolean)("Rejected") = False).Select(Function(Rows As DataRow) Rows.Field(Of Integer)("StemsPurchased")).Sum

                        ' Rows already added for this grade and color are subtracted whatever
                        ' their variety, so stems counted under a specific variety are not counted
                        ' twice.
                        Stems = dtPurchasesToDistributeByVendor.AsEnumerable().Where(Function(Records As DataRow) Records.Field(Of Integer)("FlowerTypeId") = FlowerTypeId AndAlso Records.Field(Of Integer)("VendorId") = VendorId AndAlso Records.Field(Of Integer)("FlowerGradeId") = FlowerGradeId AndAlso Records.Field(Of Integer)("FlowerColorId") = FlowerColorId).Select(Function(Records As DataRow) Records.Field(Of Integer)("Stems")).Sum

                        Dim TStems As Integer = StemsPurchased - Stems
                        If TStems > 0 Then
                            Dim drPurchase As DataRow = dtPurchasesToDistributeByVendor.NewRow()
                            drPurchase("VendorId") = VendorId
                            drPurchase("FlowerTypeId") = FlowerTypeId
                            drPurchase("FlowerColorId") = FlowerColorId
                            drPurchase("FlowerGradeId") = FlowerGradeId
                            drPurchase("Stems") = TStems
                            dtPurchasesToDistributeByVendor.Rows.Add(drPurchase)
                        End If
                ElseIf FlowerColorId IsNot Nothing Then
                        ' Color only: all non-rejected purchases of this type and color for the
                        ' vendor are counted.
                        StemsPurchased = dtPurchases.AsEnumerable().Where(Function(Rows As DataRow) Rows.Field(Of Integer)("FlowerTypeId") = FlowerTypeId AndAlso Rows.Field(Of Integer)("VendorId") = VendorId AndAlso Rows.Field(Of Integer)("FlowerColorId") = FlowerColorId And Rows.Field(Of Boolean)("Rejected") = False).Select(Function(Rows As DataRow) Rows.Field(Of Integer)("StemsPurchased")).Sum

                        ' Everything already added for this vendor, type and color is subtracted,
                        ' whatever its grade or variety.
                        Stems = dtPurchasesToDistributeByVendor.AsEnumerable().Where(Function(Records As DataRow) Records.Field(Of Integer)("FlowerTypeId") = FlowerTypeId AndAlso Records.Field(Of Integer)("VendorId") = VendorId AndAlso Records.Field(Of Integer)("FlowerColorId") = FlowerColorId).Select(Function(Records As DataRow) Records.Field(Of Integer)("Stems")).Sum

                        Dim TStems As Integer = StemsPurchased - Stems
                        If TStems > 0 Then
                            Dim drPurchase As DataRow = dtPurchasesToDistributeByVendor.NewRow()
                            drPurchase("VendorId") = VendorId
                            drPurchase("FlowerTypeId") = FlowerTypeId
                            drPurchase("FlowerColorId") = FlowerColorId
                            drPurchase("Stems") = TStems
                            dtPurchasesToDistributeByVendor.Rows.Add(drPurchase)
                        End If
                Else

                        'No me estan dando color, pero si sucediera seria un error esto no es posible
                        StemsPurchased = dtPurchases.AsEnumerable().Where(Function(Rows As DataRow) Rows.Field(Of Integer)("FlowerTypeId") = FlowerTypeId AndAlso Rows.Field(Of Integer)("VendorId") = VendorId And Rows.Field(Of Boolean)("Rejected") = False).Select(Function(Rows As DataRow) Rows.Field(Of Integer)("StemsPurchased")).Sum

                        ' Type-only fallback: every row already added for this vendor and type is
                        ' subtracted, so only stems not tied to a more specific key remain.
                        Stems = dtPurchasesToDistributeByVendor.AsEnumerable().Where(Function(Records As DataRow) Records.Field(Of Integer)("FlowerTypeId") = FlowerTypeId AndAlso Records.Field(Of Integer)("VendorId") = VendorId).Select(Function(Records As DataRow) Records.Field(Of Integer)("Stems")).Sum

                        Dim TStems As Integer = StemsPurchased - Stems
                        If TStems > 0 Then
                            Dim drPurchase As DataRow = dtPurchasesToDistributeByVendor.NewRow()
                            drPurchase("VendorId") = VendorId
                            drPurchase("FlowerTypeId") = FlowerTypeId
                            drPurchase("Stems") = TStems
                            dtPurchasesToDistributeByVendor.Rows.Add(drPurchase)
                        End If
                End If
            Next
        Next

        ' The result is empty when there are no returns or when no vendor has stems left over for
        ' any key.
        Return dtPurchasesToDistributeByVendor

    End Function

    ''' <summary>
    ''' For each return key, gives each vendor that has stems in dtPurchasesToDistributeByVendor a
    ''' share: the vendor's stems plus its previous-month remaining units, divided by all vendors'
    ''' stems for that key.
    ''' </summary>
    Private Function GetVendorsAndPercentageOfDistribution(ByVal Year As Integer, ByVal Month As Integer, ByVal dtPurchasesToDistributeByVendor As DataTable, ByVal dtFlowerReturns As DataTable) As DataTable

        Dim dtVendorPercentage As New DataTable()

        Dim StemsPurchased As Integer
        Dim PreviousStems As Integer
        Dim Percent As Single
        Dim TotalStems As Integer
        Dim sQuery As String

        ' AddMonths rolls across the year boundary, so month 1 becomes month 12 of Year - 1.
        Dim datePreviousMonth As New DateTime(Year, Month, 1)
        datePreviousMonth = datePreviousMonth.AddMonths(-1)
        ' The previous month's rows for all vendors are loaded once and then filtered in memory
        ' for each vendor and key.
        Dim dtFlowerReturnsPreviousMonth As DataTable = GetDataTable("SELECT * FROM tblFlowerVendorReturns WHERE Year = " & datePreviousMonth.Year.ToString & " AND Month = " & datePreviousMonth.Month.ToString)

        ' The output has the key columns plus the share, with grade, color and variety nullable to
        ' match the distribution table.
        dtVendorPercentage.Columns.Add("VendorId", Type.GetType("System.Int32"))
        dtVendorPercentage.Columns.Add("FlowerTypeId", Type.GetType("System.Int32"))

        Dim dataColumnColor As New DataColumn()
        dataColumnColor.ColumnName = "FlowerColorId"
        dataColumnColor.DataType = Type.GetType("System.Int32")
        dataColumnColor.AllowDBNull = True
        dataColumnColor.DefaultValue = Nothing
        dtVendorPercentage.Columns.Add(dataColumnColor)


        Dim dataColumnGrade As New DataColumn()
        dataColumnGrade.ColumnName = "FlowerGradeId"
        dataColumnGrade.DataType = Type.GetType("System.Int32")
        dataColumnGrade.AllowDBNull = True
        dataColumnGrade.DefaultValue = Nothing
        dtVendorPercentage.Columns.Add(dataColumnGrade)

        Dim dataColumnVariety As New DataColumn()
        dataColumnVariety.ColumnName = "FlowerVarietyId"
        dataColumnVariety.DataType = Type.GetType("System.Int32")
        dataColumnVariety.AllowDBNull = True
        dataColumnVariety.DefaultValue = Nothing
        dtVendorPercentage.Columns.Add(dataColumnVariety)

        dtVendorPercentage.Columns.Add("PercentageOfDistribution", Type.GetType("System.Single"))


        For Each drFlowerReturns As DataRow In dtFlowerReturns.Rows


            ' Missing parts become IS NULL rather than being left out, so only distribution rows
            ' with exactly the same key match. A color-only return matches just the rows the
            ' color-only branch added.
            sQuery = " FlowerTypeId = " & drFlowerReturns("FlowerTypeId").ToString

            If drFlowerReturns("FlowerGradeId") IsNot DBNull.Value Then
                sQuery += " AND FlowerGradeId = " & drFlowerReturns("FlowerGradeId").ToString
            Else
                sQuery += " AND FlowerGradeId IS NULL"
            End If

            If drFlowerReturns("FlowerColorId") IsNot DBNull.Value Then
                sQuery += " AND FlowerColorId = " & drFlowerReturns("FlowerColorId").ToString
            Else
                sQuery += " AND FlowerColorId IS NULL"
            End If

            If drFlowerReturns("FlowerVarietyId") IsNot DBNull.Value Then
                sQuery += " AND FlowerVarietyId = " & drFlowerReturns("FlowerVarietyId").ToString
            Else
                sQuery += " AND FlowerVarietyId IS NULL"
            End If
            ' The denominator holds the stems of all vendors for this exact key; previous-month
            ' units are not part of it.
            TotalStems = TryParse(dtPurchasesToDistributeByVendor.Compute("SUM(Stems)", sQuery), TypeCode.Int32, False)

            ' The matching rows are taken before sQuery is overwritten below, so reusing the
            ' variable inside the loop does not change this set.
            Dim dr() As DataRow = dtPurchasesToDistributeByVendor.Select(sQuery)
            For Each drVendor As DataRow In dr

                ' The per-vendor filter is used both on the previous month's returns and on
                ' dtVendorPercentage, since all of them share these column names.
                sQuery = "VendorId = " & drVendor.Item("VendorId").ToString() & " AND  FlowerTypeId = " & drVendor.Item("FlowerTypeId").ToString()
                If drVendor("FlowerGradeId") IsNot DBNull.Value Then
                    sQuery += " AND FlowerGradeId = " & drVendor.Item("FlowerGradeId").ToString
                Else
                    sQuery += " AND FlowerGradeId IS NULL "
                End If

                If drVendor("FlowerColorId") IsNot DBNull.Value Then
                    sQuery += " AND FlowerColorId = " & drVendor.Item("FlowerColorId").ToString
                Else
                    sQuery += " AND FlowerColorId IS NULL "
                End If

                If drVendor("FlowerVarietyId") IsNot DBNull.Value Then
                    sQuery += " AND FlowerVarietyId = " & drVendor.Item("FlowerVarietyId").ToString
                Else
                    sQuery += " AND FlowerVarietyId IS NULL "
                End If

                ' Remaining units left from the previous month for the same vendor and exact key;
                ' they are added to the numerator only.
                PreviousStems = TryParse(dtFlowerReturnsPreviousMonth.Compute("SUM(RemainingUnits)", sQuery), TypeCode.Int32, False)

                StemsPurchased = CType(drVendor.Item("Stems"), Integer)

                ' A key that appears in several return rows would otherwise give a vendor more
                ' than one share row; only the first is kept.
                If dtVendorPercentage.Select(sQuery).Length = 0 Then
                    Dim dr2 As DataRow = dtVendorPercentage.NewRow()
                    Percent = 0
                    ' Example: vendor A has 60 stems and 10 previous remaining units, vendor B has
                    ' 40 stems and none, so the total is 100, A gets (60+10)/100 = 0.7 and B gets
                    ' 0.4. The / operator yields a Double that is narrowed to Single. The first
                    ' step adds only positive Stems rows, and TotalStems includes this row, so the
                    ' divisor is not zero.
                    If StemsPurchased > 0 Then Percent = (StemsPurchased + PreviousStems) / TotalStems
                    dr2("VendorId") = drVendor("VendorId")
                    dr2("FlowerTypeId") = drVendor("FlowerTypeId")

                    ' Key parts that are DBNull are left unset, so the new row keeps the column
                    ' default.
                    If drVendor("FlowerGradeId") IsNot DBNull.Value Then dr2("FlowerGradeId") = drVendor("FlowerGradeId")

                    If drVendor("FlowerColorId") IsNot DBNull.Value Then dr2("FlowerColorId") = drVendor("FlowerColorId")

                    If drVendor("FlowerVarietyId") IsNot DBNull.Value Then dr2("FlowerVarietyId") = drVendor("FlowerVarietyId")

                    dr2("PercentageOfDistribution") = Percent
                    dtVendorPercentage.Rows.Add(dr2)
                    ' Only this row is marked Unchanged; the table's other pending state is not
                    ' touched.
                    dr2.AcceptChanges()
                End If
            Next

        Next

        Return dtVendorPercentage

    End Function

    ''' <summary>
    ''' Shared layout of type, grade, color, variety and stems. Type and Stems cannot be null and
    ''' Stems defaults to 0, while the three key parts may be DBNull.
    ''' </summary>
    Protected Function GetTableStructure() As DataTable
        Dim dataTable As New DataTable()

        Dim dataColumnType As New DataColumn()
        dataColumnType.ColumnName = "FlowerTypeId"
        dataColumnType.DataType = Type.GetType("System.Int32")
        dataColumnType.AllowDBNull = False
        dataTable.Columns.Add(dataColumnType)

        Dim dataColumnColor As New DataColumn()
        dataColumnColor.ColumnName = "FlowerColorId"
        dataColumnColor.DataType = Type.GetType("System.Int32")
        dataColumnColor.AllowDBNull = True
        dataColumnColor.DefaultValue = Nothing
        dataTable.Columns.Add(dataColumnColor)

        Dim dataColumnGrade As New DataColumn()
        dataColumnGrade.ColumnName = "FlowerGradeId"
        dataColumnGrade.DataType = Type.GetType("System.Int32")
        dataColumnGrade.AllowDBNull = True
        dataColumnGrade.DefaultValue = Nothing
        dataTable.Columns.Add(dataColumnGrade)

        Dim dataColumnVariery As New DataColumn()
        dataColumnVariery.ColumnName = "FlowerVarietyId"
        dataColumnVariery.DataType = Type.GetType("System.Int32")
        dataColumnVariery.AllowDBNull = True
        dataColumnVariery.DefaultValue = Nothing
        dataTable.Columns.Add(dataColumnVariery)

        Dim dataColumnStems As New DataColumn()
        dataColumnStems.ColumnName = "Stems"
        dataColumnStems.DataType = Type.GetType("System.Int32")
        dataColumnStems.AllowDBNull = False
        dataColumnStems.DefaultValue = 0
        dataTable.Columns.Add(dataColumnStems)

        Return dataTable

    End Function

    ''' <summary>
    ''' Every column of the returns for one vendor, year, month and flower type, with no joins.
    ''' </summary>
    Public Function GetFlowerVendorReturns(ByVal VendorId As Integer, ByVal Year As Integer, ByVal Month As Integer, ByVal TypeId As Integer) As DataTable
        Dim sQuery As String = "SELECT * "
        sQuery += " FROM tblFlowerVendorReturns WHERE Year = " & Year.ToString & " AND Month = " & Month.ToString & " AND FlowerTypeId = " & TypeId.ToString & " AND VendorId = " & VendorId.ToString
        Return GetDataTable(sQuery)
    End Function

    ''' <summary>
    ''' Returns for one year and month with vendor, type, variety, color and grade names joined in.
    ''' LEFT OUTER JOIN keeps a return row even when a lookup row is absent, leaving that name
    ''' DBNull.
    ''' </summary>
    Public Function GetFlowerVendorReturns(ByVal Year As Integer, ByVal Month As Integer, ByVal VendorIds As String)

        Dim sQuery As String = " SELECT tblFlowerVendorReturns.FlowerVendorReturnId, tblFlowerVendorReturns.VendorId, tblFlowerVendorReturns.Year, tblFlowerVendorReturns.Month, "
        sQuery += " tblFlowerVendorReturns.FlowerTypeId, tblFlowerVendorReturns.FlowerGradeId, tblFlowerVendorReturns.FlowerColorId, "
        sQuery += " tblFlowerVendorReturns.FlowerVarietyId, tblFlowerVendorReturns.Units, tblFlowerVendorReturns.StemPrice, tblFlowerVendorReturns.StemCost, "
        sQuery += " tblFlowerVendorReturns.Amount, tblFlowerVendorReturns.RemainingUnits, tblFlowerColors.Name AS Color, tblFlowerGrades.Name AS Grade, "
        sQuery += " tblFlowers.Variety, tblFlowerTypes.Name AS Type, tblVendors.Name AS Vendor "
        sQuery += " FROM tblFlowerVendorReturns LEFT OUTER JOIN "
        sQuery += " tblVendors ON tblFlowerVendorReturns.VendorId = tblVendors.VendorId LEFT OUTER JOIN "
        sQuery += " tblFlowerTypes ON tblFlowerVendorReturns.FlowerTypeId = tblFlowerTypes.TypeId LEFT OUTER JOIN "
        sQuery += " tblFlowers ON tblFlowerVendorReturns.FlowerVarietyId = tblFlowers.FlowerId LEFT OUTER JOIN "
        sQuery += " tblFlowerColors ON tblFlowerVendorReturns.FlowerColorId = tblFlowerColors.ColorId LEFT OUTER JOIN "
        sQuery += " tblFlowerGrades ON tblFlowerVendorReturns.FlowerGradeId = tblFlowerGrades.GradeId "
        sQuery += " WHERE Year = " & Year.ToString & " AND Month = " & Month.ToString

        ' "-1" means all vendors. Otherwise the comma list is parsed and entries that are not
        ' integers are dropped, so "3, x,7" becomes IN (3,7) and only re-formatted integers reach
        ' the SQL text.
        If VendorIds <> "-1" Then
            Dim vendorIdList As New List(Of String)
            For Each vendorIdText As String In If(VendorIds, "").Split(","c)
                Dim parsedId As Integer
                If Integer.TryParse(vendorIdText.Trim, parsedId) Then vendorIdList.Add(parsedId.ToString)
            Next
            If vendorIdList.Count > 0 Then
                sQuery += " AND tblFlowerVendorReturns.VendorId IN (" & String.Join(",", vendorIdList) & ")"
            Else
                ' Nothing, or a list with no valid ids, gives "1 = 0" so the result is empty
                ' rather than unfiltered.
                sQuery += " AND 1 = 0"
            End If
        End If

        ' In SQL Server NULL sorts lowest, so DESC puts rows that have a grade, color or variety
        ' ahead of rows without one within each type. That puts the more specific keys first,
        ' which is the order the subtraction in GetPurchasesToDistributeByVendor relies on.
        sQuery += " ORDER BY FlowerTypeId ASC, FlowerGradeId DESC, FlowerColorId DESC, FlowerVarietyId DESC "

        Return GetDataTable(sQuery)



    End Function

#End Region

End Class

Imports System.Data
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.Enums

Partial Public Class DBManagerFlowers
    Inherits DBManagerCommon

#Region "Flower Type And Grade"

#Region "Weekly Flowers Cost"

    ''' <summary>
    ''' Saves a batch of base costs and per-week cost coefficients inside one transaction. For each
    ''' entry it upserts a row in tblBaseFlowersCost, then replaces that combination's rows in
    ''' tblWeeklyFlowersCost week by week. All statements share one command bound to the
    ''' transaction, so either the whole batch commits or none of it does. The same list is
    ''' returned, with each inserted weekly coefficient's Id filled in.
    ''' </summary>
    Public Function SaveWeeklyFlowersCostCoefficients(ByVal WeeklyFlowerCostCoefficients As List(Of WeeklyFlowerCostCoefficient)) As List(Of WeeklyFlowerCostCoefficient)
        Dim cnn As New SqlConnection(ConnString)
        Dim tran As SqlTransaction
        Dim cmd As New SqlCommand
        Dim strSQL As String = ""
        Dim NextId, insert As Integer
        Dim GradAdded As Boolean = False
        Dim NewPrice As String
        Dim NewBaseId As Integer

        Try
            cnn.Open()
            tran = cnn.BeginTransaction()
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = tran

            ' GradAdded is reset for every entry, so one flower's grade lookup never carries over
            ' to the next.
            For Each DFG As WeeklyFlowerCostCoefficient In WeeklyFlowerCostCoefficients
                GradAdded = False

                ' A grade Id of -1 is ambiguous. If tblFlowerTypesAndGrades holds a row for this
                ' type with GradeId -1, then -1 is a real stored grade and is matched literally.
                ' Otherwise it means no grade and is matched as NULL. Example: type 7 with one
                ' such row gives a count of 1, so GradAdded is True and the lookup uses
                ' "FlowerGradeId = -1"; with a count of 0 it uses "FlowerGradeId IS NULL".
                If DFG.FlowerGrade.Id = -1 Then
                    strSQL = "SELECT ISNULL(COUNT(*),0) AS CountLines FROM tblFlowerTypesAndGrades WHERE TypeId = " & DFG.FlowerType.Id.ToString & " AND GradeId = -1"
                    insert = GetScalar(strSQL, cmd)

                    If insert > 0 Then
                        GradAdded = True
                    End If
                End If

                ' Check if a value is entered for this price
                strSQL = " Select BaseFlowerCostId FROM tblBaseFlowersCost WHERE FlowerTypeId = " & DFG.FlowerType.Id.ToString
                strSQL &= " AND FlowerColorId = " & DFG.FlowerColor.Id.ToString

                ' A variety Id of -1 always maps to a NULL FlowerVarietyId, both in this lookup
                ' and in the inserts below.
                If DFG.FlowerVariety.Id = -1 Then
                    strSQL &= " AND FlowerVarietyId IS NULL"
                Else
                    strSQL &= " AND FlowerVarietyId = " & DFG.FlowerVariety.Id.ToString
                End If

                If DFG.FlowerGrade.Id = -1 And Not GradAdded Then
                    strSQL &= " AND FlowerGradeId IS NULL"
                Else
                    strSQL &= " AND FlowerGradeId = " & DFG.FlowerGrade.Id.ToString
                End If

                cmd.CommandText = strSQL

                ' ExecuteScalar returns Nothing when no base cost row matches, which leaves
                ' NewPrice empty and selects the insert branch. Otherwise NewPrice holds the
                ' existing BaseFlowerCostId, and that key is reused in the UPDATE.
                NewPrice = cmd.ExecuteScalar

                If String.IsNullOrEmpty(NewPrice) Then
                    ' New Price Insert into tblBaseFlowersCost

                    If DFG.BaseCost > 0 Then
                        ' GetNextID receives the transactional command, so the id lookup runs
                        ' inside the same transaction as the inserts.
                        NewBaseId = GetNextID("tblBaseFlowersCost", "BaseFlowerCostId", cmd)

                        strSQL = "INSERT INTO [dbo].[tblBaseFlowersCost]([BaseFlowerCostId],[FlowerTypeId],[FlowerGradeId],[FlowerColorId],[FlowerVarietyId],[BaseCost]) VALUES (" + FormatSQLString(NewBaseId)

                        If DFG.FlowerType.Id = -1 Then
                            strSQL &= ", NULL"
                        Else
                            strSQL += "," + FormatSQLString(DFG.FlowerType.Id)
                        End If

                        ' The NULL-or-literal grade choice must match the lookup above; otherwise
                        ' the inserted row would not be found by the same lookup on the next save.
                        If DFG.FlowerGrade.Id = -1 And Not GradAdded Then
                            strSQL &= ", NULL"
                        Else
                            strSQL += "," + FormatSQLString(DFG.FlowerGrade.Id)
                        End If
                        GradAdded = False

                        strSQL += "," + FormatSQLString(DFG.FlowerColor.Id)

                        If DFG.FlowerVariety.Id = -1 Then
                            strSQL &= ", NULL"
                        Else
                            strSQL += "," + FormatSQLString(DFG.FlowerVariety.Id)
                        End If

                        strSQL += "," + FormatSQLString(DFG.BaseCost) + ")"
                    End If
                Else
                    ' Update row in tblBaseFlowersCost with new Cost

                    strSQL = "Update  [dbo].[tblBaseFlowersCost] set BaseCost = " & FormatSQLString(DFG.BaseCost) & " Where BaseFlowerCostId = " & NewPrice
                End If

                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()

                ' Each week's rows for this type, grade, color and variety are deleted first, then
                ' re-inserted only when the coefficient is positive. A zero coefficient therefore
                ' removes that week's cost.
                For Each DGWC As WeeklyCostCoefficient In DFG.WeeklyCostCoefficient
                    If Not IsDBNull(DGWC) Then
                        ' Unlike the base cost lookup, the grade is matched here by its literal
                        ' Id, so a grade of -1 is compared as the value -1.
                        strSQL = " DELETE FROM tblWeeklyFlowersCost WHERE FlowerTypeId = " & DFG.FlowerType.Id.ToString & " AND WeekId = " & DGWC.WeekId.ToString

                        strSQL &= " AND FlowerGradeId = " & DFG.FlowerGrade.Id.ToString & " AND FlowerColorId = " & DFG.FlowerColor.Id.ToString

                        If DFG.FlowerVariety.Id = -1 Then
                            strSQL &= " AND FlowerVarietyId IS NULL"
                        Else
                            strSQL &= " AND FlowerVarietyId = " & DFG.FlowerVariety.Id.ToString
                        End If

                        cmd.CommandText = strSQL
                        cmd.ExecuteNonQuery()

                        If DGWC.CostCoefficient > 0 Then
                            NextId = GetNextID("tblWeeklyFlowersCost", "WeeklyFlowerCostId", cmd)
                            ' The new key is written back onto the caller's coefficient object, so
                            ' the returned list carries the stored ids.
                            DGWC.Id = NextId

                            strSQL = "INSERT INTO [dbo].[tblWeeklyFlowersCost]([WeeklyFlowerCostId],[WeekId],[FlowerTypeId],[FlowerGradeId],[FlowerColorId],[FlowerVarietyId],[Cost]) VALUES (" + FormatSQLString(NextId) + "," + FormatSQLString(DGWC.WeekId) + "," + FormatSQLString(DFG.FlowerType.Id) + "," + FormatSQLString(DFG.FlowerGrade.Id) + "," + FormatSQLString(DFG.FlowerColor.Id)
                            If DFG.FlowerVariety.Id = -1 Then
                                strSQL &= ", NULL"
                            Else
                                strSQL += "," + FormatSQLString(DFG.FlowerVariety.Id)
                            End If
                            strSQL += "," + FormatSQLString(DGWC.CostCoefficient) + ")"

                            cmd.CommandText = strSQL
                            cmd.ExecuteNonQuery()
                        End If
                    End If
                Next
            Next
            ' The commit happens only after every entry and week has been written. Any exception
            ' rolls back the whole batch and is rethrown, so the list is returned only after a
            ' successful commit.
            tran.Commit()
        Catch ex As Exception
            WeeklyFlowerCostCoefficients = Nothing
            If tran IsNot Nothing Then tran.Rollback()
            Throw ex
        Finally
            ' The finally block releases the transaction, command and connection on both the
            ' success path and the failure path.
            cnn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cmd.Dispose()
            cnn.Dispose()
        End Try
        Return WeeklyFlowerCostCoefficients
    End Function

#End Region

#Region "Get Flowers Combination"

    ''' <summary>
    ''' Lists the type, color, grade and variety combinations for one flower type from
    ''' qryFlowersCombination, skipping generic types and colors. The result is Nothing when the
    ''' type cannot be loaded.
    ''' </summary>
    Public Function GetFlowersCombinationByFlowerType(ByVal FlowerTypeId As Integer, Optional ByVal FlowerColorIds As List(Of Integer) = Nothing, Optional ByVal FlowerGradeIds As List(Of Integer) = Nothing) As List(Of ThinFlower)
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing
        Dim TheFlowerType As ThinFlowerType = GetThinFlowerType(FlowerTypeId)

        Dim TheResult As New List(Of ThinFlower)
        Dim WhereGrades As String = ""
        Dim WhereColors As String = ""

        If TheFlowerType Is Nothing Then Return Nothing

        ' Passing Nothing means no filter, while passing an empty list means match nothing. An
        ' empty list gets -1 added (which changes the caller's list), so the query filters on
        ' "IN(-1)" instead of dropping the filter.
        If Not FlowerGradeIds Is Nothing AndAlso FlowerGradeIds.Count = 0 Then FlowerGradeIds.Add(-1)
        If Not FlowerColorIds Is Nothing AndAlso FlowerColorIds.Count = 0 Then FlowerColorIds.Add(-1)

        ' The ids are joined into a comma list for the IN clause. Example: {3, 5} becomes "3,5",
        ' giving " AND GradeId IN(3,5)".
        If Not FlowerGradeIds Is Nothing Then
            For Each GradeId As Integer In FlowerGradeIds
                WhereGrades &= GradeId.ToString & ","
            Next
            WhereGrades = WhereGrades.TrimEnd(",".ToCharArray)
        End If

        If Not FlowerColorIds Is Nothing Then
            For Each ColorId As Integer In FlowerColorIds
                WhereColors &= ColorId.ToString & ","
            Next
            WhereColors = WhereColors.TrimEnd(",".ToCharArray)
        End If

        ' Types tracked at variety level return one row per variety. Other types use DISTINCT with
        ' NULL variety columns, collapsing all varieties into one row per color and grade.
        If TheFlowerType.VarietyLevel Then
            cmd.CommandText = "SELECT TypeId, FlowerName AS Name, ColorId, ColorName AS Color, GradeId, GradeName AS Grade, VarietyId, VarietyName AS Variety, IsGenericType, IsGenericColor, VarietyLevel " + _
             " FROM qryFlowersCombination WHERE TypeId = " + FlowerTypeId.ToString + " AND IsGenericType = 0 AND IsGenericColor = 0 " + _
             IIf(Not String.IsNullOrWhiteSpace(WhereGrades), " AND GradeId IN(" & WhereGrades & ")", "") + _
             IIf(Not String.IsNullOrWhiteSpace(WhereColors), " AND ColorId IN(" & WhereColors & ")", "") + _
             " ORDER BY Name, Color, Grade, VarietyName ASC"
        Else
            cmd.CommandText = "SELECT DISTINCT TypeId, FlowerName AS Name, ColorId, ColorName AS Color, GradeId, GradeName AS Grade, NULL AS VarietyId, NULL AS Variety, IsGenericType, IsGenericColor, VarietyLevel " + _
             " FROM qryFlowersCombination WHERE TypeId = " + FlowerTypeId.ToString + " AND IsGenericType = 0 AND IsGenericColor = 0 " + _
             IIf(Not String.IsNullOrWhiteSpace(WhereGrades), " AND GradeId IN(" & WhereGrades & ")", "") + _
             IIf(Not String.IsNullOrWhiteSpace(WhereColors), " AND ColorId IN(" & WhereColors & ")", "") + _
             " ORDER BY Name, Color, Grade, Variety ASC"
        End If

        ' The connection is opened before the Try, so a failed open propagates without reaching
        ' the cleanup block.
        cnn.Open()
        Try
            cmd.Connection = cnn
            dr = cmd.ExecuteReader
            While dr.Read
                ' LoadThinFlower maps each row. It relies on the column aliases (Name, Color,
                ' Grade, Variety) chosen above, so both query branches must keep them.
                TheResult.Add(LoadThinFlower(dr))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
            cmd.Dispose()
            cnn.Close()
            cnn.Dispose()
        End Try

        Return TheResult
    End Function

    ''' <summary>
    ''' Returns every GradeId present for the type in qryFlowersCombination, with duplicates removed
    ''' by the query.
    ''' </summary>
    Public Function GetDistinctFlowerGradeIdsByFlowerType(ByVal FlowerTypeId As Integer) As List(Of Integer)
        Dim TheResult As New List(Of Integer)
        Dim dt As New DataTable
        Dim strSQL As String = ""

        strSQL = "SELECT DISTINCT GradeId FROM qryFlowersCombination WHERE TypeId = " & FlowerTypeId.ToString
        dt = GetDataTable(strSQL)
        For Each dr As DataRow In dt.Rows
            TheResult.Add(dr("GradeId"))
        Next
        Return TheResult
    End Function

#End Region

#Region "Get Post Harvest workgroup variations"

    ''' <summary>
    ''' Sums planned stems for one flower type on one calendar day, grouped by the caller's columns.
    ''' Columns is inserted verbatim into both the SELECT list and the GROUP BY, so it must be a
    ''' comma-separated list of plain column names from the query.
    ''' </summary>
    Public Function GetPostHarvestWorkGroupsDataTable(ByVal FlowerTypeId As Integer, ByVal DatePlanned As DateTime, ByVal Columns As String) As DataTable
        Dim strSQL As String = ""

        ' NationalPercentage is the constant 1 on every row.
        strSQL = " SELECT SUM(qryProductionPlanningOrderLineProductsFlowers.TotaStems) AS TotalStems, (1) AS NationalPercentage, " & Columns.ToString

        strSQL &= " FROM  qryProductionPlanningOrderLineProductsFlowers "

        strSQL &= " WHERE qryProductionPlanningOrderLineProductsFlowers.IsPrimary = 1 AND qryProductionPlanningOrderLineProductsFlowers.FlowerTypeId = " & FlowerTypeId.ToString & " AND "

        ' The day is the half-open range from midnight of DatePlanned up to midnight of the next
        ' day. Both bounds use the invariant yyyyMMdd format, so the time of day in DatePlanned is
        ' ignored and the server's culture does not matter.
        strSQL &= " qryProductionPlanningOrderLineProductsFlowers.DatePlanned >= '" & DatePlanned.Date.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND qryProductionPlanningOrderLineProductsFlowers.DatePlanned < '" & DatePlanned.Date.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' "

        ' Only primary flowers with a positive stem count are included.
        strSQL &= " AND qryProductionPlanningOrderLineProductsFlowers.TotaStems > 0"

        strSQL &= " GROUP BY " & Columns.ToString

        Return GetDataTable(strSQL)
    End Function

#End Region

#Region "Get Flower From Variety Code"

    ''' <summary>
    ''' Resolves an inventory item Identifier to a flower in two steps. The first step finds the
    ''' harvest zone's FlowerVarietyId through the inventory and farm harvest joins. The second
    ''' reads that flower's type and primary color from tblFlowers.
    ''' </summary>
    Public Function GetThinFlowerFromIdentifier(ByVal Identifier As Integer) As ThinFlower
        Dim TheResult As ThinFlower = Nothing
        Dim strSQL As String = ""

        strSQL = "SELECT     tblInventoryItems.Pack, tblFarmHarvestZones.FlowerVarietyId, tblFarmHarvestInventoryItems.FarmHarvestInventoryItemId "
        strSQL &= "   FROM         tblInventoryItems INNER JOIN "
        strSQL &= "   tblFarmHarvestInventoryItems ON tblInventoryItems.InventoryItemId = tblFarmHarvestInventoryItems.InventoryItemId INNER JOIN "
        strSQL &= "   tblFarmHarvestZones ON tblFarmHarvestInventoryItems.FarmHarvestZoneId = tblFarmHarvestZones.FarmHarvestZoneId "
        strSQL &= "   WHERE         tblInventoryItems.Identifier =   @Identifier  "

        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand(strSQL, cnn)
        Dim FlowerVarietyId As Integer

        cmd.Parameters.AddWithValue("@Identifier", Identifier)

        Try
            cnn.Open()
            Using dr As SqlDataReader = cmd.ExecuteReader
                While dr.Read
                    ' Only the first matching row is used. If no row matches, FlowerVarietyId
                    ' keeps its default of 0, and the second query runs with FlowerId 0.
                    FlowerVarietyId = dr.GetInt32(dr.GetOrdinal("FlowerVarietyId"))
                    Exit While
                End While
            End Using

            strSQL = "SELECT TypeId, FlowerId, PrimaryColorId FROM tblFlowers WHERE FlowerId = @FlowerId"

            Dim iTypeId As Nullable(Of Integer) = Nothing
            Dim iFlowerId As Nullable(Of Integer) = Nothing
            Dim iPrimaryColorId As Nullable(Of Integer) = Nothing

            cmd.CommandText = strSQL
            ' The command and its open connection are reused, so the previous parameter must be
            ' cleared before @FlowerId is added.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@FlowerId", FlowerVarietyId)

            Using dr As SqlDataReader = cmd.ExecuteReader
                While dr.Read
                    iTypeId = dr.GetInt32(dr.GetOrdinal("TypeId"))
                    iFlowerId = dr.GetInt32(dr.GetOrdinal("FlowerId"))
                    iPrimaryColorId = dr.GetInt32(dr.GetOrdinal("PrimaryColorId"))
                    Exit While
                End While
            End Using

            ' If tblFlowers returns no row, the type and color stay Nothing when they are passed
            ' to GetThinFlower.
            TheResult = GetThinFlower(iTypeId, FlowerVarietyId, 0, iPrimaryColorId)

        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
        End Try

        Return TheResult
    End Function

    ''' <summary>
    ''' Resolves an external code of a given code type to a flower: first its FlowerId from
    ''' tblFlowersCodes, then its type and primary color from tblFlowers.
    ''' </summary>
    Public Function GetThinFlowerFromVarietyCode(ByVal VarietyCode As String, ByVal CodeType As StandardCodeType) As ThinFlower
        Dim strSQL As String
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim iFlowerId As Nullable(Of Integer)
        Dim TheResult As ThinFlower = Nothing

        cmd.CommandText = "SELECT FlowerId FROM tblFlowersCodes WHERE Code = @Code and CodeTypeId = @CodeTypeId"
        cmd.Parameters.AddWithValue("@Code", VarietyCode)
        cmd.Parameters.AddWithValue("@CodeTypeId", CodeType.Id)

        cnn.Open()
        Try
            cmd.Connection = cnn
            ' ExecuteScalar returns Nothing when the code is unknown, which leaves the Nullable
            ' without a value. The early return still runs the finally block, so the command and
            ' connection are released.
            iFlowerId = cmd.ExecuteScalar

            If Not iFlowerId.HasValue Then Return Nothing

            strSQL = "SELECT TypeId, FlowerId, PrimaryColorId FROM tblFlowers WHERE FlowerId = @FlowerId"

            Dim iTypeId As Nullable(Of Integer) = Nothing
            Dim iReadFlowerId As Nullable(Of Integer) = Nothing
            Dim iPrimaryColorId As Nullable(Of Integer) = Nothing

            cmd.CommandText = strSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@FlowerId", iFlowerId)

            Using dr As SqlDataReader = cmd.ExecuteReader
                While dr.Read
                    iTypeId = dr.GetInt32(dr.GetOrdinal("TypeId"))
                    iReadFlowerId = dr.GetInt32(dr.GetOrdinal("FlowerId"))
                    iPrimaryColorId = dr.GetInt32(dr.GetOrdinal("PrimaryColorId"))
                    Exit While
                End While
            End Using

            ' The FlowerId found through the code is passed to GetThinFlower, while the type and
            ' primary color come from the tblFlowers row. If that row is missing, both stay
            ' Nothing.
            TheResult = GetThinFlower(iTypeId, iFlowerId, 0, iPrimaryColorId)

        Catch ex As Exception
            Throw ex
        Finally
            cmd.Dispose()
            cnn.Close()
            cnn.Dispose()
        End Try

        Return TheResult
    End Function

#End Region

#Region "Get Flower Types And Colors Variety Level"

    ''' <summary>
    ''' Returns every column of each type and color pair that is flagged VarietyLevel = 1.
    ''' </summary>
    Public Function GetFlowerTypeAndColorsActiveVarietyLevel() As DataTable
        Dim strSQL As String

        strSQL = " SELECT * FROM tblFlowerTypesAndColors WHERE VarietyLevel = 1"
        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Reports whether one type and color pair is tracked at variety level. If no row matches,
    ''' ExecuteScalar returns Nothing, which converts to False. Any error also returns False rather
    ''' than being thrown, so False can mean "not variety level", "not found" or "query failed".
    ''' </summary>
    Public Function GetFlowerTypeAndColorVarietyLevel(ByVal TypeId As Integer, ByVal ColorId As Nullable(Of Integer)) As Boolean
        Dim strSQL As String
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        cmd.Connection = cnn
        cnn.Open()

        Try
            strSQL = " SELECT VarietyLevel FROM tblFlowerTypesAndColors"
            strSQL &= " WHERE TypeId = " + TypeId.ToString + " AND ColorId = " + ColorId.ToString
            cmd.CommandText = strSQL
            Return cmd.ExecuteScalar
        Catch ex As Exception
            Return False
        Finally
            cmd.Dispose()
            cnn.Close()
            cnn.Dispose()
        End Try

    End Function

#End Region

#End Region
End Class

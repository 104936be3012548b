' Builds and runs the queries behind the post-harvest reports: flower reception, bunching,
' inventory outputs and snapshots, grades, arrival times, returns and packing, each returned as a
' DataTable. Most methods take a date range as strings and either pass it straight to a stored
' procedure through the inherited GetDataTableInStoredProcedure, or parse it with CDate and write
' it as invariant yyyyMMdd text into SQL that is then run by GetDataTable. Any caller text spliced
' into SQL (id lists, column lists, sort keys, sort modes, dates) first goes through one of the
' private validators at the end, which throw ArgumentException on a mismatch. Three methods open
' their own SqlConnection instead of using the base helpers. The class keeps no state of its own,
' so the methods can be called in any order.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.DataAccess

Imports JalriNo.Common.DataAccess

''' <summary>
''' Every public method is a single round trip that returns a DataTable. Shared helpers and the
''' connection come from DataManagerCommon and the private Shared validators below.
''' </summary>
Public Class DataManagerPostHarvestReports
    Inherits DataManagerCommon

#Region "Public Functions"
    ''' <summary>
    ''' Forwards the connection string to DataManagerCommon. No other state is set, so a constructed
    ''' instance is ready for any query method.
    ''' </summary>
    Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")
    End Sub
    ''' <summary>
    ''' The two date strings reach the procedure exactly as given. Their format and whether the end
    ''' day is included are decided inside the procedure, not here.
    ''' </summary>
    Public Function GetPostHarvestReceptionFlowers(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim StoredProcedureName As String = "[GetPostHarvestReception]"
        Return GetDataTableInStoredProcedure(StoredProcedureName,
                            New SqlClient.SqlParameter("@DateFrom", DateFrom),
                            New SqlClient.SqlParameter("@DateTo", DateTo))
    End Function

    ''' <summary>
    ''' Same raw-string hand-off as GetPostHarvestReceptionFlowers, but to the combined
    ''' reception-and-bunch procedure.
    ''' </summary>
    Public Function GetPostHarvestReceptionAndBoncheoFlowers(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim StoredProcedureName As String = "[GetReceptionAndBunchPMC]"
        Return GetDataTableInStoredProcedure(StoredProcedureName,
                            New SqlClient.SqlParameter("@DateFrom", DateFrom),
                            New SqlClient.SqlParameter("@DateTo", DateTo))
    End Function

    ''' <summary>
    ''' Raw date strings again go straight to the procedure, which returns both assignment kinds its
    ''' name lists in one table.
    ''' </summary>
    Public Function GetAssignmentBoncheo(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim StoredProcedureName As String = "[GetAssignmentBoncheoTraditionalAndCEP]"
        Return GetDataTableInStoredProcedure(StoredProcedureName,
                            New SqlClient.SqlParameter("@DateFrom", DateFrom),
                            New SqlClient.SqlParameter("@DateTo", DateTo))
    End Function

    ''' <summary>
    ''' Ad hoc query over the output view. A DateFrom or DateTo that CDate cannot read raises
    ''' InvalidCastException before any SQL is sent.
    ''' </summary>
    Public Function GetInventoryOutput(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim SQLText As String = ""

        SQLText = "SELECT * FROM JalreRia.qryPoscosechaFlorSalidaDeInventarioRecepcion_Es "
        ' CDate parses with the current culture. The range is inclusive from DateFrom 00:00 to
        ' DateTo 23:59:00.
        SQLText += "WHERE FechaHoraSalida BETWEEN '" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND '" & CDate(DateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
        Return (GetDataTable(SQLText))
    End Function

    ''' <summary>
    ''' Stored-procedure counterpart of GetInventoryOutput. Instead of reparsing, it appends "
    ''' 00:00" and " 23:59" to the caller's text, so DateFrom and DateTo must be date-only strings
    ''' the server can read. A value that already carries a time would end up with two time parts.
    ''' </summary>
    Public Function GetInventoryOutputByStoreProcedure(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim StoredProcedureName As String = "[JalreRia].[GetPoscosechaFlorSalidaDeInventarioRecepcion_Es]"

        Return GetDataTableInStoredProcedure(StoredProcedureName,
                            New SqlClient.SqlParameter("@DateFrom", DateFrom & " 00:00"),
                            New SqlClient.SqlParameter("@DateTo", DateTo & " 23:59"))
    End Function

    ''' <summary>
    ''' Consolidated reception with a fixed set of ten columns, limited to BoxType 2 and to the
    ''' whole-day window used throughout this class.
    ''' </summary>
    Public Function GetPostHarvestCosolidatedReception(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim SQLText As String = ""

        ' The columns are spelled out, so callers binding by name get exactly these ten, whatever
        ' else the view exposes.
        SQLText = " SELECT Variedad, Flor, Color, Bloque, FechaRecepcion, TotalTallos, SemanaRecepcion, TotalCajas,TipoEmpaque, Bodega FROM JalreRia.qryPoscosechaRecepcionFlores_Es "
        SQLText += " WHERE FechaHoraRecepcion BETWEEN '" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND '" & CDate(DateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
        ' Keeps only rows whose BoxType is 2, the same value GetArrivalTime keeps for its
        ' reception rows.
        SQLText += " AND BoxType = 2 "
        Return (GetDataTable(SQLText, 300))
    End Function

    ''' <summary>
    ''' Classification performance over whole days, filtered on the view's Fecha column with the
    ''' same 00:00 to 23:59 bounds as the other text queries.
    ''' </summary>
    Public Function GetPerformanceClassification(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim SQLText As String = ""

        SQLText = "SELECT * FROM JalreRia.QryPoscosechaClasificacionRendimiento "
        SQLText += "WHERE Fecha BETWEEN '" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND '" & CDate(DateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
        Return (GetDataTable(SQLText, 120))
    End Function

    ''' <summary>
    ''' Procedure form of GetPerformanceClassification, with the same " 00:00"/" 23:59" suffixes
    ''' appended to the caller's unparsed date strings.
    ''' </summary>
    Public Function GetPerformanceClassificationByStoreProcedure(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim StoredProcedureName As String = "[JalreRia].[GetPoscosechaClasificacionRendimiento]"

        Return GetDataTableInStoredProcedure(StoredProcedureName,
                            New SqlClient.SqlParameter("@DateFrom", DateFrom & " 00:00"),
                            New SqlClient.SqlParameter("@DateTo", DateTo & " 23:59"))
    End Function

    ''' <summary>
    ''' National-flower rows for the day range, read straight from the view.
    ''' </summary>
    Public Function GetNationalFlower(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim SQLText As String = ""

        SQLText = "SELECT * FROM JalreRia.qryPoscosechaFlorNacional_Es "
        SQLText += "WHERE Fecha BETWEEN '" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND '" & CDate(DateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
        ' Rows come back sorted by Fecha, then Bloque, then Variedad, so report code can group
        ' adjacent rows without sorting again.
        SQLText += "ORDER BY Fecha, Bloque, Variedad "
        Return (GetDataTable(SQLText))
    End Function
    ''' <summary>
    ''' CDate parses each date and ToShortDateString writes it back in the current culture's short
    ''' format, so the procedure receives culture-dependent text rather than yyyyMMdd.
    ''' </summary>
    Public Function GetNationalFlowerCauses(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim SQLText As String = ""
        Dim StoredProcedureName As String = "GetPoscosechaFlorNacionalDesagregada_Es"
        Return GetDataTableInStoredProcedure(StoredProcedureName,
                            New SqlClient.SqlParameter("@DateFrom", CDate(DateFrom).ToShortDateString),
                            New SqlClient.SqlParameter("@DateTo", CDate(DateTo).ToShortDateString))

    End Function

    ''' <summary>
    ''' Overload that runs whatever procedure the caller names with the caller's parameters. The
    ''' compiler picks it when SqlParameter values follow the first argument instead of a second
    ''' date string.
    ''' </summary>
    Public Function GetNationalFlower(ByVal StoredProcedureName As String, ByVal ParamArray ArrayParameters() As SqlClient.SqlParameter) As DataTable
        Return GetDataTableInStoredProcedure(StoredProcedureName, ArrayParameters)
    End Function

    ''' <summary>
    ''' Fixed historical-inventory procedure. The caller builds the parameters, and none are checked
    ''' here.
    ''' </summary>
    Public Function GetInventoryHistory(ByVal ParamArray ArrayParameters() As SqlClient.SqlParameter) As DataTable
        Dim StoredProcedureName As String = "GetPostharvestHistoricalInventory"
        Return GetDataTableInStoredProcedure(StoredProcedureName, ArrayParameters)
    End Function

    ''' <summary>
    ''' Inventory snapshot at the end of the day DateFrom. A box counts if it was received by 23:59
    ''' that day and either never left or left at or after 00:00 the next day.
    ''' </summary>
    Public Function GetInventoryHistory(ByVal DateFrom As String) As DataTable
        Dim SQLText As String = ""
        SQLText = "SELECT BoxId, Boxes, StemsPerBunch, BunchesPerBox, TotalStems, StemsPerBox, ReceptionDate, ReceptionEmployee, Pack, Status, DateCreated, FlowerType, FlowerVariety, FlowerColor, DateOut, InventoryZone, BlockCode, FarmHarvestBlockId, BoxSizeCode, BarCode "
        SQLText += "FROM qryPostHarvestReceptions "
        ' AddDays(1) moves the exit cutoff to the next midnight. For example, a box received at
        ' 08:00 on DateFrom that left at 22:00 the same day is excluded, while one that left at
        ' 00:00 the following day is included.
        SQLText += "WHERE ReceptionDate <= '" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' AND (DateOut is null or dateout >= '" & CDate(DateFrom).AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00')"
        Return (GetDataTable(SQLText))
    End Function

    ''' <summary>
    ''' DateTo is ByRef but never assigned, so the caller's variable is left unchanged. Parsing and
    ''' the day window follow GetInventoryOutput.
    ''' </summary>
    Public Function GetOtherOutputs(ByVal DateFrom As String, ByRef DateTo As String) As DataTable
        Dim SQLText As String = ""
        ' Adds a computed Anulada column: 'Si' when CanceladoPor holds a value and 'No' when it is
        ' NULL. Cancelled outputs therefore stay in the list, flagged.
        SQLText = "SELECT *, CASE WHEN CanceladoPor IS NULL THEN 'No' ELSE 'Si' END AS Anulada FROM [JalreRia].[qryPoscosechaOtrasSalidas] "
        SQLText += "WHERE FechaHora BETWEEN '" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND '" & CDate(DateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "

        Return (GetDataTable(SQLText))
    End Function

    ''' <summary>
    ''' No filter at all: returns the whole inventory reception view as it stands at call time.
    ''' </summary>
    Public Function GetInventoryReception() As DataTable
        Dim SQLText As String = ""
        SQLText = "SELECT * FROM [JalreRia].[qryPoscosechaInventarioRecepcion_Es] "

        Return (GetDataTable(SQLText))
    End Function


    ''' <summary>
    ''' Combines two bunching views for the same FechaBonchado window. Because both sides use SELECT
    ''' *, the views must expose the same number of columns with compatible types in the same order,
    ''' or the server rejects the UNION.
    ''' </summary>
    Public Function GetConsolidatedBoncheo(ByVal DateFrom As String, ByRef DateTo As String) As DataTable
        Dim SQLText As String = ""
        SQLText = "SELECT * FROM [JalreRia].[qryPoscosechaBoncheo_Gen] "
        SQLText += "WHERE FechaBonchado BETWEEN '" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND '" & CDate(DateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
        ' UNION ALL keeps every row from both views, including exact duplicates. The second view
        ' is named without the JalreRia schema, so it resolves through the connection's default
        ' schema.
        SQLText += "UNION ALL SELECT * FROM qryPoscosechaBoncheo_CEP WHERE FechaBonchado BETWEEN '" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND '" & CDate(DateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
        ' Passes 120 as the extra GetDataTable argument, as GetPerformanceClassification and
        ' GetPostHarvestCosolidatedReception (300) do, unlike the other text queries.
        Return (GetDataTable(SQLText, 120))
    End Function


    ''' <summary>
    ''' Bunching procedure bounded by a date plus a time of day at each end, instead of whole days.
    ''' </summary>
    Public Function GetConsolidatedBoncheoByProcedure(ByVal DateFrom As String, ByRef DateTo As String, ByVal horaInicial As String, ByVal horaFinal As String) As DataTable
        Dim StoredProcedureName As String = "[JalreRia].[GetPoscosechaBoncheo_Gen]"


        ' The date goes to short-date text in the current culture and the caller's hour is
        ' appended, then Convert.ToDateTime parses the result back under the same culture. For
        ' example, horaInicial "06:00" and horaFinal "18:00" give a window from 06:00 on DateFrom
        ' to 18:00 on DateTo. A malformed hour raises FormatException.
        Dim dateTimeInitial As String = CDate(DateFrom).ToShortDateString() & " " & horaInicial
        Dim dateTimeFinal As String = CDate(DateTo).ToShortDateString() & " " & horaFinal

        ' Both bounds go as DateTime values, so the procedure receives typed dates rather than
        ' text.
        Return GetDataTableInStoredProcedure(StoredProcedureName,
                                         New SqlClient.SqlParameter("@MinDateCreated", Convert.ToDateTime(dateTimeInitial)),
                                         New SqlClient.SqlParameter("@MaxDateCreated", Convert.ToDateTime(dateTimeFinal)))
    End Function

    Public Function GetPackingReportByProcedure(ByVal DateFrom As String, ByRef DateTo As String, ReportType As Integer, Optional StandarCode As String = "", Optional CodeType As String = "", Optional EmployeeId As String = "", Optional FlowerType As String = "", Optional BoxCode As String = "", Optional ScanningEmployeeIds As String = "") As DataTable
        Dim StoredProcedureName As String = "[dbo].[GetPackingReport]"

        ' Optional filters default to an empty string, which is sent as is rather than as NULL.
        ' The scanning employees go to the procedure only when the caller gives some.
        Dim Parameters As SqlClient.SqlParameter() = {New SqlClient.SqlParameter("@FechaIni", DateFrom),
                                         New SqlClient.SqlParameter("@FechaFin", DateTo),
                                         New SqlClient.SqlParameter("@ReportType", ReportType),
                                         New SqlClient.SqlParameter("@StandarCode", StandarCode),
                                         New SqlClient.SqlParameter("@CodeType", CodeType),
                                         New SqlClient.SqlParameter("@EmployeeId", EmployeeId),
                                         New SqlClient.SqlParameter("@BoxCode", BoxCode),
                                         New SqlClient.SqlParameter("@FlowerType", FlowerType)}
        If ScanningEmployeeIds <> "" Then
            ' Concat builds a new sequence and ToArray turns it back into an array with
            ' @ScanningEmployeeIds as the last element. The original eight-element array is not
            ' modified.
            Parameters = Parameters.Concat({New SqlClient.SqlParameter("@ScanningEmployeeIds", ScanningEmployeeIds)}).ToArray()
        End If
        Return GetDataTableInStoredProcedure(StoredProcedureName, Parameters)
    End Function

    ''' <summary>
    ''' Builds exactly the parameter set of GetPackingReportByProcedure but runs
    ''' GetFlowersInventoryLineReturnsReport, so both procedures must accept the same parameter
    ''' names.
    ''' </summary>
    Public Function GetFlowersInventoryLineReturnsReportByProcedure(ByVal DateFrom As String, ByRef DateTo As String, ReportType As Integer, Optional StandarCode As String = "", Optional CodeType As String = "", Optional EmployeeId As String = "", Optional FlowerType As String = "", Optional BoxCode As String = "", Optional ScanningEmployeeIds As String = "") As DataTable
        Dim StoredProcedureName As String = "[dbo].[GetFlowersInventoryLineReturnsReport]"

        Dim Parameters As SqlClient.SqlParameter() = {New SqlClient.SqlParameter("@FechaIni", DateFrom),
                                         New SqlClient.SqlParameter("@FechaFin", DateTo),
                                         New SqlClient.SqlParameter("@ReportType", ReportType),
                                         New SqlClient.SqlParameter("@StandarCode", StandarCode),
                                         New SqlClient.SqlParameter("@CodeType", CodeType),
                                         New SqlClient.SqlParameter("@EmployeeId", EmployeeId),
                                         New SqlClient.SqlParameter("@BoxCode", BoxCode),
                                         New SqlClient.SqlParameter("@FlowerType", FlowerType)}
        ' With ScanningEmployeeIds empty the array keeps its eight parameters. Otherwise a ninth
        ' is appended.
        If ScanningEmployeeIds <> "" Then
            Parameters = Parameters.Concat({New SqlClient.SqlParameter("@ScanningEmployeeIds", ScanningEmployeeIds)}).ToArray()
        End If
        Return GetDataTableInStoredProcedure(StoredProcedureName, Parameters)
    End Function


    ''' <summary>
    ''' Each flower type that appears on at least one harvest reception, listed once thanks to
    ''' DISTINCT. The TypeId &gt; -1 condition drops negative type ids.
    ''' </summary>
    Public Function GetDistinctFlowersTypeReception() As DataTable
        Dim SQLText As String = ""
        SQLText = "SELECT DISTINCT tblFlowerTypes.Name, tblFlowerTypes.TypeId FROM tblFarmHarvestReceptions INNER JOIN tblFlowers ON tblFarmHarvestReceptions.FlowerVarietyId = tblFlowers.FlowerId INNER JOIN tblFlowerTypes ON tblFlowers.TypeId = tblFlowerTypes.TypeId WHERE tblFlowerTypes.TypeId > -1"
        Return (GetDataTable(SQLText))

    End Function

    ''' <summary>
    ''' Every storage zone, unfiltered. GetArrivalTime takes one of these ZoneId values as
    ''' StorageZone, with "-1" meaning no zone filter.
    ''' </summary>
    Public Function GetDistinctStorageFlowersZones() As DataTable
        Dim SQLText As String = ""
        SQLText = " SELECT ZoneId, Name FROM tblFlowerStorageZones  "
        Return (GetDataTable(SQLText))
    End Function

    ''' <summary>
    ''' Distinct grade names for one flower type in a day range, gathered from two tracking sources
    ''' and merged. FlowerTypeId passes through SafeIdList, so text that is not digits throws
    ''' ArgumentException before the query is built.
    ''' </summary>
    Public Function GetGradesFlowers(ByRef FlowerTypeId As String, ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim SQLText As String = ""
        ' First source: classification grades of primary tracking-flower rows. A row with no
        ' matching grade reports '-' through ISNULL, so ungraded flowers still appear as one
        ' entry.
        SQLText = "SELECT DISTINCT RTRIM(Grade) AS Grade FROM (SELECT DISTINCT ISNULL(tblClassificationFlowerGrades.Name, '-') AS Grade FROM tblProductionUnitsTrackingFlowers LEFT OUTER JOIN tblFlowerGrades AS tblClassificationFlowerGrades ON tblProductionUnitsTrackingFlowers.ClassificationFlowerGradeId = tblClassificationFlowerGrades.GradeId "
        SQLText += "WHERE(tblProductionUnitsTrackingFlowers.IsPrimary = 1) AND (tblProductionUnitsTrackingFlowers.FlowerTypeId = " & SafeIdList(FlowerTypeId) & ") " _
                & "AND tblProductionUnitsTrackingFlowers.DateCreated BETWEEN '" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " _
                & "AND '" & CDate(DateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
        ' UNION ALL keeps overlaps between the two sources. The outer DISTINCT over RTRIM(Grade)
        ' then removes them, so 'A ' and 'A' collapse into a single 'A'.
        SQLText += "GROUP BY tblClassificationFlowerGrades.Name UNION ALL "

        ' Second source: primary grades from tracking units with no primary color, matched to the
        ' type through tblFlowerTypes.
        SQLText += "SELECT DISTINCT tblFlowerGrades.Name AS Grade FROM tblProductionUnitsTracking LEFT OUTER JOIN tblFlowerGrades ON tblProductionUnitsTracking.PrimaryFlowerGradeId = tblFlowerGrades.GradeId LEFT OUTER JOIN tblFlowerTypes ON tblProductionUnitsTracking.PrimaryFlowerTypeId = tblFlowerTypes.TypeId "
        SQLText += "WHERE (tblProductionUnitsTracking.PrimaryFlowerColorId IS NULL) AND (tblProductionUnitsTracking.DateCreated BETWEEN '" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " _
                & "AND '" & CDate(DateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59') AND (tblFlowerTypes.TypeId = " & SafeIdList(FlowerTypeId) & ")) AS qryGrades"

        Return (GetDataTable(SQLText))

    End Function

    ''' <summary>
    ''' Pass-through: runs the named procedure with the caller's parameters. It differs from the
    ''' GetNationalFlower overload only by name.
    ''' </summary>
    Public Function GetFlowerBalance(ByVal StoredProcedureName As String, ByVal ParamArray ArrayParameters() As SqlClient.SqlParameter) As DataTable
        Return GetDataTableInStoredProcedure(StoredProcedureName, ArrayParameters)
    End Function

    ''' <summary>
    ''' Raw date strings go to the procedure unchanged, as in GetPostHarvestReceptionFlowers.
    ''' </summary>
    Public Function GetReceptionMaxHour(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim StoredProcedureName As String = "[GetReceptionMaxHour]"

        Return GetDataTableInStoredProcedure(StoredProcedureName,
                            New SqlClient.SqlParameter("@DateFrom", DateFrom),
                            New SqlClient.SqlParameter("@DateTo", DateTo))
    End Function

    ''' <summary>
    ''' Builds one batch that counts arrivals per hour and per minute bucket. A CTE unions harvest
    ''' receptions with the rows returned by dbo.GetDataMoveBoncheo, then an outer query sums the
    ''' counts and adds per-flower 'Total' rows. GroupBy, GroupTime and UnitType choose the shape of
    ''' the columns, and StorageZone and FlowerTypeId narrow the rows.
    ''' </summary>
    Public Function GetArrivalTime(ByRef FlowerTypeId As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal GroupBy As String, ByVal GroupTime As Integer, ByVal UnitType As Integer, ByVal StorageZone As String) As DataTable
        Dim Counter As Integer
        ' Reads the flag from one row of [Settings.General]. The second half of the union
        ' contributes rows only when that flag is 1.
        Dim SQLText As String = "DECLARE @UseCEPPompon INT =(SELECT TOP 1 UseCEPPompon FROM [Settings.General]); "
        ' The first half of qryData draws on harvest receptions joined to inventory, so its
        ' BoxType can be NULL when no inventory row matches.
        SQLText += "WITH qryData AS (SELECT tblflowersInventory.BoxType, "
        Dim GroupByText As String = "GROUP BY "

        ' GroupBy 0 leaves Flower empty and uses the block code, 1 uses flower name and block
        ' code, and any other number puts the reception day into the Block column. CDbl throws
        ' InvalidCastException on non-numeric text.
        If CDbl(GroupBy) = 0 Then
            SQLText += "'' As Flower, dbo.tblFarmHarvestBlocks.Code AS Block,  "
        ElseIf CDbl(GroupBy) = 1 Then
            SQLText += "tblFlowerTypes.Name AS Flower, dbo.tblFarmHarvestBlocks.Code AS Block,  "
            GroupByText += "tblFlowerTypes.Name,  "
        Else
            ' CONVERT style 101 writes the date as mm/dd/yyyy, so Block holds a day instead of a
            ' block code and the rows group per flower per day.
            SQLText += "tblFlowerTypes.Name AS Flower, CONVERT(VARCHAR, tblFarmHarvestReceptions.ReceptionDate, 101) AS Block,  "
            GroupByText += "tblFlowerTypes.Name,  "
        End If

        ' HourCreated is the 0 to 23 hour of the reception. Together with the CASE below it places
        ' each arrival in one hour and minute bucket.
        SQLText += "DATEPART(HH, tblFarmHarvestReceptions.ReceptionDate) AS HourCreated, CASE "

        ' Emits one WHEN per bucket start. With GroupTime 15 the starts are 0, 15, 30 and 45,
        ' covering minutes 0-15, 15-30, 30-45 and 45-60. CASE takes the first matching WHEN, so
        ' minute 15 falls in bucket 0. If GroupTime does not divide 60 (for example 25), minutes
        ' past the last bucket end match no WHEN and get a NULL GroupTime.
        For Counter = 0 To 60 - GroupTime Step GroupTime
            SQLText += " WHEN DATEPART(MI, tblFarmHarvestReceptions.ReceptionDate) BETWEEN " _
                    & Convert.ToString(Counter) & " AND " & Convert.ToString(Counter + GroupTime) & " THEN " & Convert.ToString(Counter)
        Next

        ' UnitType 0 sums the Boxes column and any other value sums TotalStems, but the output
        ' column is named Boxes in both cases. MinuteMin keeps the earliest minute seen in each
        ' group.
        SQLText += " END AS 'GroupTime', SUM(dbo.tblFarmHarvestReceptions." + IIf(UnitType = 0, "Boxes", "TotalStems") + ") AS Boxes, MIN(DATEPART(MI,tblFarmHarvestReceptions.ReceptionDate)) AS MinuteMin  " _
                & "FROM tblFarmHarvestReceptions INNER JOIN tblFlowers ON tblFarmHarvestReceptions.FlowerVarietyId = tblFlowers.FlowerId INNER JOIN " _
                & "tblFlowerTypes ON tblFlowers.TypeId = tblFlowerTypes.TypeId LEFT OUTER JOIN " _
                & "dbo.tblFarmHarvestBlocks ON dbo.tblFarmHarvestReceptions.FarmHarvestBlockId = dbo.tblFarmHarvestBlocks.FarmHarvestBlockId " _
                & " LEFT OUTER JOIN dbo.tblflowersInventory ON tblflowersInventory.POLineId =  tblFarmHarvestReceptions.FarmHarvestReceptionId " _
                & " LEFT OUTER JOIN dbo.tblFlowerStorageZones ON tblFlowerStorageZones.ZoneId = tblflowersInventory.ZoneId " _
                & "WHERE (tblFarmHarvestReceptions.ReceptionDate BETWEEN '" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " _
                & "AND '" & CDate(DateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59') "

        'Filtros de Bodega
        If StorageZone <> "-1" Then
            ' StorageZone goes through SafeIdList before being spliced in. The filter on the
            ' left-joined zone table leaves out receptions that have no inventory zone.
            SQLText += " AND tblFlowerStorageZones.ZoneId = " & SafeIdList(StorageZone) & " "
        End If

        ' A negative FlowerTypeId such as -1 skips the type filter. Otherwise the id is written
        ' into the SQL as given.
        If CDbl(FlowerTypeId) >= 0 Then SQLText += " AND (tblFlowerTypes.TypeId = " & FlowerTypeId & ") "
        ' Grouping on the full ReceptionDate and Boxes keeps each reception separate inside the
        ' CTE. They are merged into buckets only by the outer GROUP BY.
        SQLText += GroupByText & " dbo.tblFarmHarvestBlocks.Code, tblFarmHarvestReceptions.ReceptionDate, dbo.tblFarmHarvestReceptions.Boxes, tblflowersInventory.BoxType "
        ' GroupByText is reset because the second half uses different table aliases (flowerTypes
        ' and FarmHarvestBlocks).
        GroupByText = "GROUP BY "

        ' Second half of the union. Its BoxType is the constant 2, so all of its rows survive the
        ' outer BoxType = 2 filter.
        SQLText += " UNION ALL SELECT 2 AS BoxType, "
        If CDbl(GroupBy) = 0 Then
            SQLText += "'' As Flower, FarmHarvestBlocks.Code AS Block,  "
        ElseIf CDbl(GroupBy) = 1 Then
            SQLText += "flowerTypes.[Name] AS Flower, FarmHarvestBlocks.Code AS Block,  "
            GroupByText += "flowerTypes.[Name],  "
        Else
            SQLText += "flowerTypes.[Name] AS Flower, CONVERT(VARCHAR, dateMoveBoncheo.FechaHoraBonchado, 101) AS Block,  "
            GroupByText += "flowerTypes.[Name],  "
        End If
        SQLText += "DATEPART(HH, dateMoveBoncheo.FechaHoraBonchado) AS HourCreated, CASE "
        For Counter = 0 To 60 - GroupTime Step GroupTime
            SQLText += " WHEN DATEPART(MI, dateMoveBoncheo.FechaHoraBonchado) BETWEEN " _
                    & Convert.ToString(Counter) & " AND " & Convert.ToString(Counter + GroupTime) & " THEN " & Convert.ToString(Counter)
        Next

        ' Each row from dbo.GetDataMoveBoncheo counts as one box whatever UnitType says. The
        ' function receives short-date text in the current culture.
        SQLText += " END AS 'GroupTime', 1 AS Boxes, MIN(DATEPART(MI, dateMoveBoncheo.FechaHoraBonchado)) AS MinuteMin  " _
                   & "FROM dbo.GetDataMoveBoncheo('" & CDate(DateFrom).ToShortDateString & "', '" & CDate(DateTo).ToShortDateString & "') AS dateMoveBoncheo "

        ' The inner joins keep only moved items whose serial number matches an inventory item with
        ' a known flower variety and type. The block join is optional, so Block may be NULL.
        SQLText += "
            INNER JOIN tblInventoryItems AS InventoryItems ON dateMoveBoncheo.SerialNumber = InventoryItems.Identifier
			INNER JOIN tblFarmHarvestInventoryItems ON tblFarmHarvestInventoryItems.InventoryItemId = InventoryItems.InventoryItemId
			INNER JOIN tblFlowers AS Flowers ON tblFarmHarvestInventoryItems.FlowerVarietyId = Flowers.FlowerId
			INNER JOIN tblFlowerTypes AS flowerTypes ON flowerTypes.TypeId=Flowers.TypeId
            LEFT JOIN tblFarmHarvestBlocks AS FarmHarvestBlocks ON tblFarmHarvestInventoryItems.FarmHarvestBlockId = FarmHarvestBlocks.FarmHarvestBlockId"

        ' Ties this whole half to the settings flag. With any flag value other than 1 it returns
        ' no rows and only reception data remains.
        SQLText += " WHERE @UseCEPPompon=1 "

        ' Here the type filter uses the TypeIdSync column from the function result instead of
        ' tblFlowerTypes.
        If CDbl(FlowerTypeId) >= 0 Then SQLText += " AND (dateMoveBoncheo.TypeIdSync = " & FlowerTypeId & ") "
        SQLText += GroupByText & " FarmHarvestBlocks.Code, dateMoveBoncheo.FechaHoraBonchado  "

        ' Outer query: sums Boxes per flower, block, hour, bucket and MinuteMin. Receptions with a
        ' NULL or different BoxType are dropped here.
        SQLText += " ) SELECT Flower, Block, HourCreated, GroupTime, MinuteMin, SUM(Boxes) AS Boxes, BoxType FROM qryData "
        SQLText += " WHERE BoxType = 2 "
        SQLText += " GROUP BY Flower, Block, HourCreated, GroupTime, MinuteMin, BoxType "
        ' Adds a 'Total' row per flower, hour, bucket and MinuteMin that sums every block, so each
        ' bucket appears once per block and once as a total.
        SQLText += " UNION ALL SELECT Flower, 'Total' AS Block, HourCreated, GroupTime, MinuteMin, SUM(Boxes) AS Boxes, BoxType  FROM qryData WHERE BoxType = 2 GROUP BY Flower, HourCreated, GroupTime, MinuteMin, BoxType  "
        ' Block sorts as text, so the 'Total' row lands wherever 'Total' falls among the block
        ' codes or dates.
        SQLText += " ORDER BY Flower, Block, HourCreated, GroupTime"

        Return GetDataTable(SQLText, 1000)
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is typed Object even though it holds the DataTable
    ''' from GetDataTable. The row with CompanyId 0 is read.
    ''' </summary>
    Public Function GetCompanyData()
        Dim SQLCommand = "SELECT * FROM dbo.tblCompanies WHERE (CompanyId = 0)"
        Return GetDataTable(SQLCommand)
    End Function

    ''' <summary>
    ''' All filters and both sort strings go to the procedure as parameter values, unchanged.
    ''' Interpreting ids and sort order is left to the procedure.
    ''' </summary>
    Public Function GetPostHarvestEstimateReceptionBalance(ByVal FlowerTypeId As String, ByVal FlowerColorId As String, ByVal FlowerVarietyId As String,
                                                     ByVal EstimationWeekId As Integer, ByVal EstimatedWeekId As Integer,
                                                     ByVal ProcessStageId As Integer,
                                                     ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim StoredProcedureName As String = "[GetPostHarvestEstimateReceptionBalance]"

        Return GetDataTableInStoredProcedure(StoredProcedureName,
                                             New SqlClient.SqlParameter("@FlowerTypeId", FlowerTypeId),
                                             New SqlClient.SqlParameter("@FlowerColorId", FlowerColorId),
                                             New SqlClient.SqlParameter("@FlowerVarietyId", FlowerVarietyId),
                                             New SqlClient.SqlParameter("@EstimationWeekId", EstimationWeekId),
                                             New SqlClient.SqlParameter("@EstimatedWeekId", EstimatedWeekId),
                                             New SqlClient.SqlParameter("@ProcessStageId", ProcessStageId),
                                             New SqlClient.SqlParameter("@SortBy", SortBy),
                                             New SqlClient.SqlParameter("@SortMode", SortMode))
    End Function

    ''' <summary>
    ''' Both sortBy and sortMode are checked before being appended, so an invalid value throws
    ''' ArgumentException and no query runs.
    ''' </summary>
    Public Function GetFlowersInventoryReturnTypes(sortBy As String, sortMode As String) As DataTable
        Dim SQLText As String = "SELECT * FROM tblFlowersInventoryReturnTypes"
        SQLText += " ORDER BY " + SafeNameList(sortBy) + " " + SafeSortMode(sortMode)
        Return GetDataTable(SQLText)
    End Function

    ''' <summary>
    ''' Report of returned flowers currently in physical inventory. The caller's comma list of
    ''' logical column names is expanded into SQL expressions for the SELECT and a matching GROUP
    ''' BY, after optional "-1"-means-all id filters and a checked sort key are applied.
    ''' </summary>
    Public Function GetFlowersInventoryReturn(flowerInventoryReturnTypeIds As String, flowerTypeIds As String, flowerColorIds As String, flowerVarietyIds As String, columns As String, sortBy As String, sortMode As String, zoneId As Integer) As DataTable
        Dim sqlText As String
        Dim whereClas As String = String.Empty
        ' This is a substring check. With columns "FlowerType,Grade,Boxes", a sortBy of "Grade" is
        ' kept, while "ZoneName" falls back to FlowerType.
        If Not columns.Contains(sortBy) Then
            sortBy = "FlowerType"
        End If

        ' Validates the raw caller list and keeps a copy for GROUP BY. StemsPerBox is removed from
        ' the grouping copy only when a comma precedes it, that is, when it is not first in the
        ' list.
        Dim groupByColumns As String = SafeNameList(columns)
        groupByColumns = groupByColumns.Replace(",StemsPerBox", "")

        ' The order of these replacements matters. FlowerExpirationDate expands to text containing
        ' FlowerTypeId, and it stays intact only because the FlowerType token is replaced before
        ' that expansion is inserted.
        columns = columns.Replace("FlowerType", "tblFLowerTypes.Name AS FlowerType")
        columns = columns.Replace("FlowerColor", "tblFlowerColors.Name AS FlowerColor")
        columns = columns.Replace("Grade", "tblFlowerGrades.Name AS Grade")
        ' Age in whole days from DateCreated to the current UTC time as adjusted by
        ' dbo.GetDateApplyingOffsetTimeZone.
        columns = columns.Replace("DaysInInventory", "DATEDIFF(day, tblFlowersInventory.DateCreated, dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())) AS DaysInInventory")
        ' Boxes becomes the row count of each group, that is, the number of boxes sharing all the
        ' chosen columns.
        columns = columns.Replace("Boxes", "COUNT(*) AS Boxes")
        columns = columns.Replace("FlowerExpirationDate", "CONVERT(VARCHAR,CONVERT(date,dbo.GetFlowerExpirationDate(FlowerTypeId,FlowerVarietyId,FlowerColorId,tblFlowersInventoryReturnTypes.Name,tblFlowersInventory.DateCreated))) AS FlowerExpirationDate")
        columns = columns.Replace("BunchesPerBox", "tblFlowersInventoryLineReturnsProducts.Units AS BunchesPerBox")
        columns = columns.Replace("StemsPerBunch", "tblProductComponents.Units AS StemsPerBunch")
        ' Worked example: a return line with 10 bunches per box and 25 stems per bunch gives Stems
        ' 250. With COUNT(*) at 4, the TotalStems column below becomes 1000.
        columns = columns.Replace("StemsPerBox", "(tblFlowersInventoryLineReturnsProducts.Units * tblProductComponents.Units) AS Stems")
        ' The DateCreatedInventory token is aliased DateCreated, which is why sortBy is renamed
        ' further down.
        columns = columns.Replace("DateCreatedInventory", "CONVERT(VARCHAR,CONVERT(date,tblFlowersInventory.DateCreated)) AS DateCreated")
        columns = columns.Replace("BoxId", "tblInventoryItems.Identifier AS BoxId")
        columns = columns.Replace("BoxType", "tblFlowersInventoryLineReturns.BoxCode AS BoxType")
        columns = columns.Replace("ZoneName", "tblFlowerStorageZones.Name As ZoneName")
        ' TotalStems multiplies stems per box by the group's box count, so it needs the two Units
        ' columns in the GROUP BY.
        columns = columns.Replace("TotalStems", "((tblFlowersInventoryLineReturnsProducts.Units * tblProductComponents.Units) * COUNT(*)) As TotalStems")
        columns = columns.Replace("HourCreatedInventory", "CONVERT(VARCHAR(10),tblFlowersInventory.DateCreated,108) AS HourCreated")

        ' GROUP BY cannot use the SELECT aliases, so each token is mapped to the same expression
        ' without its AS clause.
        groupByColumns = groupByColumns.Replace("FlowerType", "tblFLowerTypes.Name")
        groupByColumns = groupByColumns.Replace("FlowerColor", "tblFlowerColors.Name")
        groupByColumns = groupByColumns.Replace("Grade", "tblFlowerGrades.Name")
        groupByColumns = groupByColumns.Replace("DaysInInventory", "DATEDIFF(day, tblFlowersInventory.DateCreated, dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()))")
        groupByColumns = groupByColumns.Replace("FlowerExpirationDate", "CONVERT(VARCHAR,CONVERT(date,dbo.GetFlowerExpirationDate(FlowerTypeId,FlowerVarietyId,FlowerColorId,tblFlowersInventoryReturnTypes.Name,tblFlowersInventory.DateCreated)))")
        groupByColumns = groupByColumns.Replace("BunchesPerBox", "tblFlowersInventoryLineReturnsProducts.Units")
        groupByColumns = groupByColumns.Replace("StemsPerBunch", "tblProductComponents.Units")
        ' Grouping on both Units factors makes the product in the TotalStems select expression
        ' valid next to COUNT(*).
        groupByColumns = groupByColumns.Replace("TotalStems", "tblFlowersInventoryLineReturnsProducts.Units,tblProductComponents.Units")
        groupByColumns = groupByColumns.Replace("DateCreatedInventory", "CONVERT(VARCHAR,CONVERT(date,tblFlowersInventory.DateCreated))")
        groupByColumns = groupByColumns.Replace("BoxId", "tblInventoryItems.Identifier")
        ' The COUNT(*) column is dropped from grouping. Only a Boxes token followed by a comma is
        ' removed.
        groupByColumns = groupByColumns.Replace("Boxes,", "")
        groupByColumns = groupByColumns.Replace("BoxType", "tblFlowersInventoryLineReturns.BoxCode")
        groupByColumns = groupByColumns.Replace("ZoneName", "tblFlowerStorageZones.Name")
        groupByColumns = groupByColumns.Replace("HourCreatedInventory", "CONVERT(VARCHAR(10),tblFlowersInventory.DateCreated,108)")

        ' ORDER BY can use SELECT aliases, so sort tokens are renamed to the aliases DateCreated
        ' and Stems.
        sortBy = sortBy.Replace("DateCreatedInventory", "DateCreated")
        sortBy = sortBy.Replace("StemsPerBox", "Stems")

        ' "-1" means no filter. Any other value must be a comma list of integers, which is checked
        ' by SafeIdList and placed in an IN list.
        If flowerInventoryReturnTypeIds <> "-1" Then
            whereClas += " AND tblFlowersInventoryLineReturns.FlowerInventoryReturnTypeId IN(" + SafeIdList(flowerInventoryReturnTypeIds) + ")"
        End If

        If flowerTypeIds <> "-1" Then
            whereClas += " AND FlowerTypeId IN(" + SafeIdList(flowerTypeIds) + ")"
        End If
        If flowerColorIds <> "-1" Then
            whereClas += " AND FlowerColorId IN(" + SafeIdList(flowerColorIds) + ")"
        End If

        If flowerVarietyIds <> "-1" Then
            whereClas += " AND FlowerVarietyId IN(" + SafeIdList(flowerVarietyIds) + ")"
        End If

        ' zoneId -1 skips the zone filter. Otherwise only boxes stored in that zone are counted.
        If zoneId <> "-1" Then
            whereClas += " AND tblFlowersInventory.ZoneId = " & zoneId.ToString
        End If

        ' The joins run from the return line to its inventory box and item, then through products
        ' and components to flower type and color. Grade and variety are left-joined so that
        ' missing ones do not drop rows.
        sqlText = "SELECT " + columns + " FROM tblFlowersInventoryLineReturns"
        sqlText += " INNER JOIN tblFlowersInventory ON tblFlowersInventoryLineReturns.FlowerInventoryLineReturnId = tblFlowersInventory.POLineId"
        sqlText += " INNER JOIN tblInventoryItems ON tblFlowersInventory.InventoryItemId = tblInventoryItems.InventoryItemId"
        sqlText += " INNER JOIN tblFlowersInventoryReturnTypes ON tblFlowersInventoryLineReturns.FlowerInventoryReturnTypeId = tblFlowersInventoryReturnTypes.FlowerInventoryReturnTypeId"
        sqlText += " INNER JOIN tblFlowersInventoryLineReturnsProducts ON tblFlowersInventoryLineReturns.FlowerInventoryLineReturnId = tblFlowersInventoryLineReturnsProducts.FlowerInventoryLineReturnId"
        sqlText += " INNER JOIN tblFlowerStorageZones ON tblFlowersInventory.ZoneId = tblFlowerStorageZones.ZoneId"
        sqlText += " INNER JOIN tblProducts ON tblFlowersInventoryLineReturnsProducts.ProductId = tblProducts.ProductId"
        sqlText += " INNER JOIN tblProductComponents ON tblProducts.ProductId = tblProductComponents.ProductId"
        sqlText += " INNER JOIN tblFlowerProducts ON tblProductComponents.PartProductId = tblFlowerProducts.FlowerProductId"
        sqlText += " INNER JOIN tblFLowerTypes ON tblFlowerProducts.FlowerTypeId = tblFLowerTypes.TypeId"
        sqlText += " INNER JOIN tblFlowerColors ON tblFlowerProducts.FlowerColorId = tblFlowerColors.ColorId"
        sqlText += " LEFT JOIN tblFlowerGrades ON tblFlowerProducts.FlowerGradeId = tblFlowerGrades.GradeId"
        sqlText += " LEFT JOIN tblFlowers ON  tblFlowerProducts.FlowerVarietyId = tblFlowers.FlowerId"
        ' InPhysicalInventory = 1 limits the report to boxes on hand now. The historical version
        ' replaces this with a date cutoff.
        sqlText += " WHERE InPhysicalInventory = 1" + whereClas
        ' Only BoxType 7 inventory rows are counted.
        sqlText += " AND BoxType = 7"
        sqlText += " GROUP BY " + groupByColumns
        sqlText += " ORDER BY " + SafeNameList(sortBy) + " " + SafeSortMode(sortMode)
        ' 3600 is passed as the extra GetDataTable argument, the same value the other return
        ' reports use.
        Return GetDataTable(sqlText, 3600)
    End Function

    ''' <summary>
    ''' Same expansion as GetFlowersInventoryReturn, but as a snapshot at the end of dateTo instead
    ''' of current stock. Age is measured to that moment rather than to now.
    ''' </summary>
    Public Function GetFlowersHistoricalInventoryReturn(flowerInventoryReturnTypeIds As String, flowerTypeIds As String, flowerColorIds As String, flowerVarietyIds As String, dateTo As String, columns As String, sortBy As String, sortMode As String, zoneId As Integer) As DataTable
        ' Convert.ToDateTime parses with the current culture. The "s" format then writes it as
        ' yyyy-MM-ddTHH:mm:ss, which SQL Server reads the same way under any language setting.
        Dim fechaInventario As DateTime = Convert.ToDateTime(dateTo)
        Dim fechaInventarioText As String = fechaInventario.ToString("s")
        Dim sqlText As String
        Dim whereClas As String = String.Empty


        If Not columns.Contains(sortBy) Then
            sortBy = "FlowerType"
        End If

        Dim groupByColumns As String = SafeNameList(columns)
        groupByColumns = groupByColumns.Replace(",StemsPerBox", "")

        columns = columns.Replace("FlowerType", "tblFLowerTypes.Name AS FlowerType")
        columns = columns.Replace("FlowerColor", "tblFlowerColors.Name AS FlowerColor")
        columns = columns.Replace("Grade", "tblFlowerGrades.Name AS Grade")
        ' For a date-only dateTo the parsed time is 00:00:00, so adding 1439 minutes gives
        ' 23:59:00 of that day. DaysInInventory counts days up to that point.
        columns = columns.Replace("DaysInInventory", "DATEDIFF(day, tblFlowersInventory.DateCreated, dbo.GetDateApplyingOffsetTimeZone(DATEADD(minute, 1439, '" & fechaInventarioText & "'))) AS DaysInInventory")
        columns = columns.Replace("Boxes", "COUNT(*) AS Boxes")
        columns = columns.Replace("FlowerExpirationDate", "CONVERT(VARCHAR,CONVERT(date,dbo.GetFlowerExpirationDate(FlowerTypeId,FlowerVarietyId,FlowerColorId,tblFlowersInventoryReturnTypes.Name,tblFlowersInventory.DateCreated))) AS FlowerExpirationDate")
        columns = columns.Replace("BunchesPerBox", "tblFlowersInventoryLineReturnsProducts.Units AS BunchesPerBox")
        columns = columns.Replace("StemsPerBunch", "tblProductComponents.Units AS StemsPerBunch")
        columns = columns.Replace("StemsPerBox", "(tblFlowersInventoryLineReturnsProducts.Units * tblProductComponents.Units) AS Stems")
        columns = columns.Replace("DateCreatedInventory", "CONVERT(VARCHAR,CONVERT(date,tblFlowersInventory.DateCreated)) AS DateCreated")
        columns = columns.Replace("BoxId", "tblInventoryItems.Identifier AS BoxId")
        columns = columns.Replace("BoxType", "tblFlowersInventoryLineReturns.BoxCode AS BoxType")
        columns = columns.Replace("ZoneName", "tblFlowerStorageZones.Name As ZoneName")
        columns = columns.Replace("TotalStems", "((tblFlowersInventoryLineReturnsProducts.Units * tblProductComponents.Units) * COUNT(*)) As TotalStems")
        columns = columns.Replace("HourCreatedInventory", "CONVERT(VARCHAR(10),tblFlowersInventory.DateCreated,108) AS HourCreated")

        groupByColumns = groupByColumns.Replace("FlowerType", "tblFLowerTypes.Name")
        groupByColumns = groupByColumns.Replace("FlowerColor", "tblFlowerColors.Name")
        groupByColumns = groupByColumns.Replace("Grade", "tblFlowerGrades.Name")
        groupByColumns = groupByColumns.Replace("DaysInInventory", "DATEDIFF(day, tblFlowersInventory.DateCreated, dbo.GetDateApplyingOffsetTimeZone(DateAdd(Minute, 1439, '" & fechaInventarioText & "')))")
        groupByColumns = groupByColumns.Replace("FlowerExpirationDate", "CONVERT(VARCHAR,CONVERT(date,dbo.GetFlowerExpirationDate(FlowerTypeId,FlowerVarietyId,FlowerColorId,tblFlowersInventoryReturnTypes.Name,tblFlowersInventory.DateCreated)))")
        groupByColumns = groupByColumns.Replace("BunchesPerBox", "tblFlowersInventoryLineReturnsProducts.Units")
        groupByColumns = groupByColumns.Replace("StemsPerBunch", "tblProductComponents.Units")
        groupByColumns = groupByColumns.Replace("TotalStems", "tblFlowersInventoryLineReturnsProducts.Units,tblProductComponents.Units")
        groupByColumns = groupByColumns.Replace("DateCreatedInventory", "CONVERT(VARCHAR,CONVERT(date,tblFlowersInventory.DateCreated))")
        groupByColumns = groupByColumns.Replace("BoxId", "tblInventoryItems.Identifier")
        groupByColumns = groupByColumns.Replace("Boxes,", "")
        groupByColumns = groupByColumns.Replace("BoxType", "tblFlowersInventoryLineReturns.BoxCode")
        groupByColumns = groupByColumns.Replace("ZoneName", "tblFlowerStorageZones.Name")
        groupByColumns = groupByColumns.Replace("HourCreatedInventory", "CONVERT(VARCHAR(10),tblFlowersInventory.DateCreated,108)")

        sortBy = sortBy.Replace("DateCreatedInventory", "DateCreated")
        sortBy = sortBy.Replace("StemsPerBox", "Stems")

        If flowerInventoryReturnTypeIds <> "-1" Then
            whereClas += " AND tblFlowersInventoryLineReturns.FlowerInventoryReturnTypeId IN(" + SafeIdList(flowerInventoryReturnTypeIds) + ")"
        End If

        If flowerTypeIds <> "-1" Then
            whereClas += " AND FlowerTypeId IN(" + SafeIdList(flowerTypeIds) + ")"
        End If
        If flowerColorIds <> "-1" Then
            whereClas += " AND FlowerColorId IN(" + SafeIdList(flowerColorIds) + ")"
        End If

        If flowerVarietyIds <> "-1" Then
            whereClas += " AND FlowerVarietyId IN(" + SafeIdList(flowerVarietyIds) + ")"
        End If

        If zoneId <> "-1" Then
            whereClas += " AND tblFlowersInventory.ZoneId = " & zoneId.ToString
        End If

        sqlText = "SELECT " + columns + " FROM tblFlowersInventoryLineReturns"
        sqlText += " INNER JOIN tblFlowersInventory ON tblFlowersInventoryLineReturns.FlowerInventoryLineReturnId = tblFlowersInventory.POLineId"
        sqlText += " INNER JOIN tblInventoryItems ON tblFlowersInventory.InventoryItemId = tblInventoryItems.InventoryItemId"
        sqlText += " INNER JOIN tblFlowersInventoryReturnTypes ON tblFlowersInventoryLineReturns.FlowerInventoryReturnTypeId = tblFlowersInventoryReturnTypes.FlowerInventoryReturnTypeId"
        sqlText += " INNER JOIN tblFlowersInventoryLineReturnsProducts ON tblFlowersInventoryLineReturns.FlowerInventoryLineReturnId = tblFlowersInventoryLineReturnsProducts.FlowerInventoryLineReturnId"
        sqlText += " INNER JOIN tblFlowerStorageZones ON tblFlowersInventory.ZoneId = tblFlowerStorageZones.ZoneId"
        sqlText += " INNER JOIN tblProducts ON tblFlowersInventoryLineReturnsProducts.ProductId = tblProducts.ProductId"
        sqlText += " INNER JOIN tblProductComponents ON tblProducts.ProductId = tblProductComponents.ProductId"
        sqlText += " INNER JOIN tblFlowerProducts ON tblProductComponents.PartProductId = tblFlowerProducts.FlowerProductId"
        sqlText += " INNER JOIN tblFLowerTypes ON tblFlowerProducts.FlowerTypeId = tblFLowerTypes.TypeId"
        sqlText += " INNER JOIN tblFlowerColors ON tblFlowerProducts.FlowerColorId = tblFlowerColors.ColorId"
        sqlText += " LEFT JOIN tblFlowerGrades ON tblFlowerProducts.FlowerGradeId = tblFlowerGrades.GradeId"
        sqlText += " LEFT JOIN tblFlowers ON  tblFlowerProducts.FlowerVarietyId = tblFlowers.FlowerId"
        ' Snapshot rule: the box was created by 23:59 of dateTo and either has no DateOut or left
        ' at or after that moment. A box that left at 23:59:00 exactly still counts.
        sqlText += " WHERE tblFlowersInventory.DateCreated <= (DATEADD(minute, 1439, '" & fechaInventarioText & "')) " & " AND (DateOut is null or dateout >= DATEADD(minute, 1439, '" & fechaInventarioText & "'))" + whereClas
        ' The same BoxType 7 restriction as the current-stock report applies.
        sqlText += " AND BoxType = 7"
        sqlText += " GROUP BY " + groupByColumns
        sqlText += " ORDER BY " + SafeNameList(sortBy) + " " + SafeSortMode(sortMode)
        Return GetDataTable(sqlText, 3600)
    End Function

    ''' <summary>
    ''' Returned boxes held as final product. Rows come from tblFinalProductInventory and order
    ''' lines, exploded to flower attributes through qryProductBoxesExplosion. There is no
    ''' StemsPerBox removal here, since its expansion is a plain column.
    ''' </summary>
    Public Function GetFlowersInventoryOrderReturn(flowerInventoryReturnTypeIds As String, flowerTypeIds As String, flowerColorIds As String, flowerVarietyIds As String, columns As String, sortBy As String, sortMode As String) As DataTable
        Dim sqlText As String
        Dim whereClas As String = String.Empty

        ' Validates the caller's list before any expansion, so an invalid entry throws
        ' ArgumentException.
        Dim groupByColumns As String = SafeNameList(columns)

        columns = columns.Replace("DisplayName", "ISNULL(tblFlowersInventoryReturnTypes.DisplayName, '') AS DisplayName")
        ' FlowerVariety contains the token Variety, so Variety is expanded once here and later
        ' replacements do not touch it. FlowerExpirationDate, which brings in VarietyId, is
        ' inserted after the Variety step for the same reason.
        columns = columns.Replace("FlowerType", "qryProductBoxesExplosion.FlowerType")
        columns = columns.Replace("FlowerColor", "qryProductBoxesExplosion.FlowerColor")
        columns = columns.Replace("Variety", "qryProductBoxesExplosion.FlowerVariety AS Variety")
        columns = columns.Replace("Grade", "qryProductBoxesExplosion.FlowerGrade AS Grade")

        columns = columns.Replace("DaysInInventory", "DATEDIFF(day, tblFinalProductInventory.DateCreated, dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())) AS DaysInInventory")
        columns = columns.Replace("DateCreatedInventory", "CONVERT(VARCHAR,CONVERT(date,tblFinalProductInventory.DateCreated)) AS DateCreated")
        ' The expiration function gets a fixed return-type name here, where the flower-inventory
        ' reports pass tblFlowersInventoryReturnTypes.Name.
        columns = columns.Replace("FlowerExpirationDate", "CONVERT(VARCHAR,CONVERT(date,dbo.GetFlowerExpirationDate(TypeId,VarietyId,ColorId,'Guarde',tblFinalProductInventory.DateCreated))) AS FlowerExpirationDate")

        columns = columns.Replace("BoxId", "tblFinalProductInventory.BoxId")

        columns = columns.Replace("StemsPerBunch", "tblOrderLines.StemsPerBunch")
        columns = columns.Replace("BunchesPerBox", "tblOrderLines.Pack AS BunchesPerBox")
        columns = columns.Replace("StemsPerBox", "tblOrderLines.Stems")
        ' The count column is requested with the token Boxess. A plain Boxes token gets no
        ' expansion in this method.
        columns = columns.Replace("Boxess", "COUNT(*) AS Boxes")
        columns = columns.Replace("Comments", "ISNULL(Hardgood,'-') AS Comments")


        groupByColumns = groupByColumns.Replace("DisplayName", "tblFlowersInventoryReturnTypes.DisplayName")
        groupByColumns = groupByColumns.Replace("FlowerType", "qryProductBoxesExplosion.FlowerType")
        groupByColumns = groupByColumns.Replace("FlowerColor", "qryProductBoxesExplosion.FlowerColor")
        groupByColumns = groupByColumns.Replace("Variety", "qryProductBoxesExplosion.FlowerVariety")
        groupByColumns = groupByColumns.Replace("Grade", "qryProductBoxesExplosion.FlowerGrade")
        ' DaysInInventory and DateCreatedInventory both group on the raw DateCreated, which is
        ' enough because their select expressions are computed from it.
        groupByColumns = groupByColumns.Replace("DaysInInventory", "tblFinalProductInventory.DateCreated")
        groupByColumns = groupByColumns.Replace("DateCreatedInventory", "tblFinalProductInventory.DateCreated")
        ' FlowerExpirationDate is grouped on the four inputs of the function, so the function call
        ' in SELECT is determined by grouped values.
        groupByColumns = groupByColumns.Replace("FlowerExpirationDate", "TypeId,VarietyId,ColorId,tblFinalProductInventory.DateCreated")
        groupByColumns = groupByColumns.Replace("BoxId", "tblFinalProductInventory.BoxId")
        groupByColumns = groupByColumns.Replace("StemsPerBunch", "tblOrderLines.StemsPerBunch")
        groupByColumns = groupByColumns.Replace("BunchesPerBox", "tblOrderLines.Pack")
        groupByColumns = groupByColumns.Replace("StemsPerBox", "tblOrderLines.Stems")
        groupByColumns = groupByColumns.Replace("Boxess", "Boxes")
        groupByColumns = groupByColumns.Replace("Comments", "Hardgood")


        ' The sort key keeps its table prefix here. SafeNameList accepts dots, so
        ' "tblFinalProductInventory.DateCreated" passes.
        sortBy = sortBy.Replace("DateCreatedInventory", "tblFinalProductInventory.DateCreated")
        sortBy = sortBy.Replace("StemsPerBox", "Stems")


        If flowerInventoryReturnTypeIds <> "-1" Then
            ' The return-type filter applies to InventoryTypeId on the final-product row rather
            ' than to a return line.
            whereClas += " AND tblFinalProductInventory.InventoryTypeId IN(" + SafeIdList(flowerInventoryReturnTypeIds) + ")"
        End If
        If flowerTypeIds <> "-1" Then
            whereClas += " AND TypeId IN(" + SafeIdList(flowerTypeIds) + ")"
        End If
        If flowerColorIds <> "-1" Then
            whereClas += " AND ColorId IN(" + SafeIdList(flowerColorIds) + ")"
        End If
        If flowerVarietyIds <> "-1" Then
            whereClas += " AND VarietyId IN(" + SafeIdList(flowerVarietyIds) + ")"
        End If
        sqlText += "SELECT " + columns + " FROM tblFinalProductInventory "
        sqlText += "INNER JOIN tblOrderLines ON tblFinalProductInventory.LineId = tblOrderLines.LineId "
        sqlText += "INNER JOIN qryProductBoxesExplosion ON tblOrderLines.RecipeId = qryProductBoxesExplosion.ProductBoxId "
        sqlText += "LEFT OUTER JOIN [dbo].[qryProductBoxesHardgoodsExplosion] ON tblOrderLINES.RecipeId = qryProductBoxesHardgoodsExplosion.ProductBoxId "
        sqlText += "LEFT OUTER JOIN [tblFlowersInventoryReturnTypes] ON tblFinalProductInventory.InventoryTypeId = [tblFlowersInventoryReturnTypes].FlowerInventoryReturnTypeId "
        ' The WHERE condition on HardgoodType drops rows that found no hardgood match, so only
        ' recipes with a Sleeve hardgood appear, once per matching sleeve. Status >= 0 and a
        ' non-null InventoryTypeId are also required.
        sqlText += "WHERE Status >= 0 AND InventoryTypeId IS NOT NULL AND qryProductBoxesHardgoodsExplosion.HardgoodType = 'Sleeve' " + whereClas
        sqlText += " GROUP BY " + groupByColumns
        sqlText += " ORDER BY " + SafeNameList(sortBy) + " " + SafeSortMode(sortMode)
        Return GetDataTable(sqlText, 3600)
    End Function

    ''' <summary>
    ''' Snapshot form of GetFlowersInventoryOrderReturn at the end of dateTo. It adds a
    ''' creation-date cutoff and has no Status condition.
    ''' </summary>
    Public Function GetFlowersHistoricalInventoryOrderReturn(flowerInventoryReturnTypeIds As String, flowerTypeIds As String, flowerColorIds As String, flowerVarietyIds As String, dateTo As String, columns As String, sortBy As String, sortMode As String) As DataTable
        Dim sqlText As String
        Dim whereClas As String = String.Empty

        Dim groupByColumns As String = SafeNameList(columns)

        columns = columns.Replace("DisplayName", "ISNULL(tblFlowersInventoryReturnTypes.DisplayName, '') AS DisplayName")
        columns = columns.Replace("FlowerType", "qryProductBoxesExplosion.FlowerType")
        columns = columns.Replace("FlowerColor", "qryProductBoxesExplosion.FlowerColor")
        columns = columns.Replace("Variety", "qryProductBoxesExplosion.FlowerVariety AS Variety")
        columns = columns.Replace("Grade", "qryProductBoxesExplosion.FlowerGrade AS Grade")

        ' SafeDateText only checks that dateTo parses and then returns the caller's original text,
        ' which SQL Server must read on its own.
        columns = columns.Replace("DaysInInventory", "DATEDIFF(day, tblFinalProductInventory.DateCreated, dbo.GetDateApplyingOffsetTimeZone(DATEADD(minute, 1439, '" & SafeDateText(dateTo) & "'))) AS DaysInInventory")
        columns = columns.Replace("DateCreatedInventory", "CONVERT(VARCHAR,CONVERT(date,tblFinalProductInventory.DateCreated)) AS DateCreated")
        columns = columns.Replace("FlowerExpirationDate", "CONVERT(VARCHAR,CONVERT(date,dbo.GetFlowerExpirationDate(TypeId,VarietyId,ColorId,'Guarde',tblFinalProductInventory.DateCreated))) AS FlowerExpirationDate")

        columns = columns.Replace("BoxId", "tblFinalProductInventory.BoxId")

        columns = columns.Replace("StemsPerBunch", "tblOrderLines.StemsPerBunch")
        columns = columns.Replace("BunchesPerBox", "tblOrderLines.Pack AS BunchesPerBox")
        columns = columns.Replace("StemsPerBox", "tblOrderLines.Stems")
        columns = columns.Replace("Boxess", "COUNT(*) AS Boxes")
        columns = columns.Replace("Comments", "ISNULL(Hardgood,'-') AS Comments")


        groupByColumns = groupByColumns.Replace("DisplayName", "tblFlowersInventoryReturnTypes.DisplayName")
        groupByColumns = groupByColumns.Replace("FlowerType", "qryProductBoxesExplosion.FlowerType")
        groupByColumns = groupByColumns.Replace("FlowerColor", "qryProductBoxesExplosion.FlowerColor")
        groupByColumns = groupByColumns.Replace("Variety", "qryProductBoxesExplosion.FlowerVariety")
        groupByColumns = groupByColumns.Replace("Grade", "qryProductBoxesExplosion.FlowerGrade")
        groupByColumns = groupByColumns.Replace("DaysInInventory", "tblFinalProductInventory.DateCreated")
        groupByColumns = groupByColumns.Replace("DateCreatedInventory", "tblFinalProductInventory.DateCreated")
        groupByColumns = groupByColumns.Replace("FlowerExpirationDate", "TypeId,VarietyId,ColorId,tblFinalProductInventory.DateCreated")
        groupByColumns = groupByColumns.Replace("BoxId", "tblFinalProductInventory.BoxId")
        groupByColumns = groupByColumns.Replace("StemsPerBunch", "tblOrderLines.StemsPerBunch")
        groupByColumns = groupByColumns.Replace("BunchesPerBox", "tblOrderLines.Pack")
        groupByColumns = groupByColumns.Replace("StemsPerBox", "tblOrderLines.Stems")
        groupByColumns = groupByColumns.Replace("Boxess", "Boxes")
        groupByColumns = groupByColumns.Replace("Comments", "Hardgood")


        sortBy = sortBy.Replace("DateCreatedInventory", "tblFinalProductInventory.DateCreated")
        sortBy = sortBy.Replace("StemsPerBox", "Stems")


        If flowerInventoryReturnTypeIds <> "-1" Then
            whereClas += " AND tblFinalProductInventory.InventoryTypeId IN(" + SafeIdList(flowerInventoryReturnTypeIds) + ")"
        End If
        If flowerTypeIds <> "-1" Then
            whereClas += " AND TypeId IN(" + SafeIdList(flowerTypeIds) + ")"
        End If
        If flowerColorIds <> "-1" Then
            whereClas += " AND ColorId IN(" + SafeIdList(flowerColorIds) + ")"
        End If
        If flowerVarietyIds <> "-1" Then
            whereClas += " AND VarietyId IN(" + SafeIdList(flowerVarietyIds) + ")"
        End If
        sqlText += "SELECT " + columns + " FROM tblFinalProductInventory "
        sqlText += "INNER JOIN tblOrderLines ON tblFinalProductInventory.LineId = tblOrderLines.LineId "
        sqlText += "INNER JOIN qryProductBoxesExplosion ON tblOrderLines.RecipeId = qryProductBoxesExplosion.ProductBoxId "
        sqlText += "LEFT OUTER JOIN [dbo].[qryProductBoxesHardgoodsExplosion] ON tblOrderLINES.RecipeId = qryProductBoxesHardgoodsExplosion.ProductBoxId "
        sqlText += "LEFT OUTER JOIN [tblFlowersInventoryReturnTypes] ON tblFinalProductInventory.InventoryTypeId = [tblFlowersInventoryReturnTypes].FlowerInventoryReturnTypeId "
        sqlText += "WHERE InventoryTypeId IS NOT NULL AND qryProductBoxesHardgoodsExplosion.HardgoodType = 'Sleeve' "
        ' Boxes created up to 23:59 of dateTo are included when dateTo carries no time.
        sqlText += "AND tblFinalProductInventory.DateCreated <= (DATEADD(minute, 1439, '" & SafeDateText(dateTo) & "')) " + whereClas
        sqlText += " GROUP BY " + groupByColumns
        sqlText += " ORDER BY " + SafeNameList(sortBy) + " " + SafeSortMode(sortMode)
        Return GetDataTable(sqlText, 3600)
    End Function

    Public Function GetINVNationalClassify(ByVal dateFrom As String, ByVal dateTo As String) As DataTable
        Dim dtReturn As DataTable
        Dim connection As New SqlConnection(ConnectionStringGlobal)
        Dim command As New SqlCommand
        connection.Open()
        command.Connection = connection
        ' The Finally block closes the connection and disposes the command whether Fill succeeds
        ' or throws.
        Try
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "GetINVNationalClassify"
            command.Parameters.AddWithValue("@DATEFROM", dateFrom)
            command.Parameters.AddWithValue("@DATETO", dateTo)
            Using sqlAdap As New SqlDataAdapter(command)
                dtReturn = New DataTable
                sqlAdap.Fill(dtReturn)
            End Using
        Catch ex As Exception
            ' Any failure is thrown on to the caller after the Finally cleanup, so no partial
            ' table is returned.
            Throw ex
        Finally
            connection.Close()
            command.Dispose()
        End Try
        ' On success this is the filled table, possibly with no rows.
        Return dtReturn
    End Function

    ''' <summary>
    ''' Same connection handling as GetINVNationalClassify, running GetINVNationalCauses.
    ''' </summary>
    Public Function GetReportINVNationalCauses(ByVal dateFrom As String, ByVal dateTo As String) As DataTable
        Dim dtReturn As DataTable
        Dim connection As New SqlConnection(ConnectionStringGlobal)
        Dim command As New SqlCommand
        connection.Open()
        command.Connection = connection
        Try
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "GetINVNationalCauses"
            command.Parameters.AddWithValue("@DATEFROM", dateFrom)
            command.Parameters.AddWithValue("@DATETO", dateTo)
            Using sqlAdap As New SqlDataAdapter(command)
                dtReturn = New DataTable
                sqlAdap.Fill(dtReturn)
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            connection.Close()
            command.Dispose()
        End Try
        Return dtReturn
    End Function

    ''' <summary>
    ''' Same pattern again, running GetINVExportClassify with the same two parameters.
    ''' </summary>
    Public Function GetReportINVExportClassify(ByVal dateFrom As String, ByVal dateTo As String) As DataTable
        Dim dtReturn As DataTable
        Dim connection As New SqlConnection(ConnectionStringGlobal)
        Dim command As New SqlCommand
        connection.Open()
        command.Connection = connection
        Try
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "GetINVExportClassify"
            command.Parameters.AddWithValue("@DATEFROM", dateFrom)
            command.Parameters.AddWithValue("@DATETO", dateTo)
            Using sqlAdap As New SqlDataAdapter(command)
                dtReturn = New DataTable
                sqlAdap.Fill(dtReturn)
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            connection.Close()
            command.Dispose()
        End Try
        Return dtReturn
    End Function

#End Region

    ''' <summary>
    ''' Accepts one or more integers, each optionally negative, separated by commas with optional
    ''' spaces, and returns the input unchanged. "3, 5,-1" passes while "3;5" throws. Null or empty
    ''' input is returned without a check.
    ''' </summary>
    Private Shared Function SafeIdList(ByVal ids As String) As String
        If String.IsNullOrEmpty(ids) Then Return ids
        If Not Regex.IsMatch(ids, "^\s*-?\d+(\s*,\s*-?\d+)*\s*$") Then
            Throw New ArgumentException("Invalid identifier list.")
        End If
        Return ids
    End Function

    ''' <summary>
    ''' Accepts comma-separated names made of letters, digits, underscores and dots.
    ''' "FlowerType,Grade" and "tbl.DateCreated" pass, while "Name DESC" throws because of the inner
    ''' space.
    ''' </summary>
    Private Shared Function SafeNameList(ByVal names As String) As String
        If String.IsNullOrEmpty(names) Then Return names
        If Not Regex.IsMatch(names, "^\s*[\w\.]+(\s*,\s*[\w\.]+)*\s*$") Then
            Throw New ArgumentException("Invalid column list.")
        End If
        Return names
    End Function

    ''' <summary>
    ''' Accepts ASC or DESC in any case, with surrounding spaces. Empty input returns empty, which
    ''' leaves ORDER BY with no direction, so SQL Server sorts ascending.
    ''' </summary>
    Private Shared Function SafeSortMode(ByVal sortMode As String) As String
        If String.IsNullOrEmpty(sortMode) Then Return sortMode
        If Not Regex.IsMatch(sortMode, "^\s*(ASC|DESC)\s*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort mode.")
        End If
        Return sortMode
    End Function

    ''' <summary>
    ''' Date.TryParse uses the current culture. A string that does not parse throws
    ''' ArgumentException, and one that parses is returned as originally written, not reformatted.
    ''' </summary>
    Private Shared Function SafeDateText(ByVal value As String) As String
        Dim parsed As Date
        If String.IsNullOrEmpty(value) Then Return value
        If Not Date.TryParse(value, parsed) Then
            Throw New ArgumentException("Invalid date.")
        End If
        Return value
    End Function

End Class

Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports JalriNo.Enums
Imports System.Configuration
Imports System.Drawing
Imports System.IO
Imports System.Math

Imports System.Web.UI.WebControls
Imports System.Drawing.Drawing2D
Imports System.Data
Imports JalriNo.Tools
Imports JalriNo.BusinessEntities
Imports JalriNo.General.DataAccess
Imports GenCode128
Imports GalviNor.Core.Text
Imports Newtonsoft.Json
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Integration.Core.Models.Enums

Public Class DataManagerHardgoods
    Inherits DataManagerCommon

    ''' <summary>
    ''' Parallel to HardgoodTypeCodes and to the HardgoodTypes enum: index i holds the name of the
    ''' enum member whose value is i + 1, so Pick (3) sits at index 2. Reordering either array, or
    ''' the enum, breaks that pairing for any code that indexes them together.
    ''' </summary>
    Public Shared HardgoodTypeNames() As String = {"Sleeve", "Container", "Pick", "Candle", "Cardboard", "Other"}
    ''' <summary>
    ''' Two-letter codes in the same order as HardgoodTypeNames; they equal the prefixes GetTypeCode
    ''' returns, so index 5 pairs "HG" with "Other", a code not spelled from the type name.
    ''' </summary>
    Public Shared HardgoodTypeCodes() As String = {"SL", "CN", "PK", "CD", "CR", "HG"}

    ''' <summary>
    ''' Publishes one SyncHardgoods event to an Event Grid topic, with company code, user name and
    ''' hardgood type as the payload and a readable subject naming the type and the full user name.
    ''' Nothing is written to the database here; the method returns once PublishEvents returns, and
    ''' any failure from it reaches the caller.
    ''' </summary>
    Public Sub SendSyncEvent(hardgoodType As String, companyCode As String, userFullName As String, username As String)
        'Azure Events
        Dim EventGridTopicEndpoint As String = ConfigurationManager.AppSettings("EventGridTopicEndpoint").ToString()
        Dim EventGridTopicSASKey As String = ConfigurationManager.AppSettings("EventGridTopicSASKey").ToString()

        ' A new client is built on every call from the endpoint and SAS key read above; no client
        ' is kept between calls.
        Dim eventGridClient = New GalviNor.Azure.EventGridV4.EventGridClient(
            New GalviNor.Azure.EventGridV4.Models.EventGridCredentials() With {
                .SasKey = EventGridTopicSASKey,
                .ServiceURL = EventGridTopicEndpoint
        })

        ' Anonymous object sent as the event data; its property names are what subscribers read,
        ' so renaming them changes the event's contract.
        Dim data As Object = New With {
            .CompanyCode = companyCode,
            .Username = username,
            .HardgoodType = hardgoodType
        }

        Dim events = New List(Of GalviNor.Azure.EventGridV4.Models.EventGridEvent)()
        ' Guid.NewGuid gives every published event its own Id, and EventTime uses UTC so receivers
        ' in any time zone read the same instant; EventType and DataVersion are the fixed strings
        ' subscribers can filter on.
        events.Add(New GalviNor.Azure.EventGridV4.Models.EventGridEvent() With {
                    .Id = Guid.NewGuid().ToString(),
                    .EventType = "JalriNo.Hardgoods.SyncHardgoods",
                    .DataVersion = "1.0",
                    .Subject = $"{hardgoodType} was sent to synchronization by {userFullName}",
                    .EventTime = DateTime.UtcNow,
                    .Data = data
        })

        If events.Any() Then
            eventGridClient.PublishEvents(events)
        End If

    End Sub

    ''' <summary>
    ''' Hands the connection string to DataManagerCommon; every method below opens its own
    ''' SqlConnection from ConnectionString and closes it before returning, so no connection is held
    ''' between calls.
    ''' </summary>
    Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

#Region "Hardgood"
#Region "Enums"
    'This enumeration lists the hardgood types
    Public Enum HardgoodTypes
        ''' <summary>
        ''' Values start at 1 and line up with HardgoodTypeNames and HardgoodTypeCodes at index
        ''' value - 1. DeleteHardgood also builds table and key names from the member names (Candle
        ''' gives tblCandles and CandleId), so renaming a member changes which table it deletes
        ''' from.
        ''' </summary>
        Sleeve = 1
        Container = 2
        Pick = 3
        Candle = 4
        Cardboard = 5
        Other = 6
    End Enum
    'This structure stores the Id and name of that hardgood
    Public Structure Hardgood
        ''' <summary>
        ''' Numeric key of the item inside the table that Type selects; GetItemCode pads it to at
        ''' least four digits.
        ''' </summary>
        Public Id As Integer
        Public Type As HardgoodTypes
        Public Name As String
        ''' <summary>
        ''' Maps Type to its two-letter prefix, the same codes as HardgoodTypeCodes; a Type value
        ''' outside the six members matches no Case, so code stays Nothing and Nothing is returned.
        ''' </summary>
        Public Function GetTypeCode() As String
            Dim code As String

            Select Case Type
                Case HardgoodTypes.Sleeve
                    code = "SL"
                Case HardgoodTypes.Container
                    code = "CN"
                Case HardgoodTypes.Pick
                    code = "PK"
                Case HardgoodTypes.Candle
                    code = "CD"
                Case HardgoodTypes.Cardboard
                    code = "CR"
                Case HardgoodTypes.Other
                    code = "HG"
            End Select
            Return code
        End Function
        ''' <summary>
        ''' Builds the displayed item code as prefix, hyphen and Id padded with leading zeros to at
        ''' least four digits: a Container with Id 42 gives "CN-0042", and Id 12345 gives "CN-12345"
        ''' because the format only sets a minimum width.
        ''' </summary>
        Public Function GetItemCode() As String
            Dim code As String

            Select Case Type
                Case HardgoodTypes.Sleeve
                    code = "SL" & "-" & Format(Id, "#0000")
                Case HardgoodTypes.Container
                    code = "CN" & "-" & Format(Id, "#0000")
                Case HardgoodTypes.Pick
                    code = "PK" & "-" & Format(Id, "#0000")
                Case HardgoodTypes.Candle
                    code = "CD" & "-" & Format(Id, "#0000")
                Case HardgoodTypes.Cardboard
                    code = "CR" & "-" & Format(Id, "#0000")
                Case HardgoodTypes.Other
                    code = "HG" & "-" & Format(Id, "#0000")
            End Select
            Return code
        End Function

    End Structure
    'This structure stores the dimensions of a box
    Public Structure BoxSize
        ''' <summary>
        ''' The three box dimensions are held as Single values with no unit fixed by this structure.
        ''' </summary>
        Public Length As Single
        Public Width As Single
        Public Height As Single
    End Structure
    ''' <summary>
    ''' Selects the operation ModifyTable performs: Add takes a fresh id from GetNextID, while
    ''' Delete and Update need the caller's id to parse as an Integer.
    ''' </summary>
    Public Enum action
        Add = 1
        Delete = 2
        Update = 3
    End Enum


#End Region

    'THis function gets a table with the other hardgood types
    Public Function GetOtherHardgoodSubTypes() As DataTable
        Dim dt As New DataTable
        Dim sql As String
        ' TypeId >= 0 leaves out any rows with a negative TypeId, the same filter
        ' WriteXMLHardgoodTypes, WriteXMLTable and GetHardgoodsTable apply; GetHardgoodTypes does
        ' not filter, so its list can be longer than this one.
        sql = "SELECT * FROM tblHardgoodTypes" _
             & " WHERE TypeId >=0" _
         & " ORDER BY Name"

        dt = GetDataTable(sql)
        Return (dt)

    End Function
#End Region

#Region "Sleeves"


    'This function insert a row in tblSleeves 
    Public Function InsertSleeve(ByVal CompanyId As Integer, ByVal name As String, ByVal vendor As Integer, ByVal thickness As Single, ByVal vendorCode As String, ByVal category As Integer, ByVal pattern As Integer, ByVal shape As Integer, ByVal cost As Single, ByVal bottom As Single, ByVal length As Single, ByVal top As Single, ByVal seasons As String, ByRef id As Integer, ByVal integrationCode As String) As Boolean

        ' Inserts the sleeve row and its season links inside one transaction, so either both land
        ' or neither does. Returns True after commit; on any exception it rolls back, sets id to
        ' -1 and returns False, so callers must check the result before using id.
        Dim sql As String
        ' The key is taken from GetNextID before the connection opens, written into the INSERT,
        ' returned to the caller through ByRef id and reused below as the SleeveId of every season
        ' link.
        id = GetNextID("tblSleeves", "SleeveId")
        sql = "INSERT INTO tblSleeves (CompanyId, SleeveId, Name, VendorId, Thickness,VendorCode"
        sql &= ", CategoryId, PatternId, ShapeId, Cost, Bottom, Length, [Top], IntegrationCode) VALUES "
        ' Apostrophes in the name are turned into backticks rather than doubled, so a name like
        ' Kid's is stored as Kid`s; the other text fields go through EscapeSqlText and keep their
        ' apostrophes.
        sql &= "(" & CompanyId.ToString() & "," & id.ToString & ",'" & name.Replace("'", "`") & "'," & vendor.ToString
        ' Every Single is formatted with the invariant culture so the decimal mark is a period:
        ' 0.5 becomes "0.5" even where the server culture writes "0,5", which inside the VALUES
        ' list would read as two separate values.
        sql &= "," & thickness.ToString(System.Globalization.CultureInfo.InvariantCulture)
        ' An empty vendor code is stored as NULL rather than an empty string; UpdateSleeve, by
        ' contrast, writes whatever string it is given.
        If vendorCode = "" Then
            sql &= ",NULL"
        Else
            sql &= ",'" & EscapeSqlText(vendorCode) & "'"
        End If
        ' Values follow the column list order: category, pattern, shape, cost, bottom, length,
        ' top, then IntegrationCode. integrationCode must not be Nothing, since ToString is called
        ' on it before any SQL runs.
        sql &= "," & category.ToString & "," & pattern.ToString & "," & shape.ToString & "," & cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & bottom.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & length.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & top.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'" & EscapeSqlText(integrationCode.ToString) & "')"

        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbCommand As New SqlCommand
        ' Left unassigned until BeginTransaction succeeds, so if Open throws it is still Nothing
        ' and the null-conditional Rollback and Dispose calls below are skipped.
        Dim dbTransaction As SqlTransaction

        Try
            dbConnection.Open()
            ' The transaction is attached to the command once and covers the sleeve INSERT and
            ' every season INSERT that follows on the same command.
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()

            Dim seasonIds() As String
            ' seasons is a comma list whose last piece is skipped by the loop bound, so callers
            ' send it with a trailing comma: "2,5," splits into "2", "5", "" and links seasons 2
            ' and 5. An empty string adds no links.
            If seasons <> "" Then
                seasonIds = seasons.Split(",")
                For i As Integer = 0 To seasonIds.Length - 2
                    sql = "INSERT INTO tblSleevesAndSeasons (SleeveId, SeasonId) VALUES "
                    ' CInt converts each piece before it goes into the SQL, so a non-numeric entry
                    ' throws here and the sleeve row is rolled back along with any links already
                    ' inserted.
                    sql &= "(" & id.ToString() & "," & CInt(seasonIds(i)).ToString() & ")"
                    dbCommand.CommandText = sql
                    dbCommand.ExecuteNonQuery()
                Next
            End If
            ' Commit comes only after the last season link, keeping the sleeve and its seasons one
            ' unit of work.
            dbTransaction.Commit()

            Return (True)
        Catch ex As Exception
            ' id is reset to -1 so a caller reading only the ByRef value can tell the insert
            ' failed, even though GetNextID had already handed out a number.
            id = -1
            ' dbTransaction is Nothing when Open or BeginTransaction failed, and the ?. operator
            ' then skips the rollback instead of throwing inside the Catch.
            dbTransaction?.Rollback()
            Return (False)
        Finally
            ' Finally runs on both the True and False return paths, closing the connection and
            ' disposing transaction, command and connection.
            dbConnection.Close()
            dbTransaction?.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    'This function updates a rows information in tblSleeves
    Public Function UpdateSleeve(ByVal name As String, ByVal vendor As Integer, ByVal thickness As Single, ByVal vendorCode As String, ByVal category As Integer, ByVal pattern As Integer, ByVal shape As Integer, ByVal cost As Single, ByVal bottom As Single, ByVal length As Single, ByVal top As Single, ByVal seasons As String, ByRef id As Integer, ByVal integrationCode As String) As Boolean

        ' Rewrites every column of the sleeve named by id and replaces its whole season list, all
        ' in one transaction; True on commit, False after rollback. id is ByRef but only read,
        ' never changed.
        Dim sql As String
        sql = "UPDATE tblSleeves SET"
        sql &= " Name = '" & name.Replace("'", "`") & "',"
        sql &= " VendorId = " & vendor.ToString() & ","
        sql &= " Thickness = " & thickness.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        ' Unlike InsertSleeve, an empty vendor code is stored here as an empty string, not NULL;
        ' vendorCode must not be Nothing because ToString is called on it.
        sql &= " VendorCode = '" & EscapeSqlText(vendorCode.ToString) & "',"
        sql &= " CategoryId = " & category.ToString() & ","
        sql &= " PatternId = " & pattern.ToString & ","
        sql &= " ShapeId = " & shape.ToString() & ","
        sql &= " Cost = " & cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " Bottom = " & bottom.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " Length = " & length.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " [Top] = " & top.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " IntegrationCode = '" & EscapeSqlText(integrationCode.ToString()) & "',"
        ' DateModified takes the database server's clock through GETDATE, not the web server's.
        sql &= " [DateModified] = GETDATE()"
        ' If no row has this SleeveId the UPDATE affects nothing, yet the season delete and
        ' inserts below still run and the method still returns True.
        sql &= " WHERE SleeveId = " & id.ToString

        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbCommand As New SqlCommand
        Dim dbTransaction As SqlTransaction

        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()

            ' All existing links are deleted first, so the inserts below form the complete new
            ' set; an empty seasons string therefore leaves the sleeve with no seasons at all.
            sql = "DELETE FROM tblSleevesAndSeasons WHERE SleeveId = " & id.ToString
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()

            Dim seasonIds() As String
            If seasons <> "" Then
                seasonIds = seasons.Split(",")
                ' Same trailing-comma convention as InsertSleeve: "1,4," relinks seasons 1 and 4,
                ' and a non-numeric piece rolls back the whole update.
                For i As Integer = 0 To seasonIds.Length - 2
                    sql = "INSERT INTO tblSleevesAndSeasons (SleeveId, SeasonId) VALUES "
                    sql &= "(" & id.ToString() & "," & CInt(seasonIds(i)).ToString() & ")"
                    dbCommand.CommandText = sql
                    dbCommand.ExecuteNonQuery()
                Next
            End If

            dbTransaction.Commit()

            Return (True)
        Catch ex As Exception
            dbTransaction?.Rollback()
            Return (False)
        Finally
            dbConnection.Close()
            dbTransaction?.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    'Thid function gets the inforamtion for one sleeve from tblSleeves
    Public Function GetSleeve(ByVal CompanyId As Integer, ByVal VendorCode As String) As DataRow
        ' Looks up one sleeve by vendor code within a company and returns its first row; when
        ' nothing matches, Rows(0) throws instead of returning Nothing, so callers must be sure
        ' the code exists. If several sleeves share the code, only the first returned row is used.
        Dim sql As String

        sql = "SELECT * FROM tblSleeves" _
         & " WHERE VendorCode = '" & DataManagerCommon.FormatSQLString(VendorCode) & "' AND " _
        & " CompanyId=" & DataManagerCommon.FormatSQLString(CompanyId)
        Dim dt As DataTable = GetDataTable(sql)

        Return (dt.Rows(0))

    End Function

    'This functions search in qrySleeves for specific criteria
    Public Function GetSleeves(ByVal CompanyId As Integer, ByVal name As String, ByVal vendor As Integer, ByVal thickness As Single, ByVal category As Integer, ByVal pattern As Integer, ByVal shape As Integer, ByVal bottom As Single, ByVal length As Single, ByVal top As Single, ByVal seasons As String) As DataTable

        ' Builds a filtered query over qrySleeves. Text filters apply when non-empty and numeric
        ' filters when greater than -1, so -1 means any value. The season filter runs first as its
        ' own query that turns season ids into a list of sleeve ids.
        Dim sql As String
        Dim where As String = ""
        Dim seasonsWhere As String = ""
        'Get the Ids by season
        If seasons <> "" Then
            Dim seasonIds() As String
            ' seasons uses the trailing-comma form, e.g. "3,7,"; the loop stops one short of the
            ' end so the empty last piece is not passed to CInt.
            seasonIds = seasons.Split(",")
            For i As Integer = 0 To seasonIds.Length - 2
                seasonsWhere &= CInt(seasonIds(i)).ToString() & ","
            Next
            ' Mid drops the trailing comma: "3,7," becomes "3,7" for the IN list.
            seasonsWhere = Mid(seasonsWhere, 1, Len(seasonsWhere) - 1)
            ' Finds every sleeve linked to any of the requested seasons; a sleeve linked to two of
            ' them comes back twice, which only repeats an id inside the IN list.
            sql = "SELECT SleeveId FROM tblSleevesAndSeasons WHERE SeasonId IN (" & seasonsWhere & ")"
            Dim dt As DataTable = GetDataTable(sql)
            Dim dr As DataRow
            ' The same variable now collects sleeve ids instead of season ids: rows for sleeves 10
            ' and 14 give "10,14,".
            seasonsWhere = ""
            For Each dr In dt.Rows
                seasonsWhere &= dr.Item("SleeveId") & ","
            Next
            ' With no linked sleeves the list stays empty and Mid is not called, since it would be
            ' given a length of -1.
            If seasonsWhere <> "" Then
                seasonsWhere = Mid(seasonsWhere, 1, Len(seasonsWhere) - 1)
            End If
        End If
        'If there is a season and there is not sleeves for that season no need to search go out the funtion
        'return an empty datatable
        If (seasons <> "" And seasonsWhere <> "") Or seasons = "" Then

            ' Each condition is added with a leading "AND "; the first one is cut off after the
            ' last filter so the list can be placed straight after WHERE.
            If name <> "" Then
                where &= "AND Name LIKE '%" & EscapeSqlText(name) & "%'"
            End If
            ' A vendor of -1 means no vendor filter; 0 and above are matched exactly.
            If vendor > -1 Then
                where &= "AND VendorId = " & vendor.ToString()
            End If
            ' Single filters are compared with exact equality, so the value must format to what is
            ' stored; invariant culture keeps the period as decimal mark.
            If thickness > -1 Then
                where &= "AND Thickness = " & thickness.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            If category > -1 Then
                where &= "AND CategoryId = " & category.ToString()
            End If
            If pattern > -1 Then
                where &= "AND PatternId = " & pattern.ToString()
            End If
            If shape > -1 Then
                where &= "AND ShapeId = " & shape.ToString()
            End If
            If bottom > -1 Then
                where &= "AND Bottom = " & bottom.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            If length > -1 Then
                where &= "AND Length = " & length.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            If top > -1 Then
                where &= "AND [Top] = " & top.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            ' Mid from position 5 removes the first four characters, the leading "AND ": "AND
            ' VendorId = 3" becomes "VendorId = 3".
            If where <> "" Then
                where = Mid(where, 5, Len(where))
            End If
        End If
        ' Five cases follow. A season filter that matched no sleeves yields WHERE 1 = 0; the other
        ' four combine the sleeve-id list and the field conditions as present and add the company
        ' filter, each sorted by Name.
        If seasons <> "" And seasonsWhere = "" Then
            ' 1 = 0 is false for every row, so the result is empty but still carries qrySleeves'
            ' full column schema for whatever binds to it.
            sql = "SELECT * FROM qrySleeves WHERE 1 = 0"
        ElseIf seasonsWhere <> "" And where <> "" Then
            ' Example: seasons "2," linked to sleeves 10 and 14, name "red", company 1 give SELECT
            ' * FROM qrySleeves WHERE Name LIKE '%red%' AND SleeveId IN (10,14) AND CompanyId = 1
            ' ORDER BY Name.
            sql = "SELECT * FROM qrySleeves WHERE " & where
            sql &= " AND SleeveId IN (" & seasonsWhere & ")"
            sql &= " AND CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        ElseIf seasonsWhere <> "" Then
            sql = "SELECT * FROM qrySleeves WHERE "
            sql &= " SleeveId IN (" & seasonsWhere & ")"
            sql &= " AND CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        ElseIf where <> "" Then
            sql = "SELECT * FROM qrySleeves WHERE " & where
            sql &= " AND CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        Else
            ' No filters at all: every sleeve of the company, ordered by name.
            sql = "SELECT * FROM qrySleeves"
            sql &= " WHERE CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        End If


        Return GetDataTable(sql)

    End Function

    'This function gets the info for a sleeve in qrySleeves given its id
    Public Function GetSleeves(ByVal Id As Integer) As DataTable

        ' Lookup by key only, with no company condition, so the id alone selects the row; an
        ' unknown id returns an empty table rather than throwing.
        Dim sql As String = "SELECT * FROM qrySleeves WHERE SleeveId = " & Id.ToString

        Return GetDataTable(sql)

    End Function

    'This function gets the all the records in table qrySleeve
    Public Function GetSleeves(ByVal CompanyId As Integer, ByVal sortBy As String, ByVal sortMode As String, Optional ByVal status As Boolean? = Nothing) As DataTable
        ' Lists a company's sleeves with a caller-chosen sort. status Nothing returns active and
        ' inactive rows; True keeps IsActive = 1 and False keeps IsActive = 0.
        Dim sql As String

        sql = "SELECT * FROM qrySleeves"
        sql &= " WHERE CompanyId = " & CompanyId.ToString

        If status.HasValue Then
            ' Convert.ToInt32 turns True into 1 and False into 0 to compare with the IsActive
            ' column.
            sql &= " AND IsActive = " & Convert.ToInt32(status.Value).ToString
        End If

        ' The sort column goes inside square brackets with any "]" doubled by EscapeSqlName, and
        ' the direction is reduced to ASC or DESC by SqlSortMode, so "Name" and "desc" give ORDER
        ' BY [Name] DESC.
        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)

    End Function

    'This function gets the names and sizes of all the sleeves in tblSleeves
    Public Function GetSleeveNames(ByVal CompanyId As Integer, ByVal sortBy As String, ByVal sortMode As String) As DataTable
        ' Returns SleeveId with a display label that joins the trimmed name and the three
        ' dimensions as inches, for pick lists.
        Dim sql As String

        ' CAST to CHAR pads the text to a fixed width, so RTRIM strips the padding: a sleeve Clear
        ' with Bottom 4, Length 12 and Top 6 is labelled Clear   4"x12"x6". The doubled quotes in
        ' the VB string become single inch marks in the SQL.
        sql = "SELECT SleeveId, (RTRIM(Name) + '   ' + RTRIM(CAST(Bottom AS CHAR)) + '""x' + RTRIM(CAST(Length AS CHAR)) + '""x' + RTRIM(CAST([Top] AS CHAR))) + '""' AS Name FROM tblSleeves"
        sql &= " WHERE CompanyId = " & CompanyId.ToString
        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)

    End Function

    Public Function GetHardgoodsPicturePathByVendorCode(ByVal VendorCodes As String, ByVal Type As String) As DataTable
        ' Picks one of three stored procedures from Type ("Sleeves", "Picks" or "Foods"); any
        ' other value leaves CommandText empty and Fill then throws. The whole VendorCodes string
        ' is passed as one parameter, and its splitting is left to the procedure.
        Using dbConnection = New SqlConnection(ConnectionString)
            dbConnection.Open()
            Using command = New SqlCommand
                command.Connection = dbConnection
                If Type = "Sleeves" Then
                    command.CommandText = "GetSleevePicturePathByVendorCode"
                ElseIf Type = "Picks" Then
                    command.CommandText = "GetPickPicturePathByVendorCode"
                ElseIf Type = "Foods" Then
                    command.CommandText = "GetFoodPicturePathByVendorCode"
                End If
                command.CommandType = CommandType.StoredProcedure
                ' AddWithValue takes the parameter type from the .NET String, so it is sent as
                ' nvarchar.
                command.Parameters.AddWithValue("@VendorCodes", VendorCodes)
                ' The nested Using blocks dispose adapter, command and connection even if Fill
                ' throws; the filled DataTable no longer needs the connection, so returning it
                ' from inside them is fine.
                Using da = New SqlDataAdapter(command)
                    Dim dt = New DataTable()
                    da.Fill(dt)
                    Return dt
                End Using
            End Using
        End Using
    End Function

#End Region

#Region "Containers"

    'This function insert a row in tblContainer
    Public Function InsertContainer(ByVal CompanyId As Integer, ByVal name As String, ByVal vendor As Integer, ByVal vendorCode As String, ByVal category As Integer, ByVal material As Integer, ByVal cost As Single, ByVal diameter As Single, ByVal height As Single, ByVal width As Single, ByVal description As String, ByVal seasons As String, ByRef id As Integer, ByVal integrationCode As String) As Boolean
        ' Same pattern as InsertSleeve: one transaction for the container row and its season
        ' links, key from GetNextID returned through ByRef id, and -1 with False after any
        ' failure.
        Dim sql As String
        id = GetNextID("tblContainers", "ContainerId")
        sql = "INSERT INTO tblContainers (CompanyId, ContainerId, Name, VendorId, VendorCode"
        sql &= ", Description, CategoryId, MaterialId, Cost, Diameter, Height, Width, IntegrationCode) VALUES "
        sql &= "(" & CompanyId.ToString() & "," & id.ToString & ",'" & name.Replace("'", "`") & "'," & vendor.ToString
        If vendorCode = "" Then
            sql &= ",NULL"
        Else
            sql &= ",'" & EscapeSqlText(vendorCode) & "'"
        End If
        ' An empty description is stored as NULL; otherwise its apostrophes become backticks, as
        ' with the name.
        If description = "" Then
            sql &= ",NULL"
        Else
            sql &= ",'" & description.Replace("'", "`") & "'"
        End If
        sql &= "," & category.ToString & "," & material.ToString
        sql &= "," & cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & diameter.ToString(System.Globalization.CultureInfo.InvariantCulture)
        ' Values follow the column list order: category, material, cost, diameter, height, width,
        ' integration code; integrationCode must not be Nothing.
        sql &= "," & height.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & width.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'" & EscapeSqlText(integrationCode.ToString) & "')"

        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbCommand As New SqlCommand
        Dim dbTransaction As SqlTransaction

        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()

            Dim seasonIds() As String
            If seasons <> "" Then
                seasonIds = seasons.Split(",")
                ' Trailing-comma season list: "1,3," links seasons 1 and 3; a non-numeric piece
                ' makes CInt throw and rolls back the container row too.
                For i As Integer = 0 To seasonIds.Length - 2
                    sql = "INSERT INTO tblContainersAndSeasons (ContainerId, SeasonId) VALUES "
                    sql &= "(" & id.ToString() & "," & CInt(seasonIds(i)).ToString() & ")"
                    dbCommand.CommandText = sql
                    dbCommand.ExecuteNonQuery()
                Next
            End If
            dbTransaction.Commit()

            Return (True)
        Catch ex As Exception
            id = -1
            dbTransaction?.Rollback()
            Return (False)
        Finally
            dbConnection.Close()
            dbTransaction?.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    'This function updates a rows information in tblContainers
    Public Function UpdateContainer(ByVal name As String, ByVal vendor As Integer, ByVal vendorCode As String, ByVal category As Integer, ByVal material As Integer, ByVal cost As Single, ByVal diameter As Single, ByVal height As Single, ByVal width As Single, ByVal description As String, ByVal seasons As String, ByRef id As Integer, ByVal integrationCode As String) As Boolean

        ' Rewrites every column of the container and replaces its season links in one transaction.
        ' The Description clause comes last because each preceding clause ends with a comma and
        ' this one must not.
        Dim sql As String
        sql = "UPDATE tblContainers SET"
        sql &= " Name = '" & name.Replace("'", "`") & "',"
        sql &= " VendorId = " & vendor.ToString() & ","
        ' An empty vendor code is stored as an empty string here, whereas InsertContainer stores
        ' NULL.
        sql &= " VendorCode = '" & EscapeSqlText(vendorCode.ToString) & "',"
        sql &= " CategoryId = " & category.ToString() & ","
        sql &= " MaterialId = " & material.ToString() & ","
        sql &= " Cost = " & cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " Diameter = " & diameter.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " Height = " & height.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " Width = " & width.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " IntegrationCode = '" & EscapeSqlText(integrationCode.ToString()) & "',"
        ' The trailing comma here joins whichever Description clause the branch below adds.
        sql &= " [DateModified] = GETDATE(),"
        If description = "" Then
            sql &= " Description = NULL"
        Else
            sql &= " Description = '" & description.Replace("'", "`") & "'"
        End If
        sql &= " WHERE ContainerId = " & id.ToString

        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbCommand As New SqlCommand
        Dim dbTransaction As SqlTransaction

        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()

            ' Deleting every link first makes the call a full replacement; an empty seasons string
            ' leaves the container with no seasons.
            sql = "DELETE FROM tblContainersAndSeasons WHERE ContainerId = " & id.ToString
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()

            Dim seasonIds() As String
            If seasons <> "" Then
                seasonIds = seasons.Split(",")
                For i As Integer = 0 To seasonIds.Length - 2
                    sql = "INSERT INTO tblContainersAndSeasons (ContainerId, SeasonId) VALUES "
                    sql &= "(" & id.ToString() & "," & CInt(seasonIds(i)).ToString() & ")"
                    dbCommand.CommandText = sql
                    dbCommand.ExecuteNonQuery()
                Next
            End If

            dbTransaction.Commit()

            Return (True)
        Catch ex As Exception
            dbTransaction?.Rollback()
            Return (False)
        Finally
            dbConnection.Close()
            dbTransaction?.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    'This functions search in qryContainers for specific criteria
    Public Function GetContainers(ByVal CompanyId As Integer, ByVal name As String, ByVal vendor As Integer, ByVal vendorCode As String, ByVal category As Integer, ByVal material As Integer, ByVal diameter As Single, ByVal height As Single, ByVal width As Single, ByVal seasons As String) As DataTable

        ' Same search as GetSleeves over qryContainers, with an extra substring filter on vendor
        ' code; numeric filters at -1 are ignored, and a season list is resolved to container ids
        ' first.
        Dim sql As String
        Dim where As String = ""
        Dim seasonsWhere As String = ""
        'Get the Ids by season
        If seasons <> "" Then
            Dim seasonIds() As String
            seasonIds = seasons.Split(",")
            For i As Integer = 0 To seasonIds.Length - 2
                seasonsWhere &= CInt(seasonIds(i)).ToString() & ","
            Next
            ' Strips the trailing comma: "4,9," becomes "4,9".
            seasonsWhere = Mid(seasonsWhere, 1, Len(seasonsWhere) - 1)

            sql = "SELECT ContainerId FROM tblContainersAndSeasons WHERE SeasonId IN (" & seasonsWhere & ")"
            Dim dt As DataTable = GetDataTable(sql)
            Dim dr As DataRow
            seasonsWhere = ""
            For Each dr In dt.Rows
                ' Collects matched ContainerIds into a comma list; ids repeated across several
                ' seasons are harmless inside IN.
                seasonsWhere &= dr.Item("ContainerId") & ","
            Next

            ' Guarded so an empty list never reaches Mid with a negative length.
            If seasonsWhere <> "" Then
                seasonsWhere = Mid(seasonsWhere, 1, Len(seasonsWhere) - 1)
            End If

        End If

        'If there is a season and there is not containers for that season no need to search go out the funtion
        'return an empty datatable
        If (seasons <> "" And seasonsWhere <> "") Or seasons = "" Then
            If name <> "" Then
                where &= "AND Name LIKE '%" & EscapeSqlText(name) & "%'"
            End If
            ' The vendor code matches anywhere in the stored code, so "12" finds "A12" and "120".
            If vendorCode <> "" Then
                where &= "AND VendorCode LIKE '%" & EscapeSqlText(vendorCode) & "%'"
            End If
            If vendor > -1 Then
                where &= "AND VendorId = " & vendor.ToString()
            End If
            If category > -1 Then
                where &= "AND CategoryId = " & category.ToString()
            End If
            If material > -1 Then
                where &= "AND MaterialId = " & material.ToString()
            End If
            If diameter > -1 Then
                where &= "AND Diameter = " & diameter.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            If height > -1 Then
                where &= "AND Height = " & height.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            If width > -1 Then
                where &= "AND Width = " & width.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If

            If where <> "" Then
                ' Cuts the leading "AND " (four characters) from the first condition.
                where = Mid(where, 5, Len(where))
            End If
        End If
        ' A season filter with no matching containers returns an empty result with full columns
        ' instead of dropping the filter and listing everything.
        If seasons <> "" And seasonsWhere = "" Then
            sql = "SELECT * FROM qryContainers WHERE 1 = 0"
        ElseIf seasonsWhere <> "" And where <> "" Then
            sql = "SELECT * FROM qryContainers WHERE " & where
            sql &= " AND ContainerId IN (" & seasonsWhere & ")"
            sql &= " AND CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        ElseIf seasonsWhere <> "" Then
            sql = "SELECT * FROM qryContainers WHERE "
            sql &= " ContainerId IN (" & seasonsWhere & ")"
            sql &= " AND CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        ElseIf where <> "" Then
            sql = "SELECT * FROM qryContainers WHERE " & where
            sql &= " AND CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        Else
            sql = "SELECT * FROM qryContainers"
            sql &= " WHERE CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        End If

        Return GetDataTable(sql)

    End Function

    'This function gets the info for a container in qryContainers given its id
    Public Function GetContainers(ByVal Id As Integer) As DataTable

        ' Key-only lookup with no company condition; an unknown id gives an empty table.
        Dim sql As String = "SELECT * FROM qryContainers WHERE ContainerId = " & Id.ToString

        Return GetDataTable(sql)

    End Function

    'This function gets the all the records in table qryContainers
    Public Function GetContainers(ByVal CompanyId As Integer, ByVal sortBy As String, ByVal sortMode As String, Optional ByVal status As Boolean? = Nothing) As DataTable
        ' Same listing rules as the sleeve list: optional IsActive filter, bracketed sort column
        ' and ASC or DESC direction.
        Dim sql As String

        sql = "SELECT * FROM qryContainers"
        sql &= " WHERE CompanyId = " & CompanyId.ToString

        If status.HasValue Then
            sql &= " AND IsActive = " & Convert.ToInt32(status.Value).ToString
        End If

        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)

    End Function

    Public Function GetContainerCategories() As DataTable
        Dim sql As String
        ' Container categories across all companies, ordered alphabetically; the same rows
        ' WriteXMLContainerCategories exports.
        sql = "SELECT * FROM tblContainerCategories ORDER BY Name"
        Return GetDataTable(sql)
    End Function


#End Region

#Region "Cardboards"

    'This function insert a row in tblCardboard
    Public Function InsertCardboard(ByVal CompanyId As Integer, ByVal name As String, ByVal vendor As Integer, ByVal vendorCode As String, ByVal category As Integer, ByVal cost As Single, ByVal width As Single, ByVal length As Single, ByVal height As Single, ByVal description As String, ByRef id As Integer, ByVal integrationCode As String) As Boolean

        ' Inserts one cardboard row in a transaction; cardboards have no season links. Empty
        ' vendor code, description and integration code each become NULL here.
        Dim sql As String
        ' Key reserved before the INSERT and handed back through ByRef id; reset to -1 if the
        ' insert fails.
        id = GetNextID("tblCardboards", "CardboardId")
        sql = "INSERT INTO tblCardboards (CompanyId, CardboardId, Name, VendorId"
        sql &= ", CategoryId, Cost, Width, Length, Height, VendorCode, Description, IntegrationCode) VALUES "
        sql &= "(" & CompanyId.ToString() & "," & id.ToString & ",'" & name.Replace("'", "`") & "'," & vendor.ToString
        sql &= "," & category.ToString & "," & cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        ' No comma follows height; each optional field appended below supplies its own leading
        ' comma.
        sql &= width.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & length.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & height.ToString(System.Globalization.CultureInfo.InvariantCulture)
        If vendorCode = "" Then
            sql &= ",NULL"
        Else
            sql &= ",'" & EscapeSqlText(vendorCode) & "'"
        End If
        If description = "" Then
            sql &= ",NULL"
        Else
            sql &= ",'" & description.Replace("'", "`") & "'"
        End If
        ' Cardboard is the only insert here that stores an empty integration code as NULL instead
        ' of ''.
        If integrationCode = "" Then
            sql &= ",NULL"
        Else
            sql &= ",'" & EscapeSqlText(integrationCode.ToString) & "'"
        End If
        ' Closes the VALUES list after the last optional field.
        sql &= ")"

        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbCommand As New SqlCommand
        Dim dbTransaction As SqlTransaction

        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()
            dbTransaction.Commit()

            Return (True)
        Catch ex As Exception
            id = -1
            dbTransaction?.Rollback()
            Return (False)
        Finally
            dbConnection.Close()
            dbTransaction?.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    'This function updates a row in tblCardboards
    Public Function UpdateCardboard(ByVal name As String, ByVal vendor As Integer, ByVal vendorCode As String, ByVal category As Integer, ByVal cost As Single, ByVal width As Single, ByVal length As Single, ByVal height As Single, ByRef id As Integer, ByVal description As String, ByVal integrationCode As String) As Boolean
        ' Updates all cardboard columns with a single statement and no transaction, since only one
        ' command runs. Returns True when the statement executes, even if no row has that id, and
        ' False on any exception.
        Dim sql As String
        sql = "UPDATE tblCardboards SET"
        sql &= " Name = '" & name.Replace("'", "`") & "',"
        sql &= " VendorId = " & vendor.ToString() & ","
        sql &= " VendorCode = '" & EscapeSqlText(vendorCode.ToString) & "',"
        sql &= " CategoryId = " & category.ToString() & ","
        sql &= " Cost = " & cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " Width = " & width.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " Length = " & length.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " Height = " & height.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " IntegrationCode = '" & EscapeSqlText(integrationCode.ToString) & "',"
        ' The trailing comma joins the Description clause added by the branch below.
        sql &= " [DateModified] = GETDATE(),"
        If description = "" Then
            sql &= " Description = NULL"
        Else
            sql &= " Description = '" & description.Replace("'", "`") & "'"
        End If
        sql &= " WHERE CardboardId = " & id.ToString
        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbCommand As New SqlCommand
        Try
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()
            Return (True)
        Catch ex As Exception
            Return (False)
        Finally
            dbConnection.Close()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    'This functions search in qryCardboards for specific criteria
    Public Function GetCardboards(ByVal CompanyId As Integer, ByVal name As String, ByVal vendor As Integer, ByVal vendorcode As String, ByVal category As Integer, ByVal length As Single, ByVal width As Single, ByVal height As Single) As DataTable

        ' Filters qryCardboards by name and vendor code substrings and by exact vendor, category
        ' and dimension values, each ignored at -1; there is no season step for cardboards.
        Dim sql As String
        Dim where As String = ""
        If name <> "" Then
            where &= "AND Name LIKE '%" & EscapeSqlText(name) & "%'"
        End If
        If vendorcode <> "" Then
            where &= "AND VendorCode LIKE '%" & EscapeSqlText(vendorcode) & "%'"
        End If
        If vendor > -1 Then
            where &= "AND VendorId = " & vendor.ToString()
        End If
        If category > -1 Then
            where &= "AND CategoryId = " & category.ToString()
        End If
        If length > -1 Then
            where &= "AND Length = " & length.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        If width > -1 Then
            where &= "AND Width = " & width.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        If height > -1 Then
            where &= "AND Height = " & height.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If

        ' With conditions, the leading "AND " is cut and the company filter appended; without them
        ' only the company filter applies. Both are ordered by Name.
        If where <> "" Then
            where = Mid(where, 5, Len(where))
            sql = "SELECT * FROM qryCardboards WHERE " & where
            sql &= " AND CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        Else
            sql = "SELECT * FROM qryCardboards"
            sql &= " WHERE CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        End If

        Return GetDataTable(sql)

    End Function

    'This function gets the info for a cardboard in qryCardboards given its id
    Public Function GetCardboards(ByVal id As Integer) As DataTable

        ' Key-only lookup; no company condition.
        Dim sql As String = "SELECT * FROM qryCardboards WHERE CardboardId = " & id.ToString

        Return GetDataTable(sql)

    End Function

    'This function gets the all the records in table qryCardboards
    Public Function GetCardboards(ByVal CompanyId As Integer, ByVal sortBy As String, ByVal sortMode As String, Optional ByVal status As Boolean? = Nothing) As DataTable
        ' Company listing with optional IsActive filter and caller-chosen sort, like the other
        ' types.
        Dim sql As String

        sql = "SELECT * FROM qryCardboards"
        sql &= " WHERE CompanyId = " & CompanyId.ToString

        If status.HasValue Then
            sql &= " AND IsActive = " & Convert.ToInt32(status.Value).ToString
        End If

        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)

    End Function


#End Region

#Region "Hardgoods"
    Public Function InsertHardgood(ByVal CompanyId As Integer, ByVal name As String, ByVal vendor As Integer, ByVal vendorCode As String, ByVal type As Integer, ByVal cost As Single, ByVal description As String, ByRef id As Integer, ByVal integrationCode As String) As Boolean

        ' Inserts a generic hardgood whose subtype is the TypeId passed as type; there are no
        ' season links, but the INSERT still runs in a transaction so a failure rolls back and
        ' sets id to -1.
        Dim sql As String
        Dim dbConnection As SqlConnection
        Dim dbCommand As SqlCommand
        Dim dbTransaction As SqlTransaction

        ' Key reserved from GetNextID and returned through ByRef id.
        id = GetNextID("tblHardgoods", "HardgoodId")
        sql = "INSERT INTO tblHardgoods (CompanyId, HardgoodId, Name, TypeId, VendorId, VendorCode"
        sql &= ", Description, Cost, IntegrationCode) VALUES "
        ' Column order: CompanyId, HardgoodId, Name, TypeId, VendorId, then VendorCode,
        ' Description, Cost and IntegrationCode as appended below.
        sql &= "(" & CompanyId.ToString() & "," & id.ToString & ",'" & name.Replace("'", "`") & "'," & type.ToString & "," & vendor.ToString
        If vendorCode = "" Then
            sql &= ",NULL"
        Else
            sql &= ",'" & EscapeSqlText(vendorCode) & "'"
        End If
        If description = "" Then
            sql &= ",NULL"
        Else
            sql &= ",'" & description.Replace("'", "`") & "'"
        End If
        sql &= "," & cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'" & EscapeSqlText(integrationCode.ToString) & "')"

        dbConnection = New SqlConnection(ConnectionString)
        dbCommand = New SqlCommand
        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()
            dbTransaction.Commit()
            Return (True)
        Catch ex As Exception
            id = -1
            dbTransaction?.Rollback()
            Return (False)
        Finally
            dbConnection.Close()
            dbTransaction?.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    'This function updates a row in tblHardgoods
    Public Function UpdateHardgood(ByVal name As String, ByVal vendor As Integer, ByVal vendorCode As String, ByVal type As Integer, ByVal cost As Single, ByVal description As String, ByRef id As Integer, ByVal integrationCode As String) As Boolean

        ' One UPDATE inside a transaction; True after commit, False after rollback. An id that
        ' matches no row still returns True.
        Dim sql As String
        Dim dbConnection As SqlConnection
        Dim dbCommand As SqlCommand
        Dim dbTransaction As SqlTransaction

        sql = "UPDATE tblHardgoods SET"
        sql &= " Name = '" & name.Replace("'", "`") & "',"
        sql &= " VendorId = " & vendor.ToString() & ","
        sql &= " VendorCode = '" & EscapeSqlText(vendorCode.ToString) & "',"
        sql &= " TypeId = " & type.ToString() & ","
        sql &= " Cost = " & cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " IntegrationCode = '" & EscapeSqlText(integrationCode.ToString()) & "',"
        sql &= " [DateModified] = GETDATE(),"
        ' The column name is written once and the branch below supplies NULL or the quoted text.
        sql &= " Description = "
        If description = "" Then
            sql &= "NULL"
        Else

            sql &= "'" & description.Replace("'", "`") & "'"
        End If
        ' WHERE starts with a space so it does not run into the description literal.
        sql &= " WHERE HardgoodId = " & id.ToString
        dbConnection = New SqlConnection(ConnectionString)
        dbCommand = New SqlCommand
        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()
            dbTransaction.Commit()

            Return (True)
        Catch ex As Exception
            dbTransaction?.Rollback()
            Return (False)
        Finally
            dbConnection.Close()
            dbTransaction?.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    'This function search in qryHardgoods for spesific criteria
    Public Function GetHardgoods(ByVal CompanyId As Integer, ByVal Name As String, ByVal Vendor As Integer, ByVal VendorCode As String, ByVal Type As Integer, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer) As DataTable
        ' Builds a filtered list over qryHardgoods, joining conditions with a flag instead of
        ' stripping a prefix: the first condition is written bare and each later one starts with
        ' "AND ". The company condition comes last in both branches, so the WHERE clause is never
        ' empty.
        Dim Sql As String
        Dim Where As Boolean = False

        ' Sql begins as Nothing, and += with a String treats Nothing as empty. TotalItems is a
        ' constant NULL column in the result.
        Sql += " SELECT HardgoodId,Name,TypeId,VendorId,VendorCode,Description,Cost,Type,Vendor,CompanyId,NULL AS TotalItems, HardgoodIdentifier"
        Sql += " FROM qryHardgoods WHERE "

        ' Name is matched as a substring; an empty string means no name filter.
        If Name <> "" Then
            If Where = False Then
                Sql += "Name LIKE '%" & EscapeSqlText(Name) & "%'"
                Where = True
            Else
                Sql += "AND Name LIKE '%" & EscapeSqlText(Name) & "%'"
            End If
        End If

        If VendorCode <> "" Then
            If Where = False Then
                Sql += "VendorCode LIKE '%" & EscapeSqlText(VendorCode) & "%'"
                Where = True
            Else
                Sql += "AND VendorCode LIKE '%" & EscapeSqlText(VendorCode) & "%'"
            End If
        End If

        ' -1 for vendor or type means any value.
        If Vendor > -1 Then
            If Where = False Then
                Sql += "VendorId = " & Vendor.ToString()
                Where = True
            Else
                Sql += "AND VendorId = " & Vendor.ToString()
            End If
        End If

        If Type > -1 Then
            If Where = False Then
                Sql += "TypeId = " & Type.ToString()
                Where = True
            Else
                Sql += "AND TypeId = " & Type.ToString()
            End If
        End If

        ' With no earlier condition the company filter becomes the only one; there is no ORDER BY,
        ' so row order is left to the server.
        If Where = False Then
            Sql += " CompanyId = " & CompanyId.ToString()
            Where = True
        Else
            Sql += " AND CompanyId = " & CompanyId.ToString()
        End If

        Return GetDataTable(Sql)

    End Function

    'This function gets the infor for a hardgood in qryHardgoods given a hardgood id
    Public Function GetHardgoods(ByVal Id As Integer) As DataTable

        ' Key-only lookup; no company condition.
        Dim sql As String = "SELECT * FROM qryHardgoods WHERE HardgoodId = " & Id.ToString

        Return GetDataTable(sql)

    End Function

    'This function gets the all the records in table qryHardgoods or qryHardgoodsAndLabor
    Public Function GetHardgoods(ByVal CompanyId As Integer, ByVal sortBy As String, ByVal sortMode As String, ByVal productComponents As Boolean, Optional ByVal status As Boolean? = Nothing) As DataTable
        ' productComponents switches the source to qryHardgoodsAndLabor, the view
        ' WriteXMLHardgoodsTable lists and GetHardgoodLabor reads labor from; otherwise
        ' qryHardgoods is used.
        Dim sql As String

        If productComponents Then
            sql = "SELECT * FROM qryHardgoodsAndLabor"
        Else
            sql = "SELECT * FROM qryHardgoods"
        End If

        sql &= " WHERE CompanyId = " & CompanyId.ToString

        If status.HasValue Then
            sql &= " AND IsActive = " & Convert.ToInt32(status.Value).ToString
        End If

        ' Bracketed, escaped sort column and a direction limited to ASC or DESC.
        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)

    End Function

#End Region

#Region "Picks"

    'This function inserts a row in tblPicks
    Public Function InsertPick(ByVal CompanyId As Integer, ByVal name As String, ByVal vendor As Integer, ByVal vendorCode As String, ByVal cost As Single, ByVal description As String, ByVal length As Single, ByVal seasons As String, ByRef id As Integer, ByVal IntegrationCode As String) As Boolean

        ' Same transactional pattern as InsertSleeve for picks: row plus season links in one
        ' transaction, key from GetNextID through ByRef id, -1 and False on failure.
        Dim sql As String
        id = GetNextID("tblPicks", "PickId")
        sql = "INSERT INTO tblPicks (CompanyId, PickId, Name, VendorId, VendorCode"
        sql &= ", Description, Cost, Length, IntegrationCode) VALUES "
        sql &= "(" & CompanyId.ToString() & "," & id.ToString & ",'" & name.Replace("'", "`") & "'," & vendor.ToString
        If vendorCode = "" Then
            sql &= ",NULL"
        Else
            sql &= ",'" & EscapeSqlText(vendorCode) & "'"
        End If
        If description = "" Then
            sql &= ",NULL"
        Else
            sql &= ",'" & description.Replace("'", "`") & "'"
        End If
        ' Cost, length and integration code follow the column order; IntegrationCode must not be
        ' Nothing.
        sql &= "," & cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & length.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'" & EscapeSqlText(IntegrationCode.ToString()) & "')"

        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbCommand As New SqlCommand
        Dim dbTransaction As SqlTransaction

        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()

            Dim seasonIds() As String
            If seasons <> "" Then
                seasonIds = seasons.Split(",")
                ' Trailing-comma list: "6," links season 6 only, and an empty seasons string adds
                ' no links.
                For i As Integer = 0 To seasonIds.Length - 2
                    sql = "INSERT INTO tblPicksAndSeasons (PickId, SeasonId) VALUES "
                    sql &= "(" & id.ToString() & "," & CInt(seasonIds(i)).ToString() & ")"
                    dbCommand.CommandText = sql
                    dbCommand.ExecuteNonQuery()
                Next
            End If
            dbTransaction.Commit()
            Return (True)
        Catch ex As Exception
            id = -1
            dbTransaction?.Rollback()
            Return (False)
        Finally
            dbConnection.Close()
            dbTransaction?.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    'This function updates a rows information in tblPicks
    Public Function UpdatePick(ByVal name As String, ByVal vendor As Integer, ByVal vendorCode As String, ByVal cost As Single, ByVal description As String, ByVal length As Single, ByVal seasons As String, ByRef id As Integer, ByVal integrationCode As String) As Boolean

        ' Updates the pick and replaces its season links in one transaction; True on commit, False
        ' after rollback.
        Dim sql As String

        sql = "UPDATE tblPicks SET"
        sql &= " Name = '" & name.Replace("'", "`") & "',"
        sql &= " VendorId = " & vendor.ToString() & ","
        sql &= " VendorCode = '" & EscapeSqlText(vendorCode.ToString) & "',"
        sql &= " Cost = " & cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " Length = " & length.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " IntegrationCode = '" & EscapeSqlText(integrationCode.ToString()) & "',"
        sql &= " [DateModified] = GETDATE(),"
        sql &= " Description = "
        If description = "" Then
            sql &= "NULL"
        Else

            sql &= "'" & description.Replace("'", "`") & "'"
        End If
        sql &= " WHERE PickId = " & id.ToString
        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbCommand As New SqlCommand
        Dim dbTransaction As SqlTransaction

        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection

            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()

            ' Delete then reinsert, so the list passed becomes the complete set of seasons for
            ' this pick.
            sql = "DELETE FROM tblPicksAndSeasons WHERE PickId = " & id.ToString
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()

            Dim seasonIds() As String
            If seasons <> "" Then
                seasonIds = seasons.Split(",")
                For i As Integer = 0 To seasonIds.Length - 2
                    sql = "INSERT INTO tblPicksAndSeasons (PickId, SeasonId) VALUES "
                    sql &= "(" & id.ToString() & "," & CInt(seasonIds(i)).ToString() & ")"
                    dbCommand.CommandText = sql
                    dbCommand.ExecuteNonQuery()
                Next
            End If
            dbTransaction.Commit()
            Return (True)
        Catch ex As Exception
            dbTransaction?.Rollback()
            Return (False)
        Finally
            dbConnection.Close()
            dbTransaction?.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    'This functions search in qryPicks for specific criteria
    Public Function GetPicks(ByVal CompanyId As Integer, ByVal name As String, ByVal vendor As Integer, ByVal vendorCode As String, ByVal length As Single, ByVal seasons As String) As DataTable

        ' Search like GetSleeves over qryPicks, with name and vendor code substrings, exact vendor
        ' and length (ignored at -1), and an optional season list resolved to pick ids first.
        Dim sql As String
        Dim where As String = ""
        Dim seasonsWhere As String = ""
        'Get the Ids by season
        If seasons <> "" Then
            Dim seasonIds() As String
            seasonIds = seasons.Split(",")
            For i As Integer = 0 To seasonIds.Length - 2
                seasonsWhere &= CInt(seasonIds(i)).ToString() & ","
            Next
            ' Strips the trailing comma of the season id list.
            seasonsWhere = Mid(seasonsWhere, 1, Len(seasonsWhere) - 1)

            sql = "SELECT PickId FROM tblPicksAndSeasons WHERE SeasonId IN (" & seasonsWhere & ")"
            Dim dt As DataTable = GetDataTable(sql)
            Dim dr As DataRow
            seasonsWhere = ""
            For Each dr In dt.Rows
                ' Collects the PickIds linked to the requested seasons; duplicates are harmless
                ' inside IN.
                seasonsWhere &= dr.Item("PickId") & ","
            Next
            If seasonsWhere <> "" Then
                seasonsWhere = Mid(seasonsWhere, 1, Len(seasonsWhere) - 1)
            End If
        End If
        'If there is a season and there is not picks for that season no need to search go out the funtion
        'return an empty datatable
        If (seasons <> "" And seasonsWhere <> "") Or seasons = "" Then


            If name <> "" Then
                where &= "AND Name LIKE '%" & EscapeSqlText(name) & "%'"
            End If
            If vendorCode <> "" Then
                where &= "AND VendorCode LIKE '%" & EscapeSqlText(vendorCode) & "%'"
            End If
            If vendor > -1 Then
                where &= "AND VendorId = " & vendor.ToString()
            End If
            If length > -1 Then
                where &= "AND Length = " & length.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If

            If where <> "" Then
                ' Removes the leading "AND " from the first condition.
                where = Mid(where, 5, Len(where))
            End If
        End If
        ' Requested seasons with no linked picks give an empty result that keeps qryPicks'
        ' columns.
        If seasons <> "" And seasonsWhere = "" Then
            sql = "SELECT * FROM qryPicks WHERE 1 = 0"
        ElseIf seasonsWhere <> "" And where <> "" Then
            sql = "SELECT * FROM qryPicks WHERE " & where
            sql &= " AND PickId IN (" & seasonsWhere & ")"
            sql &= " AND CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        ElseIf seasonsWhere <> "" Then
            sql = "SELECT * FROM qryPicks WHERE "
            sql &= " PickId IN (" & seasonsWhere & ")"
            sql &= " AND CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        ElseIf where <> "" Then
            sql = "SELECT * FROM qryPicks WHERE " & where
            sql &= " AND CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        Else
            sql = "SELECT * FROM qryPicks"
            sql &= " WHERE CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        End If

        Return GetDataTable(sql)

    End Function



    'This function gets the information for a pick in qryPick given the id
    Public Function GetPicks(ByVal Id As Integer) As DataTable

        ' Key-only lookup; no company condition.
        Dim sql As String = "SELECT * FROM qryPicks WHERE PickId = " & Id.ToString

        Return GetDataTable(sql)

    End Function

    'This function gets the all the records in table qryPicks
    Public Function GetPicks(ByVal CompanyId As Integer, ByVal sortBy As String, ByVal sortMode As String, Optional ByVal status As Boolean? = Nothing) As DataTable
        ' Company listing with optional IsActive filter and caller-chosen sort.
        Dim sql As String

        sql = "SELECT * FROM qryPicks"
        sql &= " WHERE CompanyId = " & CompanyId.ToString

        If status.HasValue Then
            sql &= " AND IsActive = " & Convert.ToInt32(status.Value).ToString
        End If

        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)

    End Function

#End Region

#Region "Candles"

    'This function inserts a row in tblCandles
    Public Function InsertCandle(ByVal CompanyId As Integer, ByVal name As String, ByVal vendor As Integer, ByVal vendorCode As String, ByVal cost As Single, ByVal description As String, ByVal length As Single, ByVal seasons As String, ByRef id As Integer, ByVal integrationCode As String) As String

        ' Inserts a candle and its season links in one transaction, with the key from GetNextID
        ' returned through ByRef id and set to -1 if anything fails.
        Dim sql As String
        id = GetNextID("tblCandles", "CandleId")
        sql = "INSERT INTO tblCandles (CompanyId, CandleId, Name, VendorId, VendorCode"
        sql &= ", Description, Cost, Length, IntegrationCode) VALUES "
        sql &= "(" & CompanyId.ToString() & "," & id.ToString & ",'" & name.Replace("'", "`") & "'," & vendor.ToString
        If vendorCode = "" Then
            sql &= ",NULL"
        Else
            sql &= ",'" & EscapeSqlText(vendorCode) & "'"
        End If
        If description = "" Then
            sql &= ",NULL"
        Else
            sql &= ",'" & description.Replace("'", "`") & "'"
        End If
        ' Cost, length and integration code in column order; integrationCode must not be Nothing.
        sql &= "," & cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & length.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'" & EscapeSqlText(integrationCode.ToString) & "')"

        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbCommand As New SqlCommand
        Dim dbTransaction As SqlTransaction

        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()

            Dim seasonIds() As String
            If seasons <> "" Then
                seasonIds = seasons.Split(",")
                ' Trailing-comma list: "2,8," links seasons 2 and 8.
                For i As Integer = 0 To seasonIds.Length - 2
                    sql = "INSERT INTO tblCandlesAndSeasons (CandleId, SeasonId) VALUES "
                    sql &= "(" & id.ToString() & "," & CInt(seasonIds(i)).ToString() & ")"
                    dbCommand.CommandText = sql
                    dbCommand.ExecuteNonQuery()
                Next
            End If
            dbTransaction.Commit()
            Return (True)
        Catch ex As Exception
            id = -1
            dbTransaction?.Rollback()
            Return (False)
        Finally
            dbConnection.Close()
            dbTransaction?.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    'This function updates a rows information in tblCandles
    Public Function UpdateCandle(ByVal name As String, ByVal vendor As Integer, ByVal vendorCode As String, ByVal cost As Single, ByVal description As String, ByVal length As Single, ByVal seasons As String, ByRef id As Integer, ByVal integrationCode As String) As Boolean

        ' Updates the candle and replaces its season links in one transaction; True on commit,
        ' False after rollback.
        Dim sql As String

        sql = "UPDATE tblCandles SET"
        sql &= " Name = '" & name.Replace("'", "`") & "',"
        sql &= " VendorId = " & vendor.ToString() & ","
        sql &= " VendorCode = '" & EscapeSqlText(vendorCode.ToString) & "',"
        sql &= " Cost = " & cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " Length = " & length.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= " IntegrationCode = '" & EscapeSqlText(integrationCode.ToString()) & "',"
        sql &= " [DateModified] = GETDATE(),"
        sql &= " Description = "
        If description = "" Then
            sql &= "NULL"
        Else

            sql &= "'" & description.Replace("'", "`") & "'"
        End If
        sql &= " WHERE CandleId = " & id.ToString
        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbCommand As New SqlCommand
        Dim dbTransaction As SqlTransaction

        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection

            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()

            ' Clearing every link first makes the new list a full replacement; an empty seasons
            ' string removes all of them.
            sql = "DELETE FROM tblCandlesAndSeasons WHERE CandleId = " & id.ToString
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()

            Dim seasonIds() As String
            If seasons <> "" Then
                seasonIds = seasons.Split(",")
                For i As Integer = 0 To seasonIds.Length - 2
                    sql = "INSERT INTO tblCandlesAndSeasons (CandleId, SeasonId) VALUES "
                    sql &= "(" & id.ToString() & "," & CInt(seasonIds(i)).ToString() & ")"
                    dbCommand.CommandText = sql
                    dbCommand.ExecuteNonQuery()
                Next
            End If
            dbTransaction.Commit()
            Return (True)
        Catch ex As Exception
            dbTransaction?.Rollback()
            Return (False)
        Finally
            dbConnection.Close()
            dbTransaction?.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    'This functions search in qryCandles for specific criteria
    Public Function GetCandles(ByVal CompanyId As Integer, ByVal name As String, ByVal vendor As Integer, ByVal vendorCode As String, ByVal length As Single, ByVal seasons As String) As DataTable

        ' Search over qryCandles with the same shape as GetPicks: substring filters on name and
        ' vendor code, exact vendor and length unless -1, and seasons resolved to candle ids
        ' first.
        Dim sql As String
        Dim where As String = ""
        Dim seasonsWhere As String = ""
        'Get the Ids by season
        If seasons <> "" Then
            Dim seasonIds() As String
            seasonIds = seasons.Split(",")
            For i As Integer = 0 To seasonIds.Length - 2
                seasonsWhere &= CInt(seasonIds(i)).ToString() & ","
            Next
            ' Strips the trailing comma of the season id list.
            seasonsWhere = Mid(seasonsWhere, 1, Len(seasonsWhere) - 1)

            sql = "SELECT CandleId FROM tblCandlesAndSeasons WHERE SeasonId IN (" & seasonsWhere & ")"
            Dim dt As DataTable = GetDataTable(sql)
            Dim dr As DataRow
            seasonsWhere = ""
            For Each dr In dt.Rows
                ' Collects CandleIds for the IN list.
                seasonsWhere &= dr.Item("CandleId") & ","
            Next
            If seasonsWhere <> "" Then
                seasonsWhere = Mid(seasonsWhere, 1, Len(seasonsWhere) - 1)
            End If
        End If
        'If there is a season and there is not candles for that season no need to search go out the funtion
        'return an empty datatable
        If (seasons <> "" And seasonsWhere <> "") Or seasons = "" Then


            If name <> "" Then
                where &= "AND Name LIKE '%" & EscapeSqlText(name) & "%'"
            End If
            If vendorCode <> "" Then
                where &= "AND VendorCode LIKE '%" & EscapeSqlText(vendorCode) & "%'"
            End If
            If vendor > -1 Then
                where &= "AND VendorId = " & vendor.ToString()
            End If
            If length > -1 Then
                where &= "AND Length = " & length.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If

            If where <> "" Then
                ' Removes the leading "AND " from the first condition.
                where = Mid(where, 5, Len(where))
            End If
        End If
        ' Requested seasons with no linked candles return an empty result with full columns.
        If seasons <> "" And seasonsWhere = "" Then
            sql = "SELECT * FROM qryCandles WHERE 1 = 0"
        ElseIf seasonsWhere <> "" And where <> "" Then
            sql = "SELECT * FROM qryCandles WHERE " & where
            sql &= " AND CandleId IN (" & seasonsWhere & ")"
            sql &= " AND CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        ElseIf seasonsWhere <> "" Then
            sql = "SELECT * FROM qryCandles WHERE "
            sql &= " CandleId IN (" & seasonsWhere & ")"
            sql &= " AND CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        ElseIf where <> "" Then
            sql = "SELECT * FROM qryCandles WHERE " & where
            sql &= " AND CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        Else
            sql = "SELECT * FROM qryCandles"
            sql &= " WHERE CompanyId = " & CompanyId.ToString()
            sql &= " ORDER BY Name"
        End If

        Return GetDataTable(sql)

    End Function
    'This function gets the info for a candle in qryCandles given its id
    Public Function GetCandles(ByVal id As Integer) As DataTable
        ' Key-only lookup; no company condition.
        Dim sql As String = "SELECT * FROM qryCandles WHERE CandleId = " & id.ToString
        Return GetDataTable(sql)
    End Function

    'This function gets the all the records in table qryCandles
    Public Function GetCandles(ByVal CompanyId As Integer, ByVal sortBy As String, ByVal sortMode As String, Optional ByVal status As Boolean? = Nothing) As DataTable
        ' Company listing with optional IsActive filter and caller-chosen sort.
        Dim sql As String

        sql = "SELECT * FROM qryCandles"
        sql &= " WHERE CompanyId = " & CompanyId.ToString

        If status.HasValue Then
            sql &= " AND IsActive = " & Convert.ToInt32(status.Value).ToString
        End If

        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)

    End Function
#End Region

#Region "QuickBuilder"

    'sleeve categories
    Public Sub WriteXMLSleeveCategories(ByVal Path As String)
        ' Exports sleeve categories to Path/Hardgoods/SleeveCategories.xml; the Hardgoods folder
        ' must already exist, since FileStream does not create directories.
        Dim oFs As IO.FileStream
        Dim sSQL As Object
        Dim sFilename As String = Path & "/Hardgoods/SleeveCategories.xml"

        Dim oDS As DataSet

        Dim oCon As New SqlConnection(ConnectionString)
        Dim oDA As SqlDataAdapter

        sSQL = "SELECT CategoryId, Name FROM tblSleeveCategories"
        sSQL &= " ORDER BY Name"

        ' oCon is still closed here, so Fill opens it for the query and closes it again
        ' afterwards.
        oDA = New SqlDataAdapter(sSQL, oCon)
        oDS = New DataSet
        ' The table name given to Fill becomes the element name of each row in the written XML.
        oDA.Fill(oDS, "tblSleeveCategories")

        ' FileMode.Create replaces any existing file.
        oFs = New IO.FileStream(sFilename, IO.FileMode.Create, IO.FileAccess.Write)
        oDS.WriteXml(oFs)
        oFs.Close()

        oDS.Dispose()

    End Sub

    'sleeve shapes
    Public Sub WriteXMLSleeveShapes(ByVal Path As String)
        ' Exports sleeve shapes to Path/Hardgoods/SleeveShapes.xml, sorted by name.
        Dim oFs As IO.FileStream
        Dim sSQL As Object
        Dim sFilename As String = Path & "/Hardgoods/SleeveShapes.xml"

        Dim oDS As DataSet

        Dim oCon As New SqlConnection(ConnectionString)
        Dim oDA As SqlDataAdapter

        sSQL = "SELECT ShapeId, Name FROM tblSleeveShapes"
        sSQL &= " ORDER BY Name"

        oDA = New SqlDataAdapter(sSQL, oCon)
        oDS = New DataSet
        ' The name given here is tblSleeveCategories, so each shape row is written as a
        ' tblSleeveCategories element holding ShapeId and Name.
        oDA.Fill(oDS, "tblSleeveCategories")

        oFs = New IO.FileStream(sFilename, IO.FileMode.Create, IO.FileAccess.Write)
        oDS.WriteXml(oFs)
        oFs.Close()

        oDS.Dispose()

    End Sub

    'Write pattern
    Public Sub WriteXMLSleevePatterns(ByVal Path As String)
        ' Exports sleeve patterns to Path/Hardgoods/SleevePatterns.xml, sorted by name, under
        ' tblSleevePatterns elements.
        Dim oFs As IO.FileStream
        Dim sSQL As Object
        Dim sFilename As String = Path & "/Hardgoods/SleevePatterns.xml"

        Dim oDS As DataSet

        Dim oCon As New SqlConnection(ConnectionString)
        Dim oDA As SqlDataAdapter

        sSQL = "SELECT PatternId, Name FROM tblSleevePatterns"
        sSQL &= " ORDER BY Name"

        oDA = New SqlDataAdapter(sSQL, oCon)
        oDS = New DataSet
        oDA.Fill(oDS, "tblSleevePatterns")

        oFs = New IO.FileStream(sFilename, IO.FileMode.Create, IO.FileAccess.Write)
        oDS.WriteXml(oFs)
        oFs.Close()

        oDS.Dispose()

    End Sub

    'Container
    Public Sub WriteXMLContainerCategories(ByVal Path As String)
        ' Exports container categories to Path/Hardgoods/ContainerCategories.xml, sorted by name.
        Dim oFs As IO.FileStream
        Dim sSQL As Object
        Dim sFilename As String = Path & "/Hardgoods/ContainerCategories.xml"

        Dim oDS As DataSet

        Dim oCon As New SqlConnection(ConnectionString)
        Dim oDA As SqlDataAdapter

        sSQL = "SELECT CategoryId, Name FROM tblContainerCategories"
        sSQL &= " ORDER BY Name"

        oDA = New SqlDataAdapter(sSQL, oCon)
        oDS = New DataSet
        ' The rows are written as tblSleevePatterns elements, the name given to Fill here.
        oDA.Fill(oDS, "tblSleevePatterns")

        oFs = New IO.FileStream(sFilename, IO.FileMode.Create, IO.FileAccess.Write)
        oDS.WriteXml(oFs)
        oFs.Close()

        oDS.Dispose()
    End Sub

    'Container
    Public Sub WriteXMLContainerMaterials(ByVal Path As String)
        ' Exports container materials to Path/Hardgoods/ContainerMaterials.xml; rows are written
        ' under the tblSleevePatterns element name given to Fill.
        Dim oFs As IO.FileStream
        Dim sSQL As Object
        Dim sFilename As String = Path & "/Hardgoods/ContainerMaterials.xml"

        Dim oDS As DataSet

        Dim oCon As New SqlConnection(ConnectionString)
        Dim oDA As SqlDataAdapter

        sSQL = "SELECT MaterialId, Name FROM tblContainerMaterials"
        sSQL &= " ORDER BY Name"

        oDA = New SqlDataAdapter(sSQL, oCon)
        oDS = New DataSet
        oDA.Fill(oDS, "tblSleevePatterns")

        oFs = New IO.FileStream(sFilename, IO.FileMode.Create, IO.FileAccess.Write)
        oDS.WriteXml(oFs)
        oFs.Close()

        oDS.Dispose()
    End Sub

    'Cardboard
    Public Sub WriteXMLCardboardCategories(ByVal Path As String)
        ' Exports cardboard categories to Path/Hardgoods/CardboardCategories.xml under
        ' tblCardboardCategories elements.
        Dim oFs As IO.FileStream
        Dim sSQL As Object
        Dim sFilename As String = Path & "/Hardgoods/CardboardCategories.xml"

        Dim oDS As DataSet

        Dim oCon As New SqlConnection(ConnectionString)
        Dim oDA As SqlDataAdapter

        sSQL = "SELECT CategoryId, Name FROM tblCardboardCategories"
        sSQL &= " ORDER BY Name"

        oDA = New SqlDataAdapter(sSQL, oCon)
        oDS = New DataSet
        oDA.Fill(oDS, "tblCardboardCategories")

        oFs = New IO.FileStream(sFilename, IO.FileMode.Create, IO.FileAccess.Write)
        oDS.WriteXml(oFs)
        oFs.Close()

        oDS.Dispose()
    End Sub

    'Hardgoods Types
    Public Sub WriteXMLHardgoodTypes(ByVal Path As String)
        ' Exports hardgood types with TypeId >= 0, sorted by name, to
        ' Path/Hardgoods/HardgoodTypes.xml.
        Dim oFs As IO.FileStream
        Dim sSQL As Object
        Dim sFilename As String = Path & "/Hardgoods/HardgoodTypes.xml"

        Dim oDS As DataSet

        Dim oCon As New SqlConnection(ConnectionString)
        Dim oDA As SqlDataAdapter

        sSQL = "SELECT TypeId, Name FROM tblHardgoodTypes WHERE TypeId >= 0"
        sSQL &= " ORDER BY Name"

        oDA = New SqlDataAdapter(sSQL, oCon)
        oDS = New DataSet
        oDA.Fill(oDS, "tblHardgoodTypes")

        oFs = New IO.FileStream(sFilename, IO.FileMode.Create, IO.FileAccess.Write)
        oDS.WriteXml(oFs)
        oFs.Close()

        oDS.Dispose()
    End Sub

    'This funtion inserts, deletes, and updates a records in one of the Hardgoods related tables
    Public Function ModifyTable(ByVal tableName As String, ByVal Id As String, ByVal recordValue As String, ByVal action As action, ByRef message As String) As Boolean
        ' Adds, renames or deletes a row in one of seven lookup tables, each with an id column and
        ' Name. Returns True when the statement runs; otherwise False with message set to a fixed
        ' error text.
        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim sql As String
        Dim dbCommand As SqlCommand
        Dim idName As String
        Dim recordId As Integer

        'depending of the action the function loads the sql string
        Select Case tableName
            ' The table name must match one of these exactly; it selects the id column and also
            ' limits which tables the built SQL can name.
            Case "tblHardgoodTypes"
                idName = "TypeId"
            Case "tblSleeveCategories", "tblContainerCategories", "tblCardboardCategories"
                idName = "CategoryId"
            Case "tblSleevePatterns"
                idName = "PatternId"
            Case "tblSleeveShapes"
                idName = "ShapeId"
            Case "tblContainerMaterials"
                idName = "MaterialId"
        End Select

        'Only the hardgoods related tables can be modified
        If idName Is Nothing Then
            ' idName stays Nothing for any other table, so the call stops here before any SQL is
            ' built.
            message = "Error modifying table."
            Return False
        End If

        Select Case action
            Case action.Add
                ' For Add the incoming Id is replaced with GetNextID's value; Id is ByVal, so the
                ' caller does not see the new key.
                Id = GetNextID(tableName, idName).ToString
                sql = "INSERT INTO " & tableName
                sql &= " (" & idName & ", Name) VALUES ("
                sql &= Id & ", '" & EscapeSqlText(recordValue) & "')"
            Case action.Delete
                ' Delete and Update need Id to parse as an Integer: "12" works, while "12a" or ""
                ' returns False with the error message.
                If Not Integer.TryParse(Id, recordId) Then
                    message = "Error modifying table."
                    Return False
                End If
                sql = "DELETE FROM " & tableName
                sql &= " WHERE " & idName & " = " & recordId.ToString
            Case action.Update
                If Not Integer.TryParse(Id, recordId) Then
                    message = "Error modifying table."
                    Return False
                End If
                sql = "UPDATE " & tableName
                ' recordValue has its quotes doubled by EscapeSqlText before it goes into the
                ' literal.
                sql &= " SET Name = '" & EscapeSqlText(recordValue) & "'"
                sql &= " WHERE " & idName & " = " & recordId.ToString
        End Select

        ' Open sits outside the Try, so a connection failure throws to the caller instead of
        ' setting message.
        dbConnection.Open()
        Try
            dbCommand = New SqlCommand(sql, dbConnection)
            dbCommand.CommandType = CommandType.Text
            dbCommand.ExecuteNonQuery()
            ' Assigning to the function name sets the return value; control still passes through
            ' Finally before returning.
            ModifyTable = True
        Catch ex As Exception
            message = "Error modifying table."
            ModifyTable = False
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
            dbCommand.Dispose()
        End Try

    End Function

    'table
    Public Sub WriteXMLTable(ByVal TableName As String, ByVal OrderBy As String, ByVal FileName As String)
        ' Writes a table's rows to FileName as XML through a DataSet; tblHardgoodTypes gets a
        ' fixed column list and the TypeId >= 0 filter, every other table all of its columns.
        ' OrderBy is placed after ORDER BY as given.
        Dim ds As New DataSet
        Dim dt As DataTable
        Dim fs As IO.FileStream
        Dim sql As String
        If TableName = "tblHardgoodTypes" Then
            sql = "SELECT TypeId, Name FROM tblHardgoodTypes WHERE TypeId >= 0" _
            & " ORDER BY " & OrderBy
        Else
            sql = "SELECT * FROM " & TableName _
           & " ORDER BY " & OrderBy
        End If

        dt = GetDataTable(sql)
        fs = New IO.FileStream(FileName, IO.FileMode.Create, IO.FileAccess.Write)
        ' A DataTable can belong to only one DataSet, so the table from GetDataTable must not
        ' already be in one or Add throws.
        ds.Tables.Add(dt)
        ' WriteXml names each row element after the DataTable's TableName.
        ds.WriteXml(fs)
        fs.Close()
        dt.Dispose()
        ds.Dispose()
    End Sub

    'This table obtains the hardgoodTypes.
    Public Function GetHardgoodTypes(Optional ByVal productComponents As Boolean = False) As DataTable
        ' Returns hardgood types sorted by name; productComponents True keeps only rows with
        ' ComponentType = 1, and there is no TypeId >= 0 filter here.
        Dim dt As New DataTable
        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbDataAdapter As SqlDataAdapter
        Dim sql As String

        If productComponents Then
            sql = "SELECT * FROM tblHardgoodTypes WHERE ComponentType = 1 ORDER BY Name"
        Else
            sql = "SELECT * FROM tblHardgoodTypes ORDER BY Name"
        End If

        Dim dbCommand As New SqlCommand(sql, dbConnection)
        ' The connection is opened through the command before the Try, so an Open failure throws
        ' straight out; the adapter then finds it open and leaves it open for Finally to close.
        dbCommand.Connection.Open()

        Try
            dbDataAdapter = New SqlDataAdapter(sql, dbConnection)
            dbDataAdapter.Fill(dt)
        Catch ex As Exception
            ' Any error is passed on to the caller after Finally has closed and disposed the
            ' connection.
            Throw ex
        Finally
            dbConnection.Close()
            dbCommand.Dispose()
            dbDataAdapter.Dispose()
            dbConnection.Dispose()
        End Try

        Return dt
    End Function

    'This function gets the cost from the tables sleeves, picks, containers, candles, cardboards or hardgoods 
    Public Function GetHardgoodCost(ByVal hardgoodType As HardgoodTypes, ByVal hardgoodId As Integer) As Single
        ' Reads Cost for one item from the table matching its type; returns 0 when the type
        ' matches no Case or the row does not exist.
        Dim cost As Single = 0
        Dim dt As New DataTable
        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbDataAdapter As SqlDataAdapter
        Dim sql As String
        Select Case hardgoodType
            Case HardgoodTypes.Sleeve
                sql = "SELECT Cost FROM tblSleeves WHERE SleeveId = " & hardgoodId.ToString
            Case HardgoodTypes.Pick
                sql = "SELECT Cost FROM tblPicks WHERE PickId = " & hardgoodId.ToString
            Case HardgoodTypes.Container
                sql = "SELECT Cost FROM tblContainers WHERE ContainerId = " & hardgoodId.ToString
            Case HardgoodTypes.Candle
                sql = "SELECT Cost FROM tblCandles WHERE CandleId = " & hardgoodId.ToString
            Case HardgoodTypes.Cardboard
                sql = "SELECT Cost FROM tblCardboards WHERE CardboardId = " & hardgoodId.ToString
            Case HardgoodTypes.Other
                sql = "SELECT Cost FROM tblHardgoods WHERE HardgoodId = " & hardgoodId.ToString
        End Select

        ' sql is Nothing when no Case matched; VB compares Nothing as equal to "", so no query
        ' runs and 0 is returned.
        If sql <> "" Then
            Dim dbCommand As New SqlCommand(sql, dbConnection)
            Try
                dbCommand.Connection.Open()
                dbDataAdapter = New SqlDataAdapter(sql, dbConnection)
                dbDataAdapter.Fill(dt)
                If dt.Rows.Count > 0 Then
                    ' Assigning the column to a Single converts it; a NULL Cost comes back as
                    ' DBNull, which fails the conversion and is rethrown to the caller.
                    cost = dt.Rows(0).Item("Cost")
                End If
            Catch ex As Exception
                Throw ex
            Finally
                dbConnection.Close()
                dbCommand.Dispose()
                ' ?. covers the case where Open failed and the adapter was never created.
                dbDataAdapter?.Dispose()
                dbConnection.Dispose()
            End Try
        End If

        Return cost

    End Function

    'This function inserts a row in tblHardgoodlabor
    Public Function InsertHardgoodLabor(ByVal CompanyId As Integer, ByVal hardgoodId As Integer, ByVal cost As Single) As Boolean

        ' Stores the labor rate for a hardgood type in a company as delete-then-insert inside one
        ' transaction, leaving a single row per (CompanyId, TypeId) from this path. The hardgoodId
        ' argument is written into the TypeId column.
        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbCommand As New SqlCommand
        Dim dbTransaction As SqlTransaction
        Dim sql As String

        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            ' Removing the old row first lets the INSERT act as an update without clashing with an
            ' existing row.
            sql = "DELETE FROM tblHardgoodLabor WHERE TypeId = " & hardgoodId.ToString
            sql &= " AND CompanyId = " & CompanyId.ToString
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()
            sql = "INSERT INTO tblHardgoodLabor (CompanyId, TypeId, Labor) VALUES "
            ' Labor is formatted with the invariant culture so 2.5 stays "2.5" in the VALUES list.
            sql &= "(" & CompanyId.ToString() & "," & hardgoodId.ToString & "," & cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()
            dbTransaction.Commit()

            Return (True)
        Catch ex As Exception
            dbTransaction?.Rollback()
            Return (False)
        Finally
            dbConnection.Close()
            dbTransaction?.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    'This function gets the labor for a hardgood type from the table tblHardgoodLabor
    Public Function GetHardgoodLabor(ByVal CompanyId As Integer, ByVal TypeId As Integer) As Single
        ' Returns the labor set for a hardgood type in a company, or 0 when none is stored.
        Dim dt As DataTable
        Dim sql As String

        sql = "SELECT Labor FROM tblHardgoodLabor WHERE TypeId = " & TypeId.ToString
        sql &= " AND CompanyId = " & CompanyId.ToString

        dt = GetDataTable(sql)
        Try
            ' No row makes Rows(0) throw, and a NULL Labor fails the conversion to Single; the
            ' Catch turns both into 0, and Finally disposes the table after the value has been
            ' read.
            Return (dt.Rows(0).Item("Labor"))
        Catch
            Return (0)
        Finally
            dt.Dispose()
        End Try

    End Function

    'Geth the hardgood labor given its type and id
    Public Function GetHardgoodLabor(ByVal HardgoodType As HardgoodTypes, ByVal HardgoodId As Integer) As Single

        ' Reads labor from the views for sleeves, picks and Other hardgoods only; the remaining
        ' types skip the query.
        Dim dt As New DataTable
        Dim sql As String

        Select Case HardgoodType
            Case HardgoodTypes.Sleeve
                sql = "SELECT Labor FROM qrySleeves WHERE SleeveId = " & HardgoodId.ToString
            Case HardgoodTypes.Pick
                sql = "SELECT Labor FROM qryPicks WHERE PickId = " & HardgoodId.ToString
            Case HardgoodTypes.Other
                sql = "SELECT Labor FROM qryHardgoodsAndLabor WHERE HardgoodId = " & HardgoodId.ToString
        End Select

        ' Nothing compares equal to "" here, so unmatched types skip the query; the function then
        ' ends without Return and yields 0, the default Single.
        If sql <> "" Then
            dt = GetDataTable(sql)
            Try
                ' A missing row or a NULL Labor throws and is caught, giving 0.
                Return (dt.Rows(0).Item("Labor"))
            Catch
                Return (0)
            End Try

        End If

    End Function

    'This function gets the different seasons where a product of a given type is available or non available 
    '***By Sleeve
    Public Function GetSeasonsBySleeve(ByVal id As Integer) As DataTable

        ' Lists the season rows linked to one sleeve, ordered by season name; these are the links
        ' InsertSleeve and UpdateSleeve write.
        Dim sql As String

        sql = "SELECT * FROM qrySleevesAndSeasons WHERE SleeveId = " & id.ToString
        sql &= " ORDER BY [Season]"

        Return GetDataTable(sql)

    End Function

    'This function gets the different seasons where a product of a given type is available or non available 
    '***By Container
    Public Function GetSeasonsByContainer(ByVal id As Integer) As DataTable

        Dim sql As String

        ' Season rows linked to one container, the links InsertContainer and UpdateContainer
        ' write, ordered by season.
        sql = "SELECT * FROM qryContainersAndSeasons WHERE ContainerId = " & id.ToString
        sql &= " ORDER BY [Season]"

        Return GetDataTable(sql)

    End Function

    'This function gets the different seasons where a product of a given type is available or non available 
    '***By Pick
    Public Function GetSeasonsByPick(ByVal id As Integer) As DataTable

        Dim sql As String

        ' Season rows linked to one pick, as written by InsertPick and UpdatePick, ordered by
        ' season.
        sql = "SELECT * FROM qryPicksAndSeasons WHERE PickId = " & id.ToString
        sql &= " ORDER BY Season"

        Return GetDataTable(sql)

    End Function


    'This function gets the different seasons where a product of a given type is available or non available 
    '***By Candle
    Public Function GetSeasonsByCandle(ByVal id As Integer) As DataTable

        Dim sql As String

        ' Season rows linked to one candle, as written by InsertCandle and UpdateCandle, ordered
        ' by season.
        sql = "SELECT * FROM qryCandlesAndSeasons WHERE CandleId = " & id.ToString
        sql &= " ORDER BY Season"

        Return GetDataTable(sql)

    End Function

    'This function gets the labor for an arrangement category and units
    Public Function GetArrangementLabor(ByVal CompanyId As Integer, ByVal CategoryId As Integer, ByVal Stems As Integer) As Single
        ' Looks up labor for an arrangement category at an exact stem count within a company; a
        ' count with no stored row gives 0, with no fallback to a nearby count.
        Dim dt As DataTable
        Dim sql As String
        Dim Labor As Single = 0

        sql = "SELECT Labor FROM tblArrangementLabor WHERE CategoryId = " & CategoryId.ToString
        sql &= " AND Stems = " & Stems.ToString
        sql &= " AND CompanyId = " & CompanyId.ToString

        dt = GetDataTable(sql)
        If dt.Rows.Count > 0 Then
            Labor = dt.Rows(0).Item("Labor")
        End If
        dt.Dispose()

        Return Labor
    End Function

    'This function gets inserts a record in table tblArrangementLabor
    Public Function InsertArrangementLabor(ByVal CompanyId As Integer, ByVal CategoryId As Integer, ByVal Stems As Integer, ByVal Labor As Single) As Boolean

        ' Upsert by delete-then-insert keyed on (CompanyId, CategoryId, Stems); both statements
        ' share one transaction, so a failed insert restores the old value.
        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbCommand As New SqlCommand
        Dim dbTransaction As SqlTransaction
        Dim sql As String

        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            sql = "DELETE FROM tblArrangementLabor WHERE CategoryId = " & CategoryId.ToString
            sql &= " AND Stems = " & Stems.ToString
            sql &= " AND CompanyId = " & CompanyId.ToString

            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()
            sql = "INSERT INTO tblArrangementLabor (CompanyId, CategoryId, Stems, Labor) VALUES "
            ' Labor is formatted with the invariant culture for the VALUES list.
            sql &= "(" & CompanyId.ToString() & "," & CategoryId.ToString & "," & Stems.ToString & "," & Labor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()
            dbTransaction.Commit()

            Return (True)
        Catch ex As Exception
            dbTransaction?.Rollback()
            Return (False)
        Finally
            dbConnection.Close()
            dbTransaction?.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    'Thid function gets the container category given the containerId
    Public Function GetContainerCategory(ByVal ContainerId As Integer) As Integer

        ' -1 is returned when the container does not exist; otherwise its CategoryId.
        Dim Category As Integer = -1
        Dim dt As New DataTable
        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbDataAdapter As SqlDataAdapter
        Dim sql As String = "SELECT CategoryId FROM tblContainers WHERE ContainerId = " & ContainerId.ToString
        Dim dbCommand As New SqlCommand(sql, dbConnection)

        ' Open runs before the Try, so a connection failure throws without reaching Finally.
        dbCommand.Connection.Open()
        Try
            dbDataAdapter = New SqlDataAdapter(sql, dbConnection)
            dbDataAdapter.Fill(dt)
            If dt.Rows.Count > 0 Then
                Category = dt.Rows(0).Item("CategoryId")
            End If


        Catch ex As Exception
            Throw ex
        Finally
            dbConnection.Close()
            dbCommand.Dispose()
            dbDataAdapter.Dispose()
            dbConnection.Dispose()
        End Try

        Return Category

    End Function

    'This function gets the hardgood type
    Public Shared Function GetHardgoodType(ByVal Type As String) As HardgoodTypes

        ' Converts a type name to the enum after trimming, so " Pick " gives Pick; any
        ' unrecognised text, including "", falls through to Other, so the result cannot signal an
        ' unknown name. Shared, so it needs no instance.
        Dim strType As String

        ' Type must not be Nothing, since Trim is called on it.
        strType = Type.Trim()
        Select Case strType
            Case "Sleeve"
                Return HardgoodTypes.Sleeve
            Case "Container"
                Return HardgoodTypes.Container
            Case "Pick"
                Return HardgoodTypes.Pick
            Case "Candle"
                Return HardgoodTypes.Candle
            Case "Cardboard"
                Return HardgoodTypes.Cardboard
            Case "Other"
                Return HardgoodTypes.Other
            Case Else
                Return HardgoodTypes.Other
        End Select

    End Function

    Public Function GetHardgoodDescription(ByVal Type As HardgoodTypes, ByVal HardgoodId As Integer) As String

        ' Returns the trimmed Name of one item from the table of its type; a missing row makes
        ' Rows(0) throw, which is caught and gives "".
        Dim dt As DataTable
        Dim sql As String
        Dim Description As String

        Select Case Type
            Case HardgoodTypes.Sleeve
                sql = "SELECT Name FROM tblSleeves WHERE SleeveId=" & HardgoodId.ToString
            Case HardgoodTypes.Container
                sql = "SELECT Name FROM tblContainers WHERE ContainerId=" & HardgoodId.ToString
            Case HardgoodTypes.Pick
                sql = "SELECT Name FROM tblPicks WHERE PickId=" & HardgoodId.ToString
            Case HardgoodTypes.Candle
                sql = "SELECT Name FROM tblCandles WHERE CandleId=" & HardgoodId.ToString
            Case HardgoodTypes.Cardboard
                sql = "SELECT Name FROM tblCardboards WHERE CardboardId=" & HardgoodId.ToString
            Case HardgoodTypes.Other
                sql = "SELECT Name FROM tblHardgoods WHERE HardgoodId=" & HardgoodId.ToString

        End Select
        dt = GetDataTable(sql)
        Try
            ' A NULL Name is DBNull, whose ToString gives "", so that case also returns an empty
            ' description.
            Description = dt.Rows(0).Item("Name").ToString().Trim()
        Catch
            Description = ""
        End Try
        Return Description

    End Function

    ''' <summary>
    ''' Returns a copy of dt with a Button column holding one HTML input per row; the caller's table
    ''' is not changed. The onclick calls strOnClickFunction with that row's values from the columns
    ''' in FunctionArguments, using only columns whose type is not String.
    ''' </summary>
    Public Shared Function InsertHTMLButton(ByVal dt As DataTable _
                                          , ByVal Visible As Boolean _
                                          , ByVal strClass As String _
                                          , ByVal strValue As String _
                                          , ByVal strStyle As String _
                                          , Optional ByVal strOnClickFunction As String = Nothing _
                                          , Optional ByVal FunctionArguments() As String = Nothing) As DataTable
        'This function adds an html button in a new column named "Button" of a copy of the datatable passed as a parameter
        Dim dr As DataRow                   'This variable will be used to access the DataTabl rows in a loop
        Dim strButton As String             'This variable will store the html of the button that will be inserted in the column "Button" of the datatable
        Dim strDisplay As String            'This variable will store the value of the style display in order to show or hide the buton
        Dim strArgument As String           'This variable will hold the comma separated list of arguments that are going to be passed to the click event of the buton

        ' Visible maps to display:block or display:none; hidden buttons are still present in the
        ' markup.
        If Visible Then
            strDisplay = "block"
        Else
            strDisplay = "none"
        End If

        ' Copy duplicates schema and rows, so adding the column below leaves the caller's table
        ' unchanged.
        Dim dtButtons As DataTable = dt.Copy()

        dtButtons.Columns.Add("Button", System.Type.GetType("System.String"))

        For Each dr In dtButtons.Rows
            ' With neither a function nor arguments the onclick is empty; with only a function
            ' name it becomes, for example, "edit();".
            If strOnClickFunction Is Nothing And FunctionArguments Is Nothing Then
                strArgument = ""
            Else
                strArgument = strOnClickFunction & "("
                If FunctionArguments Is Nothing Then
                    strArgument &= ");"
                Else
                    For Each Colname As String In FunctionArguments
                        ' String columns are skipped, so FunctionArguments {"SleeveId","Name"}
                        ' with integer SleeveId 7 gives "edit(7);". A name not in the table makes
                        ' Columns(Colname) Nothing and throws.
                        If dtButtons.Columns(Colname).DataType.ToString() <> "System.String" Then
                            strArgument &= dr(Colname) & ","
                        End If
                    Next
                    ' Drops the comma after the last argument; if every column was skipped the
                    ' last character is "(" and nothing is removed, giving "edit();".
                    If strArgument.Substring(strArgument.Length - 1, 1) = "," Then
                        strArgument = strArgument.Substring(0, strArgument.Length - 1)
                    End If
                    strArgument &= ");"
                End If
            End If

            ' Single quotes delimit each attribute, and class, value, style and onclick are
            ' inserted exactly as built.
            strButton = "<input type='button' class='" & strClass & "' value='" & strValue & "' style='display:" & strDisplay & ";" & strStyle & "' onclick='" & strArgument & "' >"
            dr.Item("Button") = strButton
        Next
        Return dtButtons
    End Function


    'This subrutine generates one xml file for each table
    Public Sub WriteXMLHardgoodsTable(ByVal CompanyId As Integer, ByVal Path As String)
        ' Writes one XML file listing the id and name of a company's sleeves, picks, other
        ' hardgoods, containers and candles, grouped under one element per type; cardboards are
        ' not included.
        Dim dt As DataTable
        Dim xml As String
        Dim sw As StreamWriter
        Dim filePath As String
        Dim dr As DataRow

        ' The document is built by string concatenation, so the character replacements applied to
        ' names are all that keeps the attributes well formed.
        xml = "<?xml version='1.0'?>" & vbCrLf
        xml &= "<hardgoods>" & vbCrLf
        'Sleeves
        dt = GetSleeves(CompanyId, "SleeveId", "ASC")
        xml &= "<sleeves>" & vbCrLf
        For Each dr In dt.Rows
            ' Names are trimmed, single and double quotes become an acute accent, and & becomes
            ' &amp;: "Red & Gold's" is written as Red &amp; Gold´s. A NULL Name makes CStr throw.
            xml &= "<sleeve id='" & dr.Item("SleeveId") & "' name='" & CStr(dr.Item("Name")).Trim().Replace("'", "´").Replace("""", "´").Replace("&", "&amp;") & "'/>" & vbCrLf
        Next
        xml &= "</sleeves>" & vbCrLf

        'Picks
        dt = GetPicks(CompanyId, "PickId", "ASC")
        xml &= "<picks>" & vbCrLf
        For Each dr In dt.Rows
            xml &= "<pick id='" & dr.Item("PickId") & "' name='" & CStr(dr.Item("Name")).Trim().Replace("'", "´").Replace("""", "´").Replace("&", "&amp;") & "'/>" & vbCrLf
        Next
        xml &= "</picks>" & vbCrLf

        'Hardgood
        dt = GetHardgoods(CompanyId, "HardgoodId", "ASC", True)
        xml &= "<others>" & vbCrLf
        For Each dr In dt.Rows
            xml &= "<other id='" & dr.Item("HardgoodId") & "' name='" & CStr(dr.Item("Name")).Trim().Replace("'", "´").Replace("""", "´").Replace("&", "&amp;") & "'/>" & vbCrLf
        Next
        xml &= "</others>" & vbCrLf

        'Container
        dt = GetContainers(CompanyId, "ContainerId", "ASC")
        xml &= "<containers>" & vbCrLf
        For Each dr In dt.Rows
            xml &= "<container id='" & dr.Item("ContainerId") & "' name='" & CStr(dr.Item("Name")).Trim().Replace("'", "´").Replace("""", "´").Replace("&", "&amp;") & "'/>" & vbCrLf
        Next
        xml &= "</containers>" & vbCrLf

        'Candles
        dt = GetCandles(CompanyId, "CandleId", "ASC")
        xml &= "<candles>" & vbCrLf
        For Each dr In dt.Rows
            xml &= "<candle id='" & dr.Item("CandleId") & "' name='" & CStr(dr.Item("Name")).Trim().Replace("'", "´").Replace("""", "´").Replace("&", "&amp;") & "'/>" & vbCrLf
        Next
        xml &= "</candles>" & vbCrLf

        xml &= "</hardgoods>"

        ' The file goes under Path\Hardgoods, which must already exist.
        filePath = Path & "\Hardgoods\HardgoodsTable.xml"
        ' The False argument makes StreamWriter overwrite the file instead of appending.
        sw = New StreamWriter(filePath, False)
        sw.Write(xml)
        sw.Flush()
        sw.Close()

    End Sub

    'This function get the hardgood vendor code  given its type and id
    Public Function GetHardgoodVendorCode(ByVal hardgoodType As HardgoodTypes, ByVal hardgoodId As Integer) As Object
        ' Returns the vendor code as Object so DBNull.Value can mean none; that is the result for
        ' sleeves, for a missing row and for a NULL column.
        Dim HardgoodVendorCode As Object = DBNull.Value
        Dim dt As New DataTable
        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbDataAdapter As SqlDataAdapter
        Dim sql As String
        Select Case hardgoodType
            Case HardgoodTypes.Sleeve
                'nothing for sleeves...VendorCode is a seleted existing row
            Case HardgoodTypes.Pick
                sql = "SELECT VendorCode FROM tblPicks WHERE PickId = " & hardgoodId.ToString
            Case HardgoodTypes.Container
                sql = "SELECT VendorCode FROM tblContainers WHERE ContainerId = " & hardgoodId.ToString
            Case HardgoodTypes.Candle
                sql = "SELECT VendorCode FROM tblCandles WHERE CandleId = " & hardgoodId.ToString
            Case HardgoodTypes.Cardboard
                sql = "SELECT VendorCode FROM tblCardboards WHERE CardboardId = " & hardgoodId.ToString
            Case HardgoodTypes.Other
                sql = "SELECT VendorCode FROM tblHardgoods WHERE HardgoodId = " & hardgoodId.ToString
        End Select

        If sql <> "" Then
            Dim dbCommand As New SqlCommand(sql, dbConnection)
            ' Open runs before the Try, so a connection failure throws without reaching Finally.
            dbCommand.Connection.Open()
            Try

                dbDataAdapter = New SqlDataAdapter(sql, dbConnection)
                dbDataAdapter.Fill(dt)
                If dt.Rows.Count > 0 Then
                    HardgoodVendorCode = dt.Rows(0).Item("VendorCode")
                End If

            Catch ex As Exception
                Throw ex
            Finally
                dbConnection.Close()
                dbCommand.Dispose()
                dbDataAdapter.Dispose()
                dbConnection.Dispose()
            End Try
        End If

        Return HardgoodVendorCode

    End Function

    ''' <summary>
    ''' Builds the same Button column as InsertHTMLButton with identical argument rules; the bodies
    ''' are copies, so a change to one has to be repeated in the other to keep them matching.
    ''' </summary>
    Public Shared Function InsertHTMLEditButton(ByVal dt As DataTable _
                                         , ByVal Visible As Boolean _
                                         , ByVal strClass As String _
                                         , ByVal strValue As String _
                                         , ByVal strStyle As String _
                                         , Optional ByVal strOnClickFunction As String = Nothing _
                                         , Optional ByVal FunctionArguments() As String = Nothing) As DataTable
        'This function adds an html button in a new column named "Button" of a copy of the datatable passed as a parameter
        Dim dr As DataRow                   'This variable will be used to access the DataTabl rows in a loop
        Dim strButton As String             'This variable will store the html of the button that will be inserted in the column "Button" of the datatable
        Dim strDisplay As String            'This variable will store the value of the style display in order to show or hide the buton
        Dim strArgument As String           'This variable will hold the comma separated list of arguments that are going to be passed to the click event of the buton

        If Visible Then
            strDisplay = "block"
        Else
            strDisplay = "none"
        End If

        Dim dtButtons As DataTable = dt.Copy()

        dtButtons.Columns.Add("Button", System.Type.GetType("System.String"))

        For Each dr In dtButtons.Rows
            If strOnClickFunction Is Nothing And FunctionArguments Is Nothing Then
                strArgument = ""
            Else
                strArgument = strOnClickFunction & "("
                If FunctionArguments Is Nothing Then
                    strArgument &= ");"
                Else
                    For Each Colname As String In FunctionArguments
                        If dtButtons.Columns(Colname).DataType.ToString() <> "System.String" Then
                            strArgument &= dr(Colname) & ","
                        End If
                    Next
                    If strArgument.Substring(strArgument.Length - 1, 1) = "," Then
                        strArgument = strArgument.Substring(0, strArgument.Length - 1)
                    End If
                    strArgument &= ");"
                End If
            End If

            strButton = "<input type='button' class='" & strClass & "' value='" & strValue & "' style='display:" & strDisplay & ";" & strStyle & "' onclick='" & strArgument & "' >"
            dr.Item("Button") = strButton
        Next
        Return dtButtons
    End Function

    'This function validates before deleting a hardgood, if the condition are correct then the hardgood is deleted
    Public Function DeleteHardgood(ByVal HardgoodId As Integer, ByVal HardgoodType As HardgoodTypes) As Boolean
        ' Deletes an item only if no recipe, order line, box default or company default refers to
        ' it; any reference returns False without deleting. True means the DELETE removed at least
        ' one row.
        Dim dbConnection As SqlConnection
        Dim dbCommand As SqlCommand
        Dim dt As DataTable
        Dim sql As String
        Dim tableName As String = ""
        Dim field As String = ""

        Dim hardgoodDeleted As Boolean = False
        'Verify if the hardgood is used in a recipe
        '------------------------------------------
        sql = " SELECT HardgoodRecipeId FROM tblHardgoodRecipes WHERE "
        sql &= " HardgoodId = " & HardgoodId.ToString
        ' Referencing tables store the type as the enum member name, such as 'Sleeve' or 'Other',
        ' so these checks depend on the enum names matching what those tables hold.
        sql &= " AND Type = " & DataManagerGeneral.FormatSQLString(HardgoodType.ToString)

        dt = GetDataTable(sql)
        ' The first check that finds a reference ends the method; later checks are not run.
        If dt.Rows.Count > 0 Then
            Return (False)
        End If

        'Verify if the hardgood is used in an order
        '------------------------------------------
        sql = " SELECT POLineId FROM tblHardgoodOrderLines WHERE "
        sql &= " HardgoodId = " & HardgoodId.ToString
        sql &= " AND Type = " & DataManagerGeneral.FormatSQLString(HardgoodType.ToString)

        dt = GetDataTable(sql)
        If dt.Rows.Count > 0 Then
            Return (False)
        End If

        'Verify if the hardgood is used as a default hardgood in a project
        '------------------------------------------
        sql = " SELECT * FROM tblBoxesAndHardgoods WHERE "
        sql &= " HardgoodId = " & HardgoodId.ToString
        sql &= " AND Type = " & DataManagerGeneral.FormatSQLString(HardgoodType.ToString)

        dt = GetDataTable(sql)
        If dt.Rows.Count > 0 Then
            Return (False)
        End If

        'Verify if the hardgood is used in the default hardgood by company
        '------------------------------------------
        sql = " SELECT * FROM tblDefaultHardgoods WHERE "
        sql &= " HardgoodId = " & HardgoodId.ToString
        sql &= " AND Type = " & DataManagerGeneral.FormatSQLString(HardgoodType.ToString)

        dt = GetDataTable(sql)
        If dt.Rows.Count > 0 Then
            Return (False)
        End If

        'Verify if the hardgood is used in the QuickBuilded component
        '------------------------------------------
        sql = " SELECT * FROM  tblBoxesAndHardgoods WHERE "
        sql &= " HardgoodId = " & HardgoodId.ToString
        sql &= " AND Type = " & DataManagerGeneral.FormatSQLString(HardgoodType.ToString)

        dt = GetDataTable(sql)
        If dt.Rows.Count > 0 Then
            Return (False)
        End If

        'Delete
        If HardgoodType = HardgoodTypes.Other Then
            ' Other items live in tblHardgoods rather than a table named after the member.
            tableName = "tblHardgoods"
            field = "HardgoodId"
        Else
            ' Table and key names come from the member name: Candle gives tblCandles and CandleId,
            ' Cardboard gives tblCardboards and CardboardId.
            tableName = "tbl" & HardgoodType.ToString & "s"
            field = HardgoodType.ToString & "Id"
        End If

        dbConnection = New SqlConnection(ConnectionString)
        dbCommand = New SqlCommand
        ' There is no Catch, so a failed DELETE propagates to the caller after Finally closes the
        ' connection.
        Try
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            sql = "DELETE FROM " & tableName & " WHERE " & field & "=" & HardgoodId.ToString
            dbCommand.CommandText = sql
            ' ExecuteNonQuery returns the affected row count; 0 means no row had that id and False
            ' is returned.
            If dbCommand.ExecuteNonQuery > 0 Then
                hardgoodDeleted = True
            End If
        Finally
            dbConnection.Close()

            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

        Return hardgoodDeleted
    End Function

    'This methos gets the sleeveCategory table
    Public Function GetSleeveCategories() As DataTable
        ' Sleeve categories ordered by name, the same query WriteXMLSleeveCategories exports.
        Dim sql As Object = "SELECT CategoryId, Name FROM tblSleeveCategories"
        sql &= " ORDER BY Name"
        Return GetDataTable(sql)
    End Function

    Public Function GetSleeveShapes() As DataTable
        ' Sleeve shapes ordered by name, matching WriteXMLSleeveShapes.
        Dim sql As Object = "SELECT ShapeId, Name FROM tblSleeveShapes"
        sql &= " ORDER BY Name"
        Return GetDataTable(sql)

    End Function

    'Get the table sleeve patterns
    Public Function GetSleevePatterns() As DataTable
        ' Sleeve patterns ordered by name, matching WriteXMLSleevePatterns.
        Dim sql As Object = "SELECT PatternId, Name FROM tblSleevePatterns"
        sql &= " ORDER BY Name"
        Return GetDataTable(sql)

    End Function

    'Gets the seasons table
    Public Function GetSeasons() As DataTable
        ' Seasons in the order the database returns them, with no ORDER BY; their SeasonId values
        ' are what the seasons lists passed to the insert and search methods hold.
        Dim sql As String = "SELECT SeasonId, Name FROM tblSeasons"
        Return GetDataTable(sql)

    End Function

    'This function gets the table of containerMaterials
    Public Function GetContainerMaterials() As DataTable
        ' Container materials ordered by name, matching WriteXMLContainerMaterials.
        Dim sql As Object = "SELECT MaterialId, Name FROM tblContainerMaterials"
        sql &= " ORDER BY Name"

        Return GetDataTable(sql)

    End Function

    'This function gets the table of cardboardCategories
    Public Function GetCardboardCategories() As DataTable
        ' Cardboard categories ordered by name, matching WriteXMLCardboardCategories.
        Dim sql As Object = "SELECT CategoryId, Name FROM tblCardboardCategories"
        sql &= " ORDER BY Name"

        Return GetDataTable(sql)

    End Function

    'This function gets the rows of one of the hardgoods related tables
    Public Function GetHardgoodsTable(ByVal TableName As String, ByVal OrderBy As String) As DataTable
        ' Reads one lookup table; tblHardgoodTypes gets IsBuiltIn and the TypeId >= 0 filter,
        ' every other table all columns. TableName and OrderBy go into the SQL as given.
        Dim sql As String
        If TableName = "tblHardgoodTypes" Then
            sql = "SELECT TypeId, Name, IsBuiltIn FROM tblHardgoodTypes WHERE TypeId >= 0" _
            & " ORDER BY " & OrderBy
        Else
            sql = "SELECT * FROM " & TableName _
           & " ORDER BY " & OrderBy
        End If
        Return GetDataTable(sql)
    End Function

    'This function obtains the avilable hardgoods tables
    Public Function GetHardgoodsTables() As DataTable
        ' Returns every row of tblHardgoodTables, with no filter or ordering.
        Dim sql As String = " SELECT * FROM tblHardgoodTables "

        Return GetDataTable(sql)
    End Function

    'Get the integration code for ea hardgood based on its Type and Id 
    Public Function GetHardgoodIntegrationCode(ByVal HardgoodType As HardgoodTypes, ByVal HardgoodId As Integer) As Object
        ' Same shape as GetHardgoodVendorCode but covers sleeves too; DBNull.Value is returned
        ' when the type matches no Case or no row exists.
        Dim HardgoodIntegrationCode As Object = DBNull.Value
        Dim dt As New DataTable
        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbDataAdapter As SqlDataAdapter
        Dim sql As String

        Select Case HardgoodType
            Case HardgoodTypes.Sleeve
                sql = "SELECT IntegrationCode FROM tblSleeves WHERE SleeveId = " & HardgoodId.ToString
            Case HardgoodTypes.Pick
                sql = "SELECT IntegrationCode FROM tblPicks WHERE PickId = " & HardgoodId.ToString
            Case HardgoodTypes.Container
                sql = "SELECT IntegrationCode FROM tblContainers WHERE ContainerId = " & HardgoodId.ToString
            Case HardgoodTypes.Candle
                sql = "SELECT IntegrationCode FROM tblCandles WHERE CandleId = " & HardgoodId.ToString
            Case HardgoodTypes.Cardboard
                sql = "SELECT IntegrationCode FROM tblCardboards WHERE CardboardId = " & HardgoodId.ToString
            Case HardgoodTypes.Other
                sql = "SELECT IntegrationCode FROM tblHardgoods WHERE HardgoodId = " & HardgoodId.ToString
        End Select

        If sql <> "" Then
            Dim dbCommand As New SqlCommand(sql, dbConnection)
            Try
                dbCommand.Connection.Open()
                dbDataAdapter = New SqlDataAdapter(sql, dbConnection)
                dbDataAdapter.Fill(dt)
                ' The connection is closed right after filling and again in Finally; a second
                ' Close on a SqlConnection does nothing.
                dbConnection.Close()
                If dt.Rows.Count > 0 Then
                    HardgoodIntegrationCode = dt.Rows(0).Item("IntegrationCode")
                End If
            Finally
                dbCommand.Dispose()
                dbDataAdapter?.Dispose()
                dbConnection.Close()
                dbConnection.Dispose()
            End Try
        End If

        Return HardgoodIntegrationCode

    End Function

    'Thie function returns the sleeves table according to the searchText passed as paramater
    Public Function GetSleevesBySearchText(searchText As String, sortBy As String, sortMode As String, Optional ByVal status As Boolean? = Nothing) As DataTable
        Dim sql As String

        ' Matches searchText as a substring of any listed column; SleeveId is numeric and LIKE
        ' compares it as text, so "12" also finds ids 112 or 120.
        sql = "SELECT * FROM qrySleeves WHERE "
        sql &= "("
        sql &= "SleeveId LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Code LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Vendor LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Name LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Category LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Shape LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "VendorCode LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "IntegrationCode LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Pattern LIKE '%" & EscapeSqlText(searchText) & "%'"
        ' Without these parentheses AND would bind tighter than OR, and the IsActive filter would
        ' apply only to the last LIKE.
        sql &= ")"

        If status.HasValue Then
            sql &= " AND IsActive = " & Convert.ToInt32(status.Value).ToString
        End If

        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)
    End Function

    'Thie function returns the containers table according to the searchText passed as paramater
    Public Function GetContainersBySearchText(searchText As String, sortBy As String, sortMode As String, Optional ByVal status As Boolean? = Nothing) As DataTable
        Dim sql As String

        ' Same OR-group search over qryContainers, adding Material to the matched columns.
        sql = "SELECT * FROM qryContainers WHERE "
        sql &= "("
        sql &= "ContainerId LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Code LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Vendor LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Name LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Category LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Material LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "VendorCode LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "IntegrationCode LIKE '%" & EscapeSqlText(searchText) & "%'"
        sql &= ")"

        If status.HasValue Then
            sql &= " AND IsActive = " & Convert.ToInt32(status.Value).ToString
        End If

        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)
    End Function

    'Thie function returns the picks table according to the searchText passed as paramater
    Public Function GetPicksBySearchText(searchText As String, sortBy As String, sortMode As String, Optional ByVal status As Boolean? = Nothing) As DataTable
        Dim sql As String

        ' Same OR-group search over qryPicks.
        sql = "SELECT * FROM qryPicks WHERE "
        sql &= "("
        sql &= "PickId LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Code LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Vendor LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Name LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "VendorCode LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "IntegrationCode LIKE '%" & EscapeSqlText(searchText) & "%'"
        sql &= ")"

        If status.HasValue Then
            sql &= " AND IsActive = " & Convert.ToInt32(status.Value).ToString
        End If

        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)
    End Function

    'Thie function returns the candles table according to the searchText passed as paramater
    Public Function GetCandlesBySearchText(searchText As String, sortBy As String, sortMode As String, Optional ByVal status As Boolean? = Nothing) As DataTable
        Dim sql As String

        ' Same OR-group search over qryCandles, including Description.
        sql = "SELECT * FROM qryCandles WHERE "
        sql &= "("
        sql &= "CandleId LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Code LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Vendor LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Name LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "VendorCode LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Description LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "IntegrationCode LIKE '%" & EscapeSqlText(searchText) & "%'"
        sql &= ")"

        If status.HasValue Then
            sql &= " AND IsActive = " & Convert.ToInt32(status.Value).ToString
        End If

        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)
    End Function

    'Thie function returns the cardboards table according to the searchText passed as paramater
    Public Function GetCardboardsBySearchText(searchText As String, sortBy As String, sortMode As String, Optional ByVal status As Boolean? = Nothing) As DataTable
        Dim sql As String

        ' Same OR-group search over qryCardboards, including Description and Category.
        sql = "SELECT * FROM qryCardboards WHERE "
        sql &= "("
        sql &= "CardboardId LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Code LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Vendor LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Name LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "VendorCode LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Description LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Category LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "IntegrationCode LIKE '%" & EscapeSqlText(searchText) & "%'"
        sql &= ")"

        If status.HasValue Then
            sql &= " AND IsActive = " & Convert.ToInt32(status.Value).ToString
        End If

        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)
    End Function

    Public Function GetHardgoodsBySearchText(hardgoodTypeId As Integer, searchText As String, sortBy As String, sortMode As String, Optional ByVal status As Boolean? = Nothing) As DataTable
        Dim sql As String

        ' Same OR-group search over qryHardgoods, restricted to one TypeId outside the parentheses
        ' so it applies to every match.
        sql = " SELECT * FROM qryHardgoods WHERE "
        sql &= "("
        sql &= "HardgoodId LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Code LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Vendor LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Name LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "VendorCode LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Description LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "IntegrationCode LIKE '%" & EscapeSqlText(searchText) & "%' "
        sql &= ")"
        ' A closing parenthesis directly followed by AND is still valid SQL.
        sql &= "AND TypeId = " & hardgoodTypeId.ToString()

        If status.HasValue Then
            sql &= " AND IsActive = " & Convert.ToInt32(status.Value).ToString
        End If

        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)
    End Function

    Public Function GetHardgoods(hardgoodTypeId As Integer, sortBy As String, sortMode As String, Optional ByVal status As Boolean? = Nothing) As DataTable
        Dim sql As String

        ' Lists hardgoods of one TypeId with no company condition, optionally filtered by
        ' IsActive.
        sql = "SELECT * FROM qryHardgoods WHERE TypeId = " & hardgoodTypeId.ToString

        If status.HasValue Then
            sql &= " AND IsActive = " & Convert.ToInt32(status.Value).ToString
        End If

        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)
    End Function

    Public Function GetAllHardgoodsBySearchText(searchText As String, sortBy As String, sortMode As String, Optional ByVal status As Boolean? = Nothing) As DataTable
        Dim sql As String

        ' Same OR-group search over qryHardgoods without a type restriction.
        sql = " SELECT * FROM qryHardgoods WHERE "
        sql &= "("
        sql &= "HardgoodId LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Code LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Vendor LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Name LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "VendorCode LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "Description LIKE '%" & EscapeSqlText(searchText) & "%' OR "
        sql &= "IntegrationCode LIKE '%" & EscapeSqlText(searchText) & "%' "
        sql &= ")"

        If status.HasValue Then
            sql &= " AND IsActive = " & Convert.ToInt32(status.Value).ToString
        End If

        sql &= " ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)

        Return GetDataTable(sql)
    End Function


    ' Get hardgoods in inventory
    Public Function GetHardgoodsInPhysicalInventory(CompanyId As Integer, HardgoodId As Integer, HardgoodType As String) As Integer

        ' Sums InPhysicalInventory for one item of one type in a company and returns 0 when the
        ' query fails or finds nothing.
        Dim sql As String

        Dim dbConnection As New SqlConnection(ConnectionString)
        Dim dbCommand As New SqlCommand


        Dim hardgoodQuantity As Integer = 0

        ' Open runs outside the Try, so a connection failure throws instead of returning 0.
        dbConnection.Open()

        dbCommand.Connection = dbConnection
        dbCommand.CommandType = CommandType.Text

        Try

            sql = " SELECT SUM(InPhysicalInventory) FROM qryHardgoodsInventory WHERE CompanyId = " & CompanyId.ToString & " AND HardgoodId = " & HardgoodId.ToString & " AND Type = '" & EscapeSqlText(HardgoodType) & "'"

            dbCommand.CommandText = sql

            ' SUM over no rows gives NULL, ExecuteScalar returns DBNull, and assigning it to an
            ' Integer throws; the Catch turns that into 0.
            hardgoodQuantity = dbCommand.ExecuteScalar()

            Return hardgoodQuantity

        Catch ex As Exception
            Return 0
        Finally
            dbConnection.Close()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    Public Function GetBoxSizesCodes(CompanyId As Integer, sortBy As String, sortMode As String) As DataTable
        Dim sql As String
        ' Every box size, sorted by the bracketed column and ASC or DESC direction.
        sql = " SELECT * FROM TblBoxSizes ORDER BY [" & EscapeSqlName(sortBy) & "] " & SqlSortMode(sortMode)
        Return GetDataTable(sql)
    End Function


    Public Function GetHardgoodIntegrationCode(RecipeId As Integer, HardgoodType As HardgoodTypes) As String

        Dim sql As String

        ' Returns a container's integration code for a recipe: containers are joined to hardgood
        ' recipe rows of the given type name and then to the recipe, with TOP 1 choosing one row
        ' if several match. Only tblContainers is read, whatever type is passed.
        sql = "SELECT TOP 1 tblContainers.IntegrationCode FROM tblContainers"
        sql &= " INNER JOIN tblHardgoodRecipes ON tblHardgoodRecipes.HardgoodId = tblContainers.ContainerId AND tblHardgoodRecipes.Type = '" & HardgoodType.ToString.Trim & "'"
        sql &= " LEFT OUTER JOIN tblRecipes ON tblRecipes.HardgoodRecipeId = tblHardgoodRecipes.HardgoodRecipeId"
        ' Filtering on tblRecipes.RecipeId drops rows where the outer join found no recipe, since
        ' their RecipeId is NULL.
        sql &= " WHERE tblRecipes.RecipeId = " & RecipeId.ToString().Trim()

        Dim scalar As Object
        Dim result As String

        Try
            ' A DBNull result makes CStr throw; that and any other failure end in the Catch as
            ' String.Empty.
            scalar = CStr(GetScalar(sql))

            If IsNothing(scalar) Then
                result = String.Empty
            Else
                result = scalar.ToString()
            End If
        Catch ex As Exception
            result = String.Empty
        End Try

        Return result

    End Function

    Public Function GetHardgoodPurchaseCost(hardgoodType As String, hardgoodId As Integer) As DataTable

        ' Calls the stored procedure with type and id and returns whatever rows it produces; Fill
        ' opens and closes the connection itself, and errors reach the caller.
        Dim dt As DataTable = New DataTable()

        Using dbConnection = New SqlConnection(ConnectionString)
            Using dbCommand = New SqlCommand
                dbCommand.Connection = dbConnection
                dbCommand.CommandText = "dbo.GetHardgoodPurchaseCost"
                dbCommand.CommandType = CommandType.StoredProcedure
                dbCommand.Parameters.AddWithValue("@HardgoodType", hardgoodType)
                dbCommand.Parameters.AddWithValue("@HardgoodId", hardgoodId)

                Using dbDataAdapter = New SqlDataAdapter(dbCommand)
                    dbDataAdapter.Fill(dt)
                End Using
            End Using
        End Using

        Return dt

    End Function

#End Region

#Region "SQL helpers"

    'Doubles the single quotes so a value can be embedded in a SQL string literal
    Private Shared Function EscapeSqlText(ByVal value As String) As String
        ' Nothing becomes "", so a missing value is embedded as an empty literal.
        If value Is Nothing Then
            Return ""
        End If
        ' Doubling is how T-SQL writes a quote inside a literal: Kid's becomes Kid''s.
        Return value.Replace("'", "''")
    End Function

    'Escapes a column name that is embedded between square brackets
    Private Shared Function EscapeSqlName(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        ' A "]" inside a bracketed name must be written "]]": "Size]X" ends up as [Size]]X].
        Return value.Replace("]", "]]")
    End Function

    'Limits the sort mode to a valid SQL sort direction
    Private Shared Function SqlSortMode(ByVal sortMode As String) As String
        ' The value is trimmed and upper-cased, so " desc" or "Desc" gives DESC; Nothing, "" or
        ' any other text gives ASC.
        If sortMode IsNot Nothing AndAlso sortMode.Trim().ToUpperInvariant() = "DESC" Then
            Return "DESC"
        End If
        Return "ASC"
    End Function

#End Region


End Class

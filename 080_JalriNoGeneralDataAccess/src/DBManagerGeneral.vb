Imports System.Data.SqlClient
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Common.DataAccess


Public Class DBManagerGeneral
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' Ordered Monday first through Sunday last, unlike the DayOfWeek enum, where Sunday is 0 and
    ''' Saturday is 6, so a position in this array does not equal the enum's numeric value. It is
    ''' Shared and Public, so every instance sees the same array and any caller can overwrite its
    ''' elements.
    ''' </summary>
    Public Shared DaysOfWeekArray() As DayOfWeek = { _
        DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, _
        DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday, _
        DayOfWeek.Sunday }

    ''' <summary>
    ''' The connection string is handed to DBManagerCommon; each method later builds a fresh
    ''' SqlConnection from ConnString (two methods use connectionString), so an instance keeps no
    ''' connection open between calls.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub


    ''' <summary>
    ''' Maps the row the reader is positioned on into a new Address, reading the seven named columns
    ''' through the inherited Cast helper with TypeCode.String. Read must already have returned
    ''' True, and every one of the seven columns must be present in the result, or the reader's
    ''' indexer throws. Being Shared, it needs no instance and opens no connection.
    ''' </summary>
    Public Shared Function LoadAddress(ByVal DataReader As IDataReader) As Address
        Dim Address As New Address
        Address.Street = Cast(DataReader.Item("Street"), TypeCode.String)
        Address.City = Cast(DataReader.Item("City"), TypeCode.String)
        Address.State = Cast(DataReader.Item("State"), TypeCode.String)
        Address.ZipCode = Cast(DataReader.Item("ZipCode"), TypeCode.String)
        Address.Phone = Cast(DataReader.Item("Phone"), TypeCode.String)
        Address.Fax = Cast(DataReader.Item("Fax"), TypeCode.String)
        Address.TollFree = Cast(DataReader.Item("TollFree"), TypeCode.String)
        Return Address
    End Function

    ''' <summary>
    ''' Uses plain CType conversions rather than Cast, so a NULL in SeasonId, Name, Color or
    ''' SeasonTransferCostId throws InvalidCastException instead of being defaulted. Name and Color
    ''' are trimmed of leading and trailing spaces. GetSeasons, GetSeason and GetSeasonByDate all
    ''' select at least these four columns for it.
    ''' </summary>
    Private Function LoadSeason(ByVal DataReader As IDataReader) As Season
        Dim Season As New Season
        Season.Id = CType(DataReader.Item("SeasonId"), Integer)
        Season.Name = CType(DataReader.Item("Name"), String).Trim
        Season.Color = CType(DataReader.Item("Color"), String).Trim
        Season.SeasonTransferCostId = CType(DataReader("SeasonTransferCostId"), Integer)
        Return Season
    End Function

    ''' <summary>
    ''' Expects exactly the Code, Name and FlowerFarmId columns that GetVendorsFlowerFarms selects;
    ''' Code is converted to Integer, so it must hold a numeric value, and a NULL in any of the
    ''' three columns throws at the conversion.
    ''' </summary>
    Private Function LoadHeadquarters(ByVal DataReader As IDataReader) As HeadquartersVendors
        Dim Headquarters As New HeadquartersVendors
        Headquarters.Code = CType(DataReader.Item("Code"), Integer)
        Headquarters.Name = CType(DataReader.Item("Name"), String).Trim
        Headquarters.FlowerFarmId = CType(DataReader.Item("FlowerFarmId"), Integer)
        Return Headquarters

    End Function
    ''' <summary>
    ''' Returns every season in whatever order the server yields, since there is no ORDER BY; an
    ''' empty table gives an empty list, never Nothing. The connection is opened before the Try, so
    ''' a connection failure propagates directly without passing through the Finally block.
    ''' </summary>
    Function GetSeasons() As List(Of Season)
        Dim SqlConnection As New SqlConnection(Me.ConnString)
        Dim SqlCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SqlQuery As String
        Dim Season As Season
        Dim SeasonList As New List(Of Season)
        SqlQuery = "SELECT * FROM tblSeasons "
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        SqlCommand.CommandText = SqlQuery
        Try
            DataReader = SqlCommand.ExecuteReader
            Do While DataReader.Read
                Season = LoadSeason(DataReader)
                SeasonList.Add(Season)
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            ' The Nothing check covers the case where ExecuteReader itself threw and DataReader
            ' was never assigned; the reader is closed before the connection so the connection is
            ' free when Close runs.
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return SeasonList
    End Function

    ''' <summary>
    ''' Limits seasons to those linked to the collection through tblCollectionsAndSeasons, selecting
    ''' the same four columns LoadSeason reads. There is no DISTINCT, so a season linked twice to
    ''' the same collection appears twice in the list; an unknown collection gives an empty list.
    ''' </summary>
    Function GetSeasons(ByVal CollectionId As Integer) As List(Of Season)
        Dim SqlConnection As New SqlConnection(Me.ConnString)
        Dim SqlCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SqlQuery As String
        Dim Season As Season
        Dim SeasonList As New List(Of Season)
        SqlQuery = " SELECT tblSeasons.SeasonId, tblSeasons.Name, tblSeasons.Color, tblSeasons.SeasonTransferCostId FROM tblSeasons INNER JOIN "
        SqlQuery &= " tblCollectionsAndSeasons ON tblSeasons.SeasonId = tblCollectionsAndSeasons.SeasonId "
        SqlQuery &= " WHERE dbo.tblCollectionsAndSeasons.CollectionId = " & CollectionId.ToString
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        SqlCommand.CommandText = SqlQuery
        Try
            DataReader = SqlCommand.ExecuteReader
            Do While DataReader.Read
                Season = LoadSeason(DataReader)
                SeasonList.Add(Season)
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return SeasonList
    End Function

    ''' <summary>
    ''' Reads only the first returned row; when SeasonId matches nothing the result is Nothing, so
    ''' callers must test the return value before using it.
    ''' </summary>
    Function GetSeason(ByVal SeasonId As Integer) As Season
        Dim SqlConnection As New SqlConnection(Me.ConnString)
        Dim SqlCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SqlQuery As String
        Dim ItemSeason As Season
        SqlQuery = "SELECT * FROM tblSeasons "
        SqlQuery &= " WHERE SeasonId = " & SeasonId.ToString
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        SqlCommand.CommandText = SqlQuery
        Try
            DataReader = SqlCommand.ExecuteReader
            If DataReader.Read Then
                ItemSeason = LoadSeason(DataReader)
            Else
                ItemSeason = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return ItemSeason
    End Function

    ''' <summary>
    ''' Generic mapper for id/name lookup rows where the caller names the two columns. Integer.Parse
    ''' goes through the field's string form, so the id column must hold plain integer text: 12
    ''' parses, while NULL or '12.5' throws. The name uses ToString, so a NULL name becomes an empty
    ''' string because DBNull's ToString returns empty.
    ''' </summary>
    Function LoadItemList(ByVal DataReader As IDataReader, _
       ByVal IdFieldName As String, ByVal NameFieldName As String) As ItemList

        Dim Item As New ItemList

        Item.Id = Integer.Parse(DataReader(IdFieldName))
        Item.Name = DataReader(NameFieldName).ToString()

        Return Item
    End Function

    ''' <summary>
    ''' Works in two steps on one connection: a scalar query finds the lowest SeasonId whose
    ''' interval in qrySeasonsAndIntervals contains the date, then a second query loads that season
    ''' row. Any failure in either step is swallowed and yields Nothing, unlike the other season
    ''' getters, which rethrow.
    ''' </summary>
    Function GetSeasonByDate(ByVal DateToFind As Date) As Season
        Dim SqlConnection As New SqlConnection(Me.ConnString)
        Dim SqlCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim Season As Season
        Dim SeasonId As Integer
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        ' The date is sent as an invariant 'yyyyMMdd' literal, a form SQL Server reads the same
        ' way regardless of the session's language. Each interval bound is rebuilt from its month,
        ' day and year columns as month/day/year text and cast to smalldatetime; BETWEEN includes
        ' both ends, and TOP 1 with ORDER BY SeasonId makes the lowest id win when intervals
        ' overlap.
        SqlCommand.CommandText = " SELECT TOP 1 SeasonId " & _
                                 " FROM qrySeasonsAndIntervals " & _
                                 " WHERE '" & DateToFind.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'" & _
                                 " BETWEEN " & _
                                 " CAST(CAST(FirstMonth AS varchar) + '/' + CAST(FirstDay AS varchar) + " & _
                                 " '/' + CAST([Year] AS varchar) AS smalldatetime) " & _
                                 " AND " & _
                                 " CAST(CAST(LastMonth AS varchar) + '/' + CAST(LastDay AS varchar) + " & _
                                 " '/' + CAST([Year] AS varchar) AS smalldatetime) " & _
                                 " ORDER BY SeasonId ASC "
        Try
            ' When no interval matches, ExecuteScalar returns Nothing and CInt turns it into 0, so
            ' the next step still runs and looks up SeasonId 0; the value -1, which skips the
            ' second query, only arises when the query or the conversion throws.
            SeasonId = CInt(SqlCommand.ExecuteScalar)
        Catch ex As Exception
            SeasonId = -1
        End Try
        Try
            If SeasonId >= 0 Then
                ' Reuses the same command and still-open connection; the id concatenated here is
                ' the integer just obtained, not text from the caller.
                SqlCommand.CommandText = "SELECT * FROM tblSeasons WHERE SeasonId = " & SeasonId.ToString
                DataReader = SqlCommand.ExecuteReader
                If DataReader.Read Then
                    Season = LoadSeason(DataReader)
                Else
                    Season = Nothing
                End If
            Else
                Season = Nothing
            End If
        Catch ex As Exception
            Season = Nothing
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            SqlConnection.Close()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
        Return Season
    End Function

    Function GetSeasonNameByWeek(ByVal Year_WeekNumber As String, ByVal Index As String) As String
        Dim SqlConnection As New SqlConnection(Me.ConnString)
        Dim SqlCommand As New SqlCommand
        Dim SeasonName As String
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection

        ' Every hyphen and space is removed before binding, so a week written as '12-34' or '12
        ' 34' reaches @WeekId as '1234' and is compared with tblWeeklyCalendar.WeekId.
        Year_WeekNumber = Year_WeekNumber.Replace("-", "")
        Year_WeekNumber = Year_WeekNumber.Replace(" ", "")
        Year_WeekNumber = Year_WeekNumber.Trim

        Dim SqlQuery As String = " SELECT  qrySeasonsAndIntervals.Name"
        SqlQuery &= " FROM         qrySeasonsAndIntervals INNER JOIN"
        SqlQuery &= "   tblWeeklyCalendar ON qrySeasonsAndIntervals.SeasonId = tblWeeklyCalendar.BaseSeasonId"
        SqlQuery &= "    WHERE(tblWeeklyCalendar.WeekId = @WeekId)"

        SqlCommand.CommandText = SqlQuery
        SqlCommand.Parameters.AddWithValue("@WeekId", Year_WeekNumber)
        Try
            Dim Value As Object = SqlCommand.ExecuteScalar
            ' The result is always prefixed with Index. No matching row gives Nothing and a NULL
            ' name gives DBNull; both produce Index followed by '-', so Index 'B' with no season
            ' for the week returns 'B-', while a found name is appended directly after Index.
            If Value Is Nothing OrElse IsDBNull(Value) Then SeasonName = Index & "-" Else SeasonName = Index & Value.ToString
        Catch ex As Exception
            Throw ex
        Finally
            SqlConnection.Close()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
        Return SeasonName
    End Function

    ''' <summary>
    ''' Chooses the operation from the Id sentinel: -1 marks a contact not yet stored and goes to
    ''' InsertPersonContact; any other value updates that row. Both branches return the object
    ''' produced by DeepClone, so callers should keep the returned instance, which carries the new
    ''' Id after an insert.
    ''' </summary>
    Function SavePersonContact(ByVal PersonContact As PersonContact, _
                    Optional ByVal ContextCommand As SqlCommand = Nothing) As PersonContact
        If PersonContact.Id = -1 Then
            Return InsertPersonContact(PersonContact, ContextCommand)
        Else
            Return UpdatePersonContact(PersonContact, ContextCommand)
        End If
    End Function

    ''' <summary>
    ''' With no ContextCommand the method creates, owns and finally disposes its own command and
    ''' connection; with one, it runs on the caller's command, connection and transaction,
    ''' overwrites that command's CommandText and leaves everything open for the caller.
    ''' </summary>
    Protected Function InsertPersonContact(ByVal PersonContact As PersonContact, _
                    Optional ByVal ContextCommand As SqlCommand = Nothing) As PersonContact

        Dim IsLocalCommand As Boolean

        ' All later changes, including the new Id, land on the object returned by DeepClone, and
        ' that object is what the method returns.
        PersonContact = CType(PersonContact.DeepClone, PersonContact)

        If ContextCommand Is Nothing Then
            ContextCommand = New SqlCommand
            ContextCommand.Connection = New SqlConnection(ConnString)
            IsLocalCommand = True
        Else
            IsLocalCommand = False
        End If

        ' A supplied command may arrive with a closed connection; it is opened here but never
        ' closed by this method when the command belongs to the caller, so closing it stays the
        ' caller's job.
        If ContextCommand.Connection.State <> ConnectionState.Open Then
            ContextCommand.Connection.Open()
        End If

        ' Text values pass through the inherited FormatSQLString helper; DateCreated is set by the
        ' server's GETDATE(), so any CreationDate held by the object is not written.
        ContextCommand.CommandText = " INSERT INTO [tblPersonContacts] " & _
                    " ([FullName],[Phone],[MobilePhone],[OfficePhone],[Email],[IMAddress],[DateCreated],[CreatedBy]) " & _
                    " VALUES " & _
                    " (" & FormatSQLString(PersonContact.FullName) & _
                    " ," & FormatSQLString(PersonContact.Phone) & _
                    " ," & FormatSQLString(PersonContact.MobilePhone) & _
                    " ," & FormatSQLString(PersonContact.OfficePhone) & _
                    " ," & FormatSQLString(PersonContact.Email) & _
                    " ," & FormatSQLString(PersonContact.IMAddress) & _
                    " ,GETDATE()" & _
                    " ," & FormatSQLString(PersonContact.CreatedBy) & ")"


        Try
            ContextCommand.ExecuteNonQuery()

            ' @@IDENTITY returns the last identity value generated on this connection in any
            ' scope, so it must run on the same command immediately after the INSERT; an insert
            ' made by a trigger into another identity table would change what it returns.
            ContextCommand.CommandText = "SELECT @@IDENTITY"
            PersonContact.Id = CInt(ContextCommand.ExecuteScalar)
        Catch ex As Exception
            Throw ex
        Finally
            ' Only a command created by this method is closed and disposed; a caller's command and
            ' connection are left exactly as they are.
            If IsLocalCommand Then
                ContextCommand.Connection.Close()
                If Not ContextCommand.Transaction Is Nothing Then
                    ContextCommand.Transaction.Dispose()
                End If
                ContextCommand.Connection.Dispose()
                ContextCommand.Dispose()
            End If
        End Try

        Return PersonContact
    End Function

    ''' <summary>
    ''' Same ownership rules as InsertPersonContact. Only the six contact fields are rewritten, so
    ''' DateCreated and CreatedBy keep their stored values; an Id matching no row updates nothing,
    ''' raises no error, and the copy is still returned.
    ''' </summary>
    Protected Function UpdatePersonContact(ByVal PersonContact As PersonContact, _
                    Optional ByVal ContextCommand As SqlCommand = Nothing) As PersonContact
        Dim IsLocalCommand As Boolean

        PersonContact = CType(PersonContact.DeepClone, PersonContact)

        If ContextCommand Is Nothing Then
            ContextCommand = New SqlCommand
            ContextCommand.Connection = New SqlConnection(ConnString)
            IsLocalCommand = True
        Else
            IsLocalCommand = False
        End If

        If ContextCommand.Connection.State <> ConnectionState.Open Then
            ContextCommand.Connection.Open()
        End If

        ContextCommand.CommandText = " UPDATE [tblPersonContacts] " & _
                        " SET [FullName] = " & FormatSQLString(PersonContact.FullName) & _
                        " ,[Phone] = " & FormatSQLString(PersonContact.Phone) & _
                        " ,[MobilePhone] = " & FormatSQLString(PersonContact.MobilePhone) & _
                        " ,[OfficePhone] = " & FormatSQLString(PersonContact.OfficePhone) & _
                        " ,[Email] = " & FormatSQLString(PersonContact.Email) & _
                        " ,[IMAddress] = " & FormatSQLString(PersonContact.IMAddress) & _
                        " WHERE PersonContactId = " & PersonContact.Id.ToString
        Try
            ContextCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            If IsLocalCommand Then
                ContextCommand.Connection.Close()
                If Not ContextCommand.Transaction Is Nothing Then
                    ContextCommand.Transaction.Dispose()
                End If
                ContextCommand.Connection.Dispose()
                ContextCommand.Dispose()
            End If
        End Try

        Return PersonContact
    End Function

    ''' <summary>
    ''' Returns Nothing when the id has no row; PersonContact starts as Nothing, so the missing-row
    ''' case needs no Else branch.
    ''' </summary>
    Function GetPersonContact(ByVal PersonContactId As Integer) As PersonContact
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim PersonContact As PersonContact = Nothing

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblPersonContacts WHERE PersonContactId = " & _
        PersonContactId.ToString
        Try
            DataReader = Command.ExecuteReader
            If DataReader.Read Then
                PersonContact = LoadPersonContact(DataReader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
        Return PersonContact
    End Function

    ''' <summary>
    ''' Expects every column of tblPersonContacts, as GetPersonContact selects them with SELECT *;
    ''' the DateCreated column feeds CreationDate, the one field whose name differs between table
    ''' and entity.
    ''' </summary>
    Protected Function LoadPersonContact(ByVal DataReader As IDataReader) As PersonContact
        Dim PersonContact As New PersonContact

        PersonContact.Id = Cast(DataReader("PersonContactId"), TypeCode.Int32)
        PersonContact.FullName = Cast(DataReader("FullName"), TypeCode.String)
        PersonContact.Phone = Cast(DataReader("Phone"), TypeCode.String)
        PersonContact.MobilePhone = Cast(DataReader("MobilePhone"), TypeCode.String)
        PersonContact.OfficePhone = Cast(DataReader("OfficePhone"), TypeCode.String)
        PersonContact.Email = Cast(DataReader("Email"), TypeCode.String)
        PersonContact.IMAddress = Cast(DataReader("IMAddress"), TypeCode.String)
        PersonContact.CreationDate = Cast(DataReader("DateCreated"), TypeCode.DateTime)
        PersonContact.CreatedBy = Cast(DataReader("CreatedBy"), TypeCode.String)

        Return PersonContact
    End Function

    ''' <summary>
    ''' Any failure, including Connection.Open, is caught and reported as False, so a logging error
    ''' never reaches the caller as an exception. Null text fields are stored as empty strings, and
    ''' DateEvent always comes from the server's GETDATE().
    ''' </summary>
    Function InsertEventLog(ByVal EventLog As EventEntity) As Boolean
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim SqlQuery As String
        SqlQuery = "INSERT INTO Eventlog (CompanyId, [Table], DateEvent, [Action], [User], [Module], Description) VALUES "
        ' CompanyId is an integer concatenated into the statement, while the five text fields are
        ' bound as parameters added below.
        SqlQuery &= "(" & EventLog.CompanyId.ToString & ", @Table,GETDATE() , "
        SqlQuery &= "@Action, @User, @Module, @Description)"
        Try
            Connection.Open()
            ' The command created at declaration is replaced by one bound to the connection; the
            ' Finally block disposes this replacement.
            Command = New SqlCommand(SqlQuery, Connection)
            Command.Parameters.AddWithValue("@Table", If(EventLog.Table, String.Empty))
            Command.Parameters.AddWithValue("@Action", If(EventLog.Action, String.Empty))
            Command.Parameters.AddWithValue("@User", If(EventLog.User, String.Empty))
            Command.Parameters.AddWithValue("@Module", If(EventLog.Module, String.Empty))
            Command.Parameters.AddWithValue("@Description", If(EventLog.Description, String.Empty))
            Command.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            Command.Dispose()
            Connection.Close()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Opens a sync-log row with DateStarted computed by the database function
    ''' dbo.GetDateApplyingOffsetTimeZone from GetUTCDate(); DateFinished stays empty until
    ''' FinishEntitieSyncLog, which finds this row only as the one with the highest Id. Start must
    ''' therefore run before the matching Finish, and failures return False.
    ''' </summary>
    Function StartEntitieSyncLog(ByVal EntitieSyncLog As EntitieSyncLog) As Boolean
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim SqlQuery As String

        SqlQuery = "INSERT INTO tblEntitiesSyncLog (DateStarted, Comment) VALUES "
        SqlQuery &= "(dbo.GetDateApplyingOffsetTimeZone(GetUTCDate()), @Comment)"
        ' Trim runs before the Try, so a Nothing Comment throws NullReferenceException to the
        ' caller instead of being turned into False.
        Dim Comment As String = EntitieSyncLog.Comment.Trim
        Try
            Connection.Open()
            Command = New SqlCommand(SqlQuery, Connection)
            Command.Parameters.AddWithValue("@Comment", Comment)
            Command.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            Command.Dispose()
            Connection.Close()
            Connection.Dispose()
        End Try
    End Function

    Function FinishEntitieSyncLog(ByVal EntitieSyncLog As EntitieSyncLog) As Boolean
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim SqlQuery As String

        SqlQuery = "DECLARE @EntitiesSyncLogId INT"
        SqlQuery &= " SELECT TOP 1  @EntitiesSyncLogId = Id FROM tblEntitiesSyncLog ORDER BY Id Desc"
        ' ProcessResult is concatenated through its ToString form, so whatever that produces must
        ' be valid in SQL for the ProcessResult column; only Comment is bound as a parameter, and
        ' the same trim-before-Try rule as in StartEntitieSyncLog applies.
        SqlQuery &= " UPDATE tblEntitiesSyncLog SET DateFinished = dbo.GetDateApplyingOffsetTimeZone(GetUTCDate()), ProcessResult = " & EntitieSyncLog.ProcessResult.ToString
        SqlQuery &= ", Comment = @Comment WHERE Id = @EntitiesSyncLogId"
        Dim Comment As String = EntitieSyncLog.Comment.Trim
        Try
            Connection.Open()
            Command = New SqlCommand(SqlQuery, Connection)
            Command.Parameters.AddWithValue("@Comment", Comment)
            Command.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            Command.Dispose()
            Connection.Close()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the first row's WiscanHexaKey from [Settings.General], trimmed by the server; the
    ''' brackets are required because the table name contains a dot. Any exception, from the
    ''' inherited ExecuteScalar or from CStr failing on a database NULL, is swallowed and Nothing is
    ''' returned.
    ''' </summary>
    Function GetWiscanHexaKey() As String
        Dim SqlQuery As String = "SELECT TOP 1 TRIM([WiscanHexaKey]) FROM [Settings.General];"

        Try
            Return CStr(ExecuteScalar(SqlQuery))
        Catch
            Return Nothing
        End Try
    End Function

    Function GetLastRecordDateFinishedEntitieSyncLog() As Nullable(Of Date)
        Dim DateFinished As Nullable(Of Date)
        ' For an empty table the CASE yields 0, which SQL Server converts to its datetime base
        ' date because the CASE takes the datetime type of MAX(DateFinished); so an empty table
        ' yields that base date rather than Nothing.
        Dim SqlQuery As String = " SELECT CASE WHEN COUNT(*) = 0 THEN 0 ELSE MAX(DateFinished) END AS DateFinished " & _
                                 " FROM tblEntitiesSyncLog"
        Try
            ' When rows exist but none has DateFinished set, MAX returns NULL, converting DBNull
            ' to Nullable(Of Date) throws, the empty Catch swallows it, and the method returns
            ' Nothing.
            DateFinished = CType(ExecuteScalar(SqlQuery), Nullable(Of Date))
        Catch
        End Try
        Return DateFinished

    End Function

    ''' <summary>
    ''' Inserts one audit row on its own connection and returns the object from DeepClone with the
    ''' new identity in Id. Action is written as the integer value of its enum, UniqueID through
    ''' ToString, text fields through FormatSQLString, and LogDate from the server's GETDATE().
    ''' </summary>
    Private Function SaveEntityActivityLog(ByVal EntityActivityLog As EntityActivityLog) As EntityActivityLog
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim SqlQuery As String
        EntityActivityLog = DirectCast(EntityActivityLog.DeepClone, EntityActivityLog)

        SqlQuery = " INSERT INTO tblOrderShipments_ActivityLog(" & _
                   "[UniqueId],[TableName],[Action],[FieldName],[OldValue],[NewValue],[User],[LogDate]) " & _
                   " VALUES( " & EntityActivityLog.UniqueID.ToString & "," & _
                   FormatSQLString(EntityActivityLog.TableName) & "," & _
                   CStr(CInt(EntityActivityLog.Action)) & "," & _
                   FormatSQLString(EntityActivityLog.FieldName) & "," & _
                   FormatSQLString(EntityActivityLog.OldValue) & "," & _
                   FormatSQLString(EntityActivityLog.NewValue) & "," & _
                   FormatSQLString(EntityActivityLog.User) & "," & _
                   "GETDATE()" & ")"
        Try
            Connection.Open()
            Command = New SqlCommand(SqlQuery, Connection)
            Command.ExecuteNonQuery()
            ' As in InsertPersonContact, @@IDENTITY is read on the same connection right after the
            ' INSERT so it returns this row's key.
            Command.CommandText = "SELECT @@IDENTITY"
            EntityActivityLog.Id = CInt(Command.ExecuteScalar)
        Catch ex As Exception
            EntityActivityLog = Nothing
            Throw ex
        Finally
            Command.Dispose()
            Connection.Close()
            Connection.Dispose()
        End Try
        Return EntityActivityLog
    End Function

    ''' <summary>
    ''' Saves each log independently, each on its own connection and with no shared transaction,
    ''' returning the results in input order. If one insert throws, the exception propagates and the
    ''' logs already inserted remain in the table; an empty list returns an empty list without
    ''' touching the database.
    ''' </summary>
    Function SaveEntityActivityLog(ByVal EntityActivityLogs As List(Of EntityActivityLog)) As List(Of EntityActivityLog)
        Dim LogList As New List(Of EntityActivityLog)
        For Each Log As EntityActivityLog In EntityActivityLogs
            LogList.Add(SaveEntityActivityLog(Log))
        Next
        Return LogList
    End Function

    ''' <summary>
    ''' Adds the gap from DaysToAdd to startDate, keeping its time of day. Because that gap is 0
    ''' when the weekdays already match, a startDate that falls on desiredDay is returned unchanged,
    ''' not moved a week ahead.
    ''' </summary>
    Function GetNextDateForDay(ByVal startDate As Date, _
                    ByVal desiredDay As DayOfWeek) As Date

        Return startDate.AddDays(DaysToAdd(startDate.DayOfWeek, desiredDay))

    End Function

    ''' <summary>
    ''' Gives the forward distance in days, always from 0 to 6. Integer.Parse receives each enum
    ''' through VB's string conversion, which yields its numeric text (Sunday 0 to Saturday 6).
    ''' Example: current Wednesday (3) and desired Monday (1) give 7 - 3 + 1 = 5; Friday (5) to
    ''' Saturday (6) gives 8, reduced by Mod 7 to 1; equal days give 7, reduced to 0.
    ''' </summary>
    Function DaysToAdd(ByVal current As DayOfWeek, _
                    ByVal desired As DayOfWeek) As Integer
        Dim CurrentNumber As Integer = Integer.Parse(current)
        Dim DesiredNumber As Integer = Integer.Parse(desired)
        Dim Days As Integer = 7 - CurrentNumber + DesiredNumber
        Return IIf(Days >= 7, Days Mod 7, Days)
    End Function

    ''' <summary>
    ''' Returns Nothing when the id has no row. Loading a state also loads its Country through
    ''' GetCountry, and that loads the country's division type, so one call can open three
    ''' connections, each nested inside the previous reader.
    ''' </summary>
    Function GetState(ByVal StateId As Integer) As State
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim State As New State

        Dim SqlQuery As String = "SELECT * FROM tblStates WHERE StateId = " & StateId.ToString

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = SqlQuery
        ' A CommandTimeout of 0 lets this query wait without any time limit; the other getters
        ' keep the ADO.NET default of 30 seconds.
        Command.CommandTimeout = 0

        Try
            DataReader = Command.ExecuteReader

            If DataReader.Read Then
                State = LoadState(DataReader)
            Else
                State = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso _
            Not DataReader.IsClosed Then
                DataReader.Close()
            End If

            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return State
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown id; a found country also receives its division type from
    ''' GetCountryDivisionType on a second connection opened while this reader is open.
    ''' </summary>
    Function GetCountry(ByVal CountryId As Integer) As Country
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim Country As Country

        Dim SqlQuery As String = "SELECT * FROM tblCountries WHERE CountryId = " & CountryId.ToString

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = SqlQuery

        Try
            DataReader = Command.ExecuteReader

            If DataReader.Read Then
                Country = LoadCountry(DataReader)
            Else
                Country = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso _
            Not DataReader.IsClosed Then
                DataReader.Close()
            End If

            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return Country
    End Function

    ''' <summary>
    ''' Runs on the caller's command, so the caller owns the connection and any transaction; the
    ''' command is left set to StoredProcedure. Parameters are cleared only after a successful
    ''' execute, so if the procedure throws the six parameters stay on the command and must be
    ''' cleared before reuse. SqlParameter objects are added, so the command has to be a SqlCommand.
    ''' </summary>
    Sub SaveQualityReportPicture(ByVal Picture As Picture, ByVal Command As System.Data.Common.DbCommand)
        Command.CommandType = CommandType.StoredProcedure
        Command.CommandText = "SaveQualityReportPicture"
        Command.Parameters.Add(New SqlParameter("@PictureId", Picture.PictureId))
        Command.Parameters.Add(New SqlParameter("@TableName", Picture.TableName))
        Command.Parameters.Add(New SqlParameter("@EntityId", Picture.EntityId))
        Command.Parameters.Add(New SqlParameter("@RelativePath", Picture.RelativePath))
        Command.Parameters.Add(New SqlParameter("@Sequence", Picture.Sequence))
        Command.Parameters.Add(New SqlParameter("@Size", Picture.Size))
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()
    End Sub

    ''' <summary>
    ''' Same command contract as SaveQualityReportPicture; TableName and EntityId are not sent, so
    ''' for an existing PictureId only the path, sequence and size are passed to the procedure.
    ''' </summary>
    Sub UpdateQualityReportPicture(ByVal Picture As Picture, ByVal Command As System.Data.Common.DbCommand)
        Command.CommandType = CommandType.StoredProcedure
        Command.CommandText = "UpdateQualityReportPicture"
        Command.Parameters.Add(New SqlParameter("@PictureId", Picture.PictureId))
        Command.Parameters.Add(New SqlParameter("@RelativePath", Picture.RelativePath))
        Command.Parameters.Add(New SqlParameter("@Sequence", Picture.Sequence))
        Command.Parameters.Add(New SqlParameter("@Size", Picture.Size))
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()
    End Sub

    ''' <summary>
    ''' Same command contract; the procedure receives only the PictureId to identify the picture.
    ''' </summary>
    Sub DeletePicture(ByVal Picture As Picture, ByVal Command As System.Data.Common.DbCommand)
        Command.CommandType = CommandType.StoredProcedure
        Command.CommandText = "DeletePicture"
        Command.Parameters.Add(New SqlParameter("@PictureId", Picture.PictureId))
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()
    End Sub

    ''' <summary>
    ''' Runs the GetPictures procedure on the caller's command. ExecuteReader is called before the
    ''' Try, so if it throws the two parameters are not cleared; once inside, the reader is closed
    ''' and the parameters cleared even on error, leaving the command ready for the next call.
    ''' </summary>
    Function GetPictures(ByVal EntityId As Integer, ByVal TableName As String, ByVal Command As System.Data.Common.DbCommand) As List(Of Picture)
        Command.CommandType = CommandType.StoredProcedure
        Command.CommandText = "GetPictures"
        Command.Parameters.Add(New SqlParameter("@EntityId", EntityId))
        Command.Parameters.Add(New SqlParameter("@TableName", TableName))

        Dim Reader As IDataReader = Command.ExecuteReader

        Try
            Dim Pictures As New List(Of Picture)
            Do While Reader.Read
                ' Ordinals are looked up again on every row, though within one result set they
                ' never change.
                Dim opPictureId As Integer = Reader.GetOrdinal("PictureId")
                Dim opRelativePath As Integer = Reader.GetOrdinal("RelativePath")
                Dim opSequence As Integer = Reader.GetOrdinal("Sequence")
                Dim opSize As Integer = Reader.GetOrdinal("Size")
                Dim Picture As New Picture
                ' EntityId and TableName are copied from the arguments rather than read from the
                ' row, and EntityId is stored in string form; PictureId is read as a GUID and kept
                ' as its text.
                Picture.EntityId = EntityId.ToString
                Picture.TableName = TableName
                Picture.PictureId = Reader.GetGuid(opPictureId).ToString
                Picture.RelativePath = Reader.GetString(opRelativePath)
                ' A NULL Sequence or Size leaves that property at whatever value a new Picture
                ' starts with.
                If Not Reader.IsDBNull(opSequence) Then Picture.Sequence = Reader.GetInt32(opSequence)
                If Not Reader.IsDBNull(opSize) Then Picture.Size = Reader.GetInt32(opSize)
                Pictures.Add(Picture)
            Loop
            Return Pictures
        Catch ex As Exception
            Throw
        Finally
            Reader.Close()
            Command.Parameters.Clear()
        End Try
    End Function

    ''' <summary>
    ''' CountryId is converted with CType, so a NULL country throws instead of producing a state
    ''' without a country; the country lookup opens its own connection while the caller's reader
    ''' stays open.
    ''' </summary>
    Private Function LoadState(ByVal DataReader As IDataReader) As State
        Dim State As New State
        State.Id = Cast(DataReader("StateId"), TypeCode.Int32)
        State.Name = Cast(DataReader("Name"), TypeCode.String)
        State.Code = Cast(DataReader("Code"), TypeCode.String)
        State.Country = Me.GetCountry(CType(DataReader("CountryId"), Integer))
        Return State
    End Function

    ''' <summary>
    ''' A NULL CountryDivisionTypeId leaves DivisionType as Nothing; otherwise the type comes from
    ''' GetCountryDivisionType, which also returns Nothing when that id has no row.
    ''' </summary>
    Private Function LoadCountry(ByVal DataReader As IDataReader) As Country
        Dim Country As New Country
        Country.Id = Cast(DataReader("CountryId"), TypeCode.Int32)
        Country.Name = Cast(DataReader("Name"), TypeCode.String)
        Country.Code = Cast(DataReader("Code"), TypeCode.String)
        If Not DataReader("CountryDivisionTypeId") Is DBNull.Value Then
            Country.DivisionType = GetCountryDivisionType(CType(DataReader("CountryDivisionTypeId"), Integer))
        Else
            Country.DivisionType = Nothing
        End If
        Return Country
    End Function

    ''' <summary>
    ''' Reads only the id and name, the two fields the thin division-type entity carries.
    ''' </summary>
    Private Function LoadCountryDivisionType(ByVal DataReader As IDataReader) As ThinCountryDivisionType
        Dim CountryDivisionType As New ThinCountryDivisionType
        CountryDivisionType.Id = Cast(DataReader("CountryDivisionTypeId"), TypeCode.Int32)
        CountryDivisionType.Name = Cast(DataReader("Name"), TypeCode.String)
        Return CountryDivisionType
    End Function

    ''' <summary>
    ''' Returns Nothing when the id has no row; the ThinCountryDivisionType created at declaration
    ''' is replaced in both branches.
    ''' </summary>
    Function GetCountryDivisionType(ByVal CountryDivisionTypeId As Integer) As ThinCountryDivisionType
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim CountryDivisionType As New ThinCountryDivisionType

        Dim SqlQuery As String = "SELECT * FROM tblCountryDivisionTypes WHERE CountryDivisionTypeId = " & CountryDivisionTypeId.ToString

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = SqlQuery

        Try
            DataReader = Command.ExecuteReader

            If DataReader.Read Then
                CountryDivisionType = LoadCountryDivisionType(DataReader)
            Else
                CountryDivisionType = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso _
            Not DataReader.IsClosed Then
                DataReader.Close()
            End If

            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return CountryDivisionType
    End Function

    ''' <summary>
    ''' Binds the code as a parameter; CountryCode.ToString throws NullReferenceException when the
    ''' argument is Nothing. If several countries share a code, the first row returned is used, and
    ''' no match gives Nothing.
    ''' </summary>
    Function GetCountryByCode(ByVal CountryCode As String) As Country
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim Country As Country

        Dim SqlQuery As String = "SELECT * FROM tblCountries WHERE Code = @Code"

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = SqlQuery
        Command.Parameters.AddWithValue("@Code", CountryCode.ToString)

        Try
            DataReader = Command.ExecuteReader

            If DataReader.Read Then
                Country = LoadCountry(DataReader)
            Else
                Country = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso _
            Not DataReader.IsClosed Then
                DataReader.Close()
            End If

            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return Country
    End Function

    ''' <summary>
    ''' Same pattern as GetCountryByCode on tblStates; a found state also loads its country and that
    ''' country's division type through nested connections.
    ''' </summary>
    Function GetStateByCode(ByVal StateCode As String) As State
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim State As New State

        Dim SqlQuery As String = "SELECT * FROM tblStates WHERE Code = @Code"

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = SqlQuery
        Command.Parameters.AddWithValue("@Code", StateCode.ToString)

        Try
            DataReader = Command.ExecuteReader

            If DataReader.Read Then
                State = LoadState(DataReader)
            Else
                State = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso _
            Not DataReader.IsClosed Then
                DataReader.Close()
            End If

            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return State
    End Function

    ''' <summary>
    ''' Uses the inherited FormatLoadEntitieInteger and FormatLoadEntitieString helpers rather than
    ''' Cast for the three columns of tblDepartments.
    ''' </summary>
    Function LoadDepartment(ByVal DataReader As IDataReader) As ThinDepartment
        Dim Department As New ThinDepartment
        Department.Id = FormatLoadEntitieInteger(DataReader("DepartmentId"))
        Department.CompanyId = FormatLoadEntitieInteger(DataReader("CompanyId"))
        Department.Name = FormatLoadEntitieString(DataReader("Name"))
        Return Department
    End Function
    ''' <summary>
    ''' The DepartmentId property receives the whole ThinDepartment returned by GetDepartment, not
    ''' the raw integer; that lookup opens its own connection and returns Nothing when the
    ''' department row is missing, and a NULL DepartmentId column throws at the CType conversion.
    ''' </summary>
    Function LoadDepartmentArea(ByVal DataReader As IDataReader) As ThinDepartmentArea
        Dim DepartmentArea As New ThinDepartmentArea
        DepartmentArea.Id = FormatLoadEntitieInteger(DataReader("DepartmentAreaId"))
        DepartmentArea.DepartmentId = GetDepartment(CType(DataReader("DepartmentId"), Integer))
        DepartmentArea.Name = FormatLoadEntitieString(DataReader("Name"))
        Return DepartmentArea
    End Function

    ''' <summary>
    ''' Returns Nothing when the department id has no row.
    ''' </summary>
    Function GetDepartment(ByVal DepartmentId As Integer) As ThinDepartment
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim Department As New ThinDepartment

        Dim SqlQuery As String = "SELECT * FROM tblDepartments " & _
                                 "WHERE DepartmentId = " & DepartmentId.ToString

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = SqlQuery

        Try
            DataReader = Command.ExecuteReader

            If DataReader.Read Then
                Department = LoadDepartment(DataReader)
            Else
                Department = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso _
            Not DataReader.IsClosed Then
                DataReader.Close()
            End If

            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return Department
    End Function
    ''' <summary>
    ''' Returns Nothing for an unknown area id; a found area carries its department, fetched through
    ''' LoadDepartmentArea on a second connection.
    ''' </summary>
    Function GetDepartmentArea(ByVal DepartmentAreaId As Integer) As ThinDepartmentArea
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim DepartmentArea As New ThinDepartmentArea

        Dim SqlQuery As String = "SELECT * FROM tblDepartmentAreas " & _
                                 "WHERE DepartmentAreaId = " & DepartmentAreaId.ToString

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = SqlQuery

        Try
            DataReader = Command.ExecuteReader

            If DataReader.Read Then
                DepartmentArea = LoadDepartmentArea(DataReader)
            Else
                DepartmentArea = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso _
            Not DataReader.IsClosed Then
                DataReader.Close()
            End If

            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return DepartmentArea
    End Function

    ''' <summary>
    ''' Maps the tblStandards columns; DateCreated feeds CreationDate.
    ''' </summary>
    Private Function LoadStandard(ByVal DataReader As IDataReader) As Standard
        Dim Standard As New Standard
        Standard.Id = Cast(DataReader("StandardId"), TypeCode.Int32)
        Standard.Code = Cast(DataReader("Code"), TypeCode.String)
        Standard.Name = Cast(DataReader("Name"), TypeCode.String)
        Standard.CreationDate = Cast(DataReader("DateCreated"), TypeCode.DateTime)
        Standard.CreatedBy = Cast(DataReader("CreatedBy"), TypeCode.String)
        Return Standard
    End Function

    ''' <summary>
    ''' StandardId is parsed from the field's string form, so it must be a non-NULL integer. The
    ''' parent Standard is loaded with GetStandard for each code type, so GetStandardCodeTypes opens
    ''' one extra connection per row it reads.
    ''' </summary>
    Private Function LoadCodeType(ByVal DataReader As IDataReader) As StandardCodeType
        Dim Code As New StandardCodeType
        Code.Id = Cast(DataReader("CodeTypeId"), TypeCode.Int32)
        Code.Code = Cast(DataReader("Code"), TypeCode.String)
        Code.Name = Cast(DataReader("Name"), TypeCode.String)
        Code.Standard = GetStandard(Int32.Parse(DataReader("StandardId")))
        Code.CreationDate = Cast(DataReader("DateCreated"), TypeCode.DateTime)
        Code.CreatedBy = Cast(DataReader("CreatedBy"), TypeCode.String)
        Return Code
    End Function

    ''' <summary>
    ''' Returns Nothing when the id is unknown. This group of getters also disposes the reader in
    ''' Finally after closing it.
    ''' </summary>
    Function GetStandard(ByVal StandardId As Integer) As Standard
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim Standard As New Standard

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblStandards " & _
                              "WHERE StandardId = " & StandardId.ToString
        Try
            DataReader = Command.ExecuteReader
            If DataReader.Read Then
                Standard = LoadStandard(DataReader)
            Else
                Standard = Nothing
            End If
        Catch ex As Exception
            Standard = Nothing
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return Standard
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown id; a found code type includes its Standard from a nested
    ''' lookup.
    ''' </summary>
    Function GetStandardCodeType(ByVal StandardCodeTypeId As Integer) As StandardCodeType
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim Code As New StandardCodeType

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblCodeTypes " & _
                              "WHERE CodeTypeId = " & StandardCodeTypeId.ToString
        Try
            DataReader = Command.ExecuteReader
            If DataReader.Read Then
                Code = LoadCodeType(DataReader)
            Else
                Code = Nothing
            End If
        Catch ex As Exception
            Code = Nothing
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return Code
    End Function

    ''' <summary>
    ''' Lists all code types without ordering; an empty table gives an empty list. Setting CodeList
    ''' to Nothing in the Catch does not reach the caller because the exception is rethrown.
    ''' </summary>
    Function GetStandardCodeTypes() As List(Of StandardCodeType)
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim CodeList As New List(Of StandardCodeType)

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblCodeTypes"
        Try
            DataReader = Command.ExecuteReader
            Do While DataReader.Read
                CodeList.Add(LoadCodeType(DataReader))
            Loop
        Catch ex As Exception
            CodeList = Nothing
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return CodeList
    End Function

    ''' <summary>
    ''' Finds a code type by the pair of standard code and code-type code through the join on
    ''' StandardId, selecting only tblCodeTypes columns, which is what LoadCodeType reads. No match
    ''' gives Nothing; if several rows match, the first returned is used.
    ''' </summary>
    Function GetStandardCodeTypeByCode(ByVal StandardCode As String, ByVal CodeType As String) As StandardCodeType
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim Code As New StandardCodeType

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = " SELECT tblCodeTypes.* " & _
                              " FROM tblStandards INNER JOIN tblCodeTypes " & _
                              " ON tblStandards.StandardId = tblCodeTypes.StandardId " & _
                              " WHERE tblStandards.Code = " & FormatSQLString(StandardCode) & _
                              " AND tblCodeTypes.Code = " & " " & FormatSQLString(CodeType)
        Try
            DataReader = Command.ExecuteReader
            If DataReader.Read Then
                Code = LoadCodeType(DataReader)
            Else
                Code = Nothing
            End If
        Catch ex As Exception
            Code = Nothing
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return Code
    End Function

    ''' <summary>
    ''' Inserts or updates one adjustment type inside a transaction that also covers the name check,
    ''' so the check and the write commit or roll back together. Id -1 means new. A duplicate name
    ''' raises ArgumentException, which rolls back and propagates; success returns True. This
    ''' overload never writes MonetaryAdjustmentCategoryId, unlike
    ''' SaveMonetaryAdjustmentTypeAndCodes.
    ''' </summary>
    Function SaveMonetaryAdjustmentType(ByVal AdjustmentType As AdjustmentType) As Boolean
        Dim SqlQuery As String = ""
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim SqlTransaction As SqlTransaction
        Dim IsDefinedName As Boolean = False
        Dim MonetaryAdjustmentTypeName As String
        SqlConnection.Open()
        SqlTransaction = SqlConnection.BeginTransaction
        SqlCommand.Connection = SqlConnection
        SqlCommand.Transaction = SqlTransaction
        Try
            If AdjustmentType.Id = -1 Then
                ' The check runs on the same transactional command and overwrites its CommandText,
                ' which is why the INSERT text is assigned only afterwards.
                IsDefinedName = IsAdjustmentNameDefined(AdjustmentType, SqlCommand)
                If IsDefinedName Then
                    Throw New ArgumentException("'" & AdjustmentType.Name.Trim & "' Monetary Adjustment Type is already define ")
                End If
                SqlQuery = " INSERT INTO tblMonetaryAdjustmentTypes (Name,ApplicationMode,Value,Comments,Code)" & _
                                 " VALUES " & _
                                 "(" & FormatSQLString(AdjustmentType.Name) & "," & _
                                        CInt(AdjustmentType.ApplicationMode).ToString() & "," & _
                                        AdjustmentType.Value.ToString & "," & _
                                       FormatSQLString(AdjustmentType.Comments) & "," & _
                                       FormatSQLString(AdjustmentType.Code) & ")"
                SqlCommand.CommandText = SqlQuery
                SqlCommand.ExecuteNonQuery()
                ' @@IDENTITY on the same connection gives the new MonetaryAdjustmentTypeId, which
                ' is written straight into the caller's AdjustmentType, since this method does not
                ' copy it first.
                SqlQuery = "SELECT  @@IDENTITY "
                SqlCommand.CommandText = SqlQuery
                AdjustmentType.Id = CType(SqlCommand.ExecuteScalar, Integer)
            Else
                ' The stored name decides whether a name check is needed. An Id with no row makes
                ' ExecuteScalar return Nothing, GetMonetaryAdjustmentTypeName's ToString then
                ' throws, and the transaction rolls back.
                MonetaryAdjustmentTypeName = GetMonetaryAdjustmentTypeName(AdjustmentType, SqlCommand)

                'Verificar nombre
                'si son iguales no hay que cmbiar el nombre
                If (MonetaryAdjustmentTypeName.ToUpper = AdjustmentType.Name.Trim.ToUpper) Then

                Else
                    ' The check is skipped when the name is unchanged because
                    ' IsAdjustmentNameDefined does not exclude the row being edited and would find
                    ' the type's own row. The comparison trims and upper-cases the new name but
                    ' only upper-cases the stored one, so stored 'Freight' and new ' freight '
                    ' count as unchanged.
                    IsDefinedName = IsAdjustmentNameDefined(AdjustmentType, SqlCommand)
                    If IsDefinedName Then
                        Throw New ArgumentException("Name: '" & AdjustmentType.Name.Trim & "' is defined in other Monetary Adjustment Type ")
                    End If
                End If


                SqlQuery = " UPDATE tblMonetaryAdjustmentTypes SET " & _
                           " Name = " & FormatSQLString(AdjustmentType.Name) & "," & _
                           " ApplicationMode = " & CInt(AdjustmentType.ApplicationMode).ToString() & "," & _
                           " Value = " & AdjustmentType.Value.ToString & "," & _
                           " Code = " & FormatSQLString(AdjustmentType.Code) & "," & _
                           " Comments = " & FormatSQLString(AdjustmentType.Comments) & _
                           " WHERE MonetaryAdjustmentTypeId = " & AdjustmentType.Id.ToString

                SqlCommand.CommandText = SqlQuery
                SqlCommand.ExecuteNonQuery()

            End If
            ' Commit happens only after the insert or update has succeeded; the Catch rolls back
            ' any partial work before rethrowing.
            SqlTransaction.Commit()
            Return True
        Catch ex As Exception
            SqlTransaction.Rollback()
            Throw ex
        Finally
            SqlConnection.Close()
            SqlTransaction.Dispose()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same insert-or-update flow and name rules as SaveMonetaryAdjustmentType, plus the category
    ''' link and the per-code-type codes, all in one transaction, so a failing code row also undoes
    ''' the type change. Returns the caller's own AdjustmentType object, with Id filled in after an
    ''' insert.
    ''' </summary>
    Function SaveMonetaryAdjustmentTypeAndCodes(ByVal AdjustmentType As AdjustmentType, ByVal dtMonetaryAdjustmentTypesCodes As DataTable) As AdjustmentType
        Dim SqlQuery As String = ""
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim SqlTransaction As SqlTransaction
        Dim IsDefinedName As Boolean = False
        Dim MonetaryAdjustmentTypeName As String
        SqlConnection.Open()
        SqlTransaction = SqlConnection.BeginTransaction
        SqlCommand.Connection = SqlConnection
        SqlCommand.Transaction = SqlTransaction
        Try
            If AdjustmentType.Id = -1 Then
                IsDefinedName = IsAdjustmentNameDefined(AdjustmentType, SqlCommand)
                If IsDefinedName Then
                    Throw New ArgumentException("'" & AdjustmentType.Name.Trim & "' Monetary Adjustment Type is already define ")
                End If
                SqlQuery = " INSERT INTO tblMonetaryAdjustmentTypes (Name,ApplicationMode,Value,Comments,Code,MonetaryAdjustmentCategoryId)" & _
                                 " VALUES " & _
                                 "(" & FormatSQLString(AdjustmentType.Name) & "," & _
                                        CInt(AdjustmentType.ApplicationMode).ToString() & "," & _
                                        AdjustmentType.Value.ToString & "," & _
                                       FormatSQLString(AdjustmentType.Comments) & "," & _
                                       FormatSQLString(AdjustmentType.Code) & ","
                ' A missing category writes NULL into MonetaryAdjustmentCategoryId; otherwise the
                ' category's Id is used.
                If Not AdjustmentType.MonetaryAdjustmentCategory Is Nothing Then
                    SqlQuery &= AdjustmentType.MonetaryAdjustmentCategory.Id.ToString & ")"
                Else
                    SqlQuery &= "NULL )"
                End If

                SqlCommand.CommandText = SqlQuery
                SqlCommand.ExecuteNonQuery()
                SqlQuery = "SELECT  @@IDENTITY "
                SqlCommand.CommandText = SqlQuery
                AdjustmentType.Id = CType(SqlCommand.ExecuteScalar, Integer)
            Else
                MonetaryAdjustmentTypeName = GetMonetaryAdjustmentTypeName(AdjustmentType, SqlCommand)

                'Verificar nombre
                'si son iguales no hay que cmbiar el nombre
                If (MonetaryAdjustmentTypeName.ToUpper = AdjustmentType.Name.Trim.ToUpper) Then

                Else
                    IsDefinedName = IsAdjustmentNameDefined(AdjustmentType, SqlCommand)
                    If IsDefinedName Then
                        Throw New ArgumentException("Name: '" & AdjustmentType.Name.Trim & "' is defined in other Monetary Adjustment Type ")
                    End If
                End If


                SqlQuery = " UPDATE tblMonetaryAdjustmentTypes SET " &
                           " Name = " & FormatSQLString(AdjustmentType.Name) & "," &
                           " ApplicationMode = " & CInt(AdjustmentType.ApplicationMode).ToString() & "," &
                           " Value = " & AdjustmentType.Value.ToString & "," &
                           " Code = " & FormatSQLString(AdjustmentType.Code) & "," &
                           " Comments = " & FormatSQLString(AdjustmentType.Comments) & ","
                ' The update writes the category link the same way, so setting
                ' MonetaryAdjustmentCategory to Nothing clears an existing link.
                If Not AdjustmentType.MonetaryAdjustmentCategory Is Nothing Then
                    SqlQuery &= " MonetaryAdjustmentCategoryId = " & AdjustmentType.MonetaryAdjustmentCategory.Id.ToString()
                Else
                    SqlQuery &= " MonetaryAdjustmentCategoryId = NULL "
                End If
                SqlQuery &= " WHERE MonetaryAdjustmentTypeId = " & AdjustmentType.Id.ToString

                SqlCommand.CommandText = SqlQuery
                SqlCommand.ExecuteNonQuery()

            End If

            'Actualizar la tabla de códigos relacionados con el tipo de Ajuste
            For Each Dr As DataRow In dtMonetaryAdjustmentTypesCodes.Rows
                ' Rows have the shape built by GetMonetaryAdjustmentTypesCodesDataTable: a NULL
                ' MonetaryAdjustmentTypesCodeId means no stored code yet and becomes an INSERT for
                ' this type, otherwise the row for this type and CodeTypeId is updated. An empty
                ' table saves only the type; a table passed as Nothing throws here, after the type
                ' statement ran, and the whole transaction rolls back.
                If Dr("MonetaryAdjustmentTypesCodeId") Is DBNull.Value Then
                    SqlCommand.CommandText = "INSERT INTO tblMonetaryAdjustmentTypesCodes (MonetaryAdjustmentTypeId, CodeTypeId, Code) VALUES (" & AdjustmentType.Id.ToString & "," & Dr("CodeTypeId").ToString & "," & FormatSQLString(Dr("Code")) & ")"
                Else
                    ' The update is matched on type and CodeTypeId, not on
                    ' MonetaryAdjustmentTypesCodeId, so setting CodeTypeId to its own value keeps
                    ' the match and only Code actually changes.
                    SqlCommand.CommandText = "UPDATE tblMonetaryAdjustmentTypesCodes SET CodeTypeId = " & Dr("CodeTypeId").ToString & ",Code = " & FormatSQLString(Dr("Code")) & " WHERE MonetaryAdjustmentTypeId = " & AdjustmentType.Id.ToString & " AND CodeTypeId = " & Dr("CodeTypeId").ToString
                End If
                SqlCommand.ExecuteNonQuery()
            Next


            SqlTransaction.Commit()
        Catch ex As Exception
            SqlTransaction.Rollback()
            Throw ex
        Finally
            SqlConnection.Close()
            SqlTransaction.Dispose()
            SqlCommand.Dispose()
            SqlConnection.Dispose()


        End Try

        Return AdjustmentType

    End Function


    ''' <summary>
    ''' Runs on the caller's command, and so inside its transaction, replacing its CommandText.
    ''' ExecuteScalar returns the first column of the first row with that name, or Nothing when none
    ''' exists; VB's loose comparison treats Nothing as equal to 0, so no match gives False.
    ''' </summary>
    Public Function IsAdjustmentNameDefined(ByVal MonetaryAdjustmentType As AdjustmentType, ByRef Command As SqlCommand) As Boolean
        Dim Result As Boolean = False
        Dim SqlQuery As String = ""
        SqlQuery = "SELECT * FROM tblMonetaryAdjustmentTypes WHERE Name = " & FormatSQLString(MonetaryAdjustmentType.Name)
        Command.CommandText = SqlQuery
        If (Command.ExecuteScalar = 0) Then
            Result = False
        Else
            Result = True
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Returns the stored name through the caller's command and transaction; an Id with no row
    ''' gives Nothing from ExecuteScalar, and ToString then throws NullReferenceException.
    ''' </summary>
    Public Function GetMonetaryAdjustmentTypeName(ByVal MonetaryAdjustmentType As AdjustmentType, ByRef Command As SqlCommand) As String
        Dim SqlQuery As String = ""
        SqlQuery = "SELECT NAME FROM tblMonetaryAdjustmentTypes WHERE MonetaryAdjustmentTypeId = " & FormatSQLString(MonetaryAdjustmentType.Id)
        Command.CommandText = SqlQuery
        Return Command.ExecuteScalar.ToString
    End Function

    ''' <summary>
    ''' Category counterpart of GetMonetaryAdjustmentTypeName with the same command sharing and the
    ''' same NullReferenceException when the id has no row.
    ''' </summary>
    Public Function GetMonetaryAdjustmentCategoryName(ByVal MonetaryAdjustmentCategory As AdjustmentCategory, ByRef Command As SqlCommand) As String
        Dim SqlQuery As String = ""
        SqlQuery = "SELECT NAME FROM tblMonetaryAdjustmentCategories WHERE MonetaryAdjustmentCategoryId = " & FormatSQLString(MonetaryAdjustmentCategory.Id)
        Command.CommandText = SqlQuery
        Return Command.ExecuteScalar.ToString
    End Function

    ''' <summary>
    ''' Shared by GetAdjustmentTypes, GetAdjustmentType and GetMonetaryAdjustmentTypes, which select
    ''' different columns; in GetMonetaryAdjustmentTypes, Value and ApplicationMode come from
    ''' tblSupplyChainRoutesAdjustments, so there they hold the route's own figures rather than the
    ''' type's defaults.
    ''' </summary>
    Public Function LoadAdjustmentType(ByVal DataReader As IDataReader) As AdjustmentType
        Dim AdjustmentType As New AdjustmentType

        AdjustmentType.Id = CType(Cast(DataReader("MonetaryAdjustmentTypeId"), TypeCode.Int32), Integer)
        AdjustmentType.ApplicationMode = CType(Cast(DataReader("ApplicationMode"), TypeCode.Int32), Integer)
        AdjustmentType.Name = CType(Cast(DataReader("Name"), TypeCode.String), String)
        AdjustmentType.Value = CType(Cast(DataReader("Value"), TypeCode.Decimal), Decimal)
        AdjustmentType.Comments = CType(Cast(DataReader("Comments"), TypeCode.String), String)
        AdjustmentType.Code = CType(Cast(DataReader("Code"), TypeCode.String), String)


        ' A linked category is loaded through GetMonetaryAdjustmentCategory on a separate
        ' connection for every row; a NULL link leaves MonetaryAdjustmentCategory unset.
        If Not DataReader("MonetaryAdjustmentCategoryId") Is DBNull.Value Then
            AdjustmentType.MonetaryAdjustmentCategory = Me.GetMonetaryAdjustmentCategory(CType(Cast(DataReader("MonetaryAdjustmentCategoryId"), TypeCode.Int32), Integer))
        End If

        ' When the query has no SequenceNumber column, the reader's indexer throws on the unknown
        ' name, the empty Catch ignores it, and SequenceNumber keeps its default;
        ' GetMonetaryAdjustmentTypes selects it explicitly from tblSupplyChainRoutesAdjustments.
        Try
            AdjustmentType.SequenceNumber = CType(Cast(DataReader("SequenceNumber"), TypeCode.Int32), Integer)
        Catch ex As Exception

        End Try
        Return AdjustmentType
    End Function


    Public Function GetAdjustmentTypes(ByVal SearchText As String,
                                 ByVal SortBy As String,
                                 ByVal SortMode As String) As List(Of AdjustmentType)
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SqlQuery As String
        Dim List As New List(Of AdjustmentType)
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        If SearchText = "" Then
            SqlQuery = " SELECT * FROM tblMonetaryAdjustmentTypes"
            SqlQuery &= BuildOrderByClause(SortBy, SortMode)
        Else
            SqlQuery = " SELECT * FROM tblMonetaryAdjustmentTypes WHERE  "
            SqlQuery &= "("
            SqlQuery &= " Name LIKE '%' + @SearchText + '%'"
            SqlQuery &= ")"
            SqlQuery &= BuildOrderByClause(SortBy, SortMode)
            SqlCommand.Parameters.AddWithValue("@SearchText", SearchText)
        End If
        SqlCommand.CommandText = SqlQuery
        Try
            DataReader = SqlCommand.ExecuteReader
            While DataReader.Read
                List.Add(LoadAdjustmentType(DataReader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return List
    End Function

    ''' <summary>
    ''' Refuses to delete a type referenced by any shipment adjustment and returns False; otherwise
    ''' deletes it and returns True. The reference test relies on ExecuteScalar returning Nothing,
    ''' equal to 0 under VB comparison, when no row matches; no transaction spans the check and the
    ''' delete.
    ''' </summary>
    Function DeleteAdjustmentType(ByVal Id As Integer) As Boolean
        Dim sqlQuery As String = ""
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim Result As Boolean = False
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        Try
            sqlQuery = "SELECT * FROM tblFlowerOrderShipmentsMonetaryAdjustments WHERE MonetaryAdjustmentTypeId = " & Id.ToString
            SqlCommand.CommandText = sqlQuery
            If (SqlCommand.ExecuteScalar = 0) Then
                sqlQuery = " DELETE tblMonetaryAdjustmentTypes WHERE MonetaryAdjustmentTypeId = " & Id.ToString
                SqlCommand.CommandText = sqlQuery
                SqlCommand.ExecuteNonQuery()
                Result = True
            Else
                Result = False
            End If
        Catch ex As Exception
            Throw ex
        Finally
            SqlConnection.Close()
            SqlCommand.Dispose()
        End Try
        Return Result
    End Function


    ''' <summary>
    ''' Day of the year counted from 1: the day difference from January 1 of the same year plus one,
    ''' so January 1 gives 1, February 1 gives 32, and December 31 gives 365, or 366 in a leap year.
    ''' The week arguments to DateDiff have no effect on a Day interval.
    ''' </summary>
    Function GetJulianDay(ByVal PullDate As Date) As Integer
        Dim BeginningDate As Date
        Dim EndingDate As Date
        Dim JulianDay As Integer
        BeginningDate = DateSerial(Year(PullDate), 1, 1)
        EndingDate = PullDate
        JulianDay = CInt(DateDiff(DateInterval.Day, BeginningDate, EndingDate, _
                            FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) + 1

        Return JulianDay
    End Function

    ''' <summary>
    ''' Weeks are matched on YearFrom only, so a week that starts in one year and ends in the next
    ''' is listed under its starting year.
    ''' </summary>
    Function GetCalendarWeeksByYear(ByVal Year As Integer) As List(Of CalendarWeek)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim DataList As New List(Of CalendarWeek)
        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblWeeklyCalendar WHERE YearFrom = " & Year.ToString
        Try
            DataReader = Command.ExecuteReader()
            Do While DataReader.Read
                DataList.Add(LoadCalendarWeek(DataReader))
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()

        End Try
        Return DataList
    End Function


    ''' <summary>
    ''' Narrows the year's weeks to those whose BaseSeasonId equals SeasonId; weeks with a NULL
    ''' season never match, including for SeasonId -1, the value LoadCalendarWeek uses to mean no
    ''' season.
    ''' </summary>
    Function GetCalendarWeeks(ByVal Year As Integer, ByVal SeasonId As Integer) As List(Of CalendarWeek)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim DataList As New List(Of CalendarWeek)
        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "  SELECT * FROM tblWeeklyCalendar"
        Command.CommandText &= " WHERE YearFrom = " & Year.ToString & " AND BaseSeasonId=" & SeasonId.ToString
        Try
            DataReader = Command.ExecuteReader()
            Do While DataReader.Read
                DataList.Add(LoadCalendarWeek(DataReader))
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()

            End If
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
        Return DataList
    End Function

    ''' <summary>
    ''' Returns the whole weekly calendar without ordering.
    ''' </summary>
    Function GetCalendarWeeks() As List(Of CalendarWeek)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim DataList As New List(Of CalendarWeek)
        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblWeeklyCalendar "
        Try
            DataReader = Command.ExecuteReader()
            Do While DataReader.Read
                DataList.Add(LoadCalendarWeek(DataReader))
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()

            End If
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
        Return DataList
    End Function

    ''' <summary>
    ''' Returns a two-element list: the lowest YearFrom, then the highest YearTo. The aggregate
    ''' always yields exactly one row; on an empty table both values are NULL, CType to Integer
    ''' throws, and the exception propagates. Uses the inherited connectionString member rather than
    ''' ConnString.
    ''' </summary>
    Function GetYearsProductAllocation() As List(Of Integer)
        Dim SqlCommand As New SqlCommand
        Dim SqlDataReader As SqlDataReader = Nothing
        Dim QueryString As String
        Dim YearsList As New List(Of Integer)
        SqlCommand.Connection = New SqlConnection(connectionString)
        QueryString = " SELECT MIN(YearFrom) AS MinYear, MAX(YearTo) AS MaxYear FROM tblWeeklyCalendar "
        SqlCommand.CommandText = QueryString
        Try
            SqlCommand.Connection.Open()
            SqlDataReader = SqlCommand.ExecuteReader
            Do While SqlDataReader.Read
                YearsList.Add(CType(SqlDataReader.Item("MinYear"), Integer))
                YearsList.Add(CType(SqlDataReader.Item("MaxYear"), Integer))
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If Not SqlDataReader Is Nothing AndAlso Not SqlDataReader.IsClosed Then
                SqlDataReader.Close()
            End If

            SqlCommand.Connection.Close()
            SqlCommand.Connection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return YearsList
    End Function


    Function GetCalendarWeeks(ByVal ListWeekIds As List(Of Integer)) As List(Of CalendarWeek)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim DataList As New List(Of CalendarWeek)
        Dim WeekIds As String = ""

        ' Builds the IN list from the ids, so {3, 7, 9} becomes '3,7,9' once TrimEnd removes the
        ' trailing comma. An empty list leaves 'IN ()', which SQL Server rejects, so at least one
        ' id is required; a list passed as Nothing throws here.
        For Each item As Integer In ListWeekIds
            WeekIds &= item.ToString & ","
        Next

        WeekIds = WeekIds.TrimEnd(","c)

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblWeeklyCalendar WHERE WeekId IN (" & WeekIds & ")"
        Try
            DataReader = Command.ExecuteReader()
            Do While DataReader.Read
                DataList.Add(LoadCalendarWeek(DataReader))
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()

            End If
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
        Return DataList
    End Function

    ''' <summary>
    ''' Finds the week whose DateFrom to DateTo range contains the date at midnight; the 'yyyyMMdd'
    ''' format drops the time of WeekDate and ' 00:00' is appended. No covering week gives Nothing,
    ''' and if ranges overlap, the first row returned wins.
    ''' </summary>
    Function GetCalendarWeekByDate(ByVal WeekDate As Date) As CalendarWeek
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim CalendarWeek As CalendarWeek = Nothing
        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblWeeklyCalendar WHERE DateFrom <= '" & _
                        WeekDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'" & _
                        " AND DateTo>='" & WeekDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "
        Try
            DataReader = Command.ExecuteReader()
            If DataReader.Read Then
                CalendarWeek = LoadCalendarWeek(DataReader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
        Return CalendarWeek
    End Function

    ''' <summary>
    ''' Looks up a week by its WeeklyCalendarId key; Nothing when the id has no row.
    ''' </summary>
    Function GetCalendarWeek(ByVal WeeklyCalendarId As Integer) As CalendarWeek
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim CalendarWeek As CalendarWeek = Nothing
        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblWeeklyCalendar WHERE WeeklyCalendarId = " & WeeklyCalendarId.ToString
        Try
            DataReader = Command.ExecuteReader()
            If DataReader.Read Then
                CalendarWeek = LoadCalendarWeek(DataReader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()

            End If
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
        Return CalendarWeek
    End Function

    ''' <summary>
    ''' Sets or clears the season of several weeks in one UPDATE. SeasonId -2 clears BaseSeasonId to
    ''' NULL; any other value, including -1, is written as given. Returns True once the statement
    ''' has run, even if no week matched.
    ''' </summary>
    Function UpdateCalendarSeasonWeek(ByVal WeeklyCalendarIds As String, ByVal SeasonId As Integer) As Boolean
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim IsUpdated As Boolean = False
        Try
            Connection.Open()
            Command.Connection = Connection
            If SeasonId = -2 Then
                Command.CommandText = " UPDATE  tblWeeklyCalendar SET BaseSeasonId = NULL "
            Else
                Command.CommandText = " UPDATE  tblWeeklyCalendar SET BaseSeasonId = " & FormatSQLString(SeasonId)
            End If
            Dim Ids As New List(Of String)
            ' Each comma-separated part is parsed as an integer and re-joined, so ' 4, 5 ,6'
            ' becomes '4,5,6'; an empty string or any non-numeric part throws FormatException
            ' before the UPDATE is executed.
            For Each Part As String In WeeklyCalendarIds.Split(","c)
                Ids.Add(Integer.Parse(Part.Trim).ToString)
            Next
            Command.CommandText &= " WHERE   WeeklyCalendarId IN (" & String.Join(",", Ids.ToArray()) & ")"
            Command.ExecuteNonQuery()
            IsUpdated = True
        Catch ex As Exception
            Throw ex
        Finally
            If Connection.State = ConnectionState.Open Then Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return IsUpdated
    End Function

    ''' <summary>
    ''' WeekId feeds Week and YearFrom feeds Year. A NULL BaseSeasonId becomes -1, meaning no
    ''' season, which differs from the -2 that UpdateCalendarSeasonWeek takes to clear a season.
    ''' </summary>
    Protected Function LoadCalendarWeek(ByVal DataReader As IDataReader) As CalendarWeek
        Dim CalendarWeek As New CalendarWeek
        CalendarWeek.Id = Cast(DataReader("WeeklyCalendarId"), TypeCode.Int32)
        CalendarWeek.Year = Cast(DataReader("YearFrom"), TypeCode.Int32)
        CalendarWeek.Week = Cast(DataReader("WeekId"), TypeCode.Int32)
        CalendarWeek.StartDate = Cast(DataReader("DateFrom"), TypeCode.DateTime)
        CalendarWeek.EndDate = Cast(DataReader("DateTo"), TypeCode.DateTime)
        CalendarWeek.CreationDate = Cast(DataReader("DateCreated"), TypeCode.DateTime)
        If DataReader("BaseSeasonId") Is DBNull.Value Then
            CalendarWeek.SeasonId = -1
        Else
            CalendarWeek.SeasonId = CType(DataReader("BaseSeasonId"), Integer)
        End If

        CalendarWeek.AllocationReleased = Cast(DataReader("AllocationReleased"), TypeCode.Boolean)

        Return CalendarWeek
    End Function

    ''' <summary>
    ''' One ItemList per distinct YearFrom, newest year first; only Id is set, so Name keeps the
    ''' value a new ItemList starts with. Like GetYearsProductAllocation, it uses connectionString.
    ''' </summary>
    Function GetWeeklyYearsCalendar() As List(Of ItemList)

        Dim SqlCommand As New SqlCommand
        Dim SqlDataReader As SqlDataReader = Nothing
        Dim QueryString As String
        Dim YearsList As New List(Of ItemList)

        SqlCommand.Connection = New SqlConnection(connectionString)

        QueryString = " SELECT DISTINCT YearFrom" & _
                      " FROM tblWeeklyCalendar" & _
                      " ORDER BY YearFrom" & " DESC"

        SqlCommand.CommandText = QueryString
        Try
            SqlCommand.Connection.Open()
            SqlDataReader = SqlCommand.ExecuteReader
            Dim Year As ItemList
            Do While SqlDataReader.Read
                Year = New ItemList
                Year.Id = CType(SqlDataReader.Item("YearFrom"), Integer)
                YearsList.Add(Year)
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If Not SqlDataReader Is Nothing AndAlso Not SqlDataReader.IsClosed Then
                SqlDataReader.Close()
            End If

            SqlCommand.Connection.Close()
            SqlCommand.Connection.Dispose()
            SqlCommand.Dispose()
        End Try

        Return YearsList
    End Function

    Function GetSupplyChainRoutesDataTable(ByVal SearchText As Object,
                                        ByVal SortBy As Object,
                                        ByVal SortMode As Object) As DataTable
        Dim SqlQuery As String
        Dim DataTable As DataTable

        If SearchText = "" Then
            SqlQuery = " SELECT * FROM tblSupplyChainRoutes"
            SqlQuery &= BuildOrderByClause(Convert.ToString(SortBy), Convert.ToString(SortMode))
            DataTable = Me.GetDataTable(SqlQuery)
        Else
            SqlQuery = " SELECT * FROM tblSupplyChainRoutes WHERE  "
            SqlQuery &= "("
            SqlQuery &= " Name LIKE '%' + @SearchText + '%'"
            SqlQuery &= ")"
            SqlQuery &= BuildOrderByClause(Convert.ToString(SortBy), Convert.ToString(SortMode))
            DataTable = GetSearchDataTable(SqlQuery, Convert.ToString(SearchText))
        End If

        Return DataTable
    End Function

    ''' <summary>
    ''' Returns an ORDER BY on one column, or an empty string when SortBy is Nothing or blank.
    ''' Brackets around the name are removed first so QuoteIdentifier does not wrap them twice;
    ''' QuoteIdentifier then brackets the name and doubles any ']' inside. Direction is DESC only
    ''' for 'desc' in any letter case, otherwise ASC. Example: '[Name]' with 'Desc' gives ' ORDER BY
    ''' [Name] DESC'; 'Code' with Nothing gives ' ORDER BY [Code] ASC'.
    ''' </summary>
    Private Function BuildOrderByClause(ByVal SortBy As String, ByVal SortMode As String) As String
        Dim Builder As New SqlCommandBuilder
        Dim Column As String = If(SortBy, String.Empty).Trim
        If Column.StartsWith("[") AndAlso Column.EndsWith("]") Then
            Column = Builder.UnquoteIdentifier(Column)
        End If
        If Column.Length = 0 Then Return String.Empty
        Dim Direction As String = If(String.Equals(If(SortMode, String.Empty).Trim, "DESC", StringComparison.OrdinalIgnoreCase), "DESC", "ASC")
        Return " ORDER BY " & Builder.QuoteIdentifier(Column) & " " & Direction
    End Function

    Private Function GetSearchDataTable(ByVal SqlQuery As String, ByVal SearchText As String) As DataTable
        Dim DataTable As New DataTable
        Using Connection As New SqlConnection(Me.ConnString)
            Using Command As New SqlCommand(SqlQuery, Connection)
                Command.Parameters.AddWithValue("@SearchText", If(SearchText, String.Empty))
                Using Adapter As New SqlDataAdapter(Command)
                    Adapter.Fill(DataTable)
                End Using
            End Using
        End Using
        Return DataTable
    End Function

    ''' <summary>
    ''' Returns every supply-chain route row, unordered and unfiltered.
    ''' </summary>
    Function GetSupplyChainRoutesDataTable() As DataTable
        Dim SqlQuery As String

        SqlQuery = " SELECT * FROM tblSupplyChainRoutes"


        Return Me.GetDataTable(SqlQuery)
    End Function

    ''' <summary>
    ''' Returns Nothing when the id has no row; a found type also loads its category through
    ''' LoadAdjustmentType.
    ''' </summary>
    Function GetAdjustmentType(ByVal Id As Integer) As AdjustmentType
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SqlQuery As String
        Dim AdjustmentType As New AdjustmentType
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        SqlQuery = " SELECT tblMonetaryAdjustmentTypes.* FROM tblMonetaryAdjustmentTypes"
        SqlQuery &= " WHERE MonetaryAdjustmentTypeId = " & Id.ToString
        SqlCommand.CommandText = SqlQuery
        Try
            DataReader = SqlCommand.ExecuteReader
            If DataReader.Read Then
                AdjustmentType = LoadAdjustmentType(DataReader)
            Else
                AdjustmentType = Nothing
            End If
        Catch ex As Exception
            AdjustmentType = Nothing
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return AdjustmentType
    End Function

    ''' <summary>
    ''' Takes the first row of tblSupplyChainRoutesMonetaryAdjustments for the type, or Nothing;
    ''' mapping that row triggers the nested lookups of LoadSupplyChainRoutesMonetaryAdjustment.
    ''' </summary>
    Function GetSupplyChainRoutesMonetaryAdjustment(ByVal MonetaryAdjustmentTypeId As Integer) _
                As SupplyChainRoutesAdjustment
        Dim SupplyChainRoutesMonetaryAdjustment As New SupplyChainRoutesAdjustment
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SqlQuery As String
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        SqlQuery = " SELECT * FROM tblSupplyChainRoutesMonetaryAdjustments"
        SqlQuery &= " WHERE MonetaryAdjustmentTypeId = " & MonetaryAdjustmentTypeId.ToString
        SqlCommand.CommandText = SqlQuery
        Try
            DataReader = SqlCommand.ExecuteReader
            If DataReader.Read Then
                SupplyChainRoutesMonetaryAdjustment = LoadSupplyChainRoutesMonetaryAdjustment(DataReader)
            Else
                SupplyChainRoutesMonetaryAdjustment = Nothing
            End If
        Catch ex As Exception
            SupplyChainRoutesMonetaryAdjustment = Nothing
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return SupplyChainRoutesMonetaryAdjustment
    End Function

    ''' <summary>
    ''' Loads every route adjustment without ordering; each row costs further connections, one for
    ''' its adjustment type, one for its route, and one more when the type has a category.
    ''' </summary>
    Function GetSupplyChainRoutesMonetaryAdjustments() _
                              As List(Of SupplyChainRoutesAdjustment)
        Dim SupplyChainRoutesMonetaryAdjustment As New SupplyChainRoutesAdjustment
        Dim SupplyChainRoutesAdjustmentList As New List(Of SupplyChainRoutesAdjustment)
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SqlQuery As String
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        SqlQuery = " SELECT * FROM tblSupplyChainRoutesAdjustments"
        SqlCommand.CommandText = SqlQuery
        Try
            DataReader = SqlCommand.ExecuteReader
            Do While DataReader.Read
                SupplyChainRoutesMonetaryAdjustment = LoadSupplyChainRoutesMonetaryAdjustment(DataReader)
                SupplyChainRoutesAdjustmentList.Add(SupplyChainRoutesMonetaryAdjustment)
            Loop
        Catch ex As Exception
            SupplyChainRoutesMonetaryAdjustment = Nothing
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return SupplyChainRoutesAdjustmentList
    End Function
    ''' <summary>
    ''' Reads the columns of tblSupplyChainRoutesAdjustments. AdjustmentTypeId and
    ''' SupplyChainRouteId are resolved to full objects through GetAdjustmentType and
    ''' GetSupplyChainRoute, each of which returns Nothing when the id has no row. VendorId and
    ''' BusinessType are read through Cast with its extra True argument and stored as a nullable
    ''' integer and a string.
    ''' </summary>
    Function LoadSupplyChainRoutesMonetaryAdjustment(ByVal DataReader As IDataReader) As SupplyChainRoutesAdjustment
        Dim SupplyChainRoutesMonetaryAdjustment As New SupplyChainRoutesAdjustment
        SupplyChainRoutesMonetaryAdjustment.Id = Cast(DataReader.Item("SupplyChainRouteAdjustmentId"), TypeCode.Int32)
        SupplyChainRoutesMonetaryAdjustment.SupplyChainRoute.Id = Cast(DataReader.Item("SupplyChainRouteId"), TypeCode.Int32)
        SupplyChainRoutesMonetaryAdjustment.AdjustmentType = GetAdjustmentType(Cast(DataReader.Item("AdjustmentTypeId"), TypeCode.Int32))
        SupplyChainRoutesMonetaryAdjustment.ApplicationMode.Id = Cast(DataReader.Item("ApplicationMode"), TypeCode.Int32)
        SupplyChainRoutesMonetaryAdjustment.Value = Cast(DataReader.Item("Value"), TypeCode.Decimal)
        SupplyChainRoutesMonetaryAdjustment.SupplyChainRoute = GetSupplyChainRoute(Cast(DataReader.Item("SupplyChainRouteId"), TypeCode.Int32))
        SupplyChainRoutesMonetaryAdjustment.VendorId = CType(Cast(DataReader.Item("VendorId"), TypeCode.Int32, True), Nullable(Of Integer))
        SupplyChainRoutesMonetaryAdjustment.BusinessType = CType(Cast(DataReader.Item("BusinessType"), TypeCode.String, True), String)
        Return SupplyChainRoutesMonetaryAdjustment
    End Function

    ''' <summary>
    ''' Returns Nothing when the route id has no row; otherwise the row mapped by
    ''' LoadSupplyChainRoute.
    ''' </summary>
    Function GetSupplyChainRoute(ByVal SupplyChainRouteId As Integer) As SupplyChainRoute
        Dim SupplyChainRoute As New SupplyChainRoute
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SqlQuery As String
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        SqlQuery = " SELECT * FROM tblSupplyChainRoutes "
        SqlQuery &= " WHERE SupplyChainRouteId  = " & SupplyChainRouteId.ToString
        SqlCommand.CommandText = SqlQuery
        Try
            DataReader = SqlCommand.ExecuteReader
            If DataReader.Read Then
                SupplyChainRoute = LoadSupplyChainRoute(DataReader)
            Else
                SupplyChainRoute = Nothing
            End If
        Catch ex As Exception
            SupplyChainRoute = Nothing
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return SupplyChainRoute
    End Function

    ''' <summary>
    ''' Returns all routes sorted by name; LoadSupplyChainRoute opens no extra connection, so this
    ''' costs one query in total.
    ''' </summary>
    Function GetSupplyChainRoutes() As List(Of SupplyChainRoute)
        Dim SupplyChainRouteList As New List(Of SupplyChainRoute)
        Dim SupplyChainRoute As SupplyChainRoute
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SqlQuery As String
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        SqlQuery = " SELECT * FROM tblSupplyChainRoutes ORDER BY Name ASC "
        SqlCommand.CommandText = SqlQuery
        Try
            DataReader = SqlCommand.ExecuteReader
            Do While DataReader.Read
                SupplyChainRoute = New SupplyChainRoute
                SupplyChainRoute = LoadSupplyChainRoute(DataReader)
                SupplyChainRouteList.Add(SupplyChainRoute)
            Loop
        Catch ex As Exception
            SupplyChainRouteList = Nothing
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return SupplyChainRouteList
    End Function
    ''' <summary>
    ''' DefaultOriginCityId and EstimatedFullBoxCharge are optional: a NULL leaves OriginCityId or
    ''' EstimatedFullBoxCharge without a value, which SaveSupplyChainRouteAdjustment later tests
    ''' with HasValue. CalculationMode is read as an integer and compared elsewhere with
    ''' SupplyChainRouteCalculationMode.Aggregation.
    ''' </summary>
    Function LoadSupplyChainRoute(ByVal DataReader As IDataReader) As SupplyChainRoute
        Dim SupplyChainRoute As New SupplyChainRoute
        SupplyChainRoute.Id = Cast(DataReader.Item("SupplyChainRouteId"), TypeCode.Int32)
        SupplyChainRoute.Name = Cast(DataReader.Item("Name"), TypeCode.String)
        If Not DataReader.Item("DefaultOriginCityId") Is DBNull.Value Then
            SupplyChainRoute.OriginCityId = Cast(DataReader.Item("DefaultOriginCityId"), TypeCode.Int32)
        End If

        If Not DataReader.Item("EstimatedFullBoxCharge") Is DBNull.Value Then
            SupplyChainRoute.EstimatedFullBoxCharge = Cast(DataReader.Item("EstimatedFullBoxCharge"), TypeCode.Decimal)
        End If
        SupplyChainRoute.CalculationMode = CType(Cast(DataReader.Item("CalculationMode"), TypeCode.Int32), Integer)

        Return SupplyChainRoute
    End Function

    ''' <summary>
    ''' Deletes a type, and optionally one route-adjustment row, in one transaction, but only when
    ''' no shipment adjustment references the type; it then returns True. When the type is
    ''' referenced nothing is written, the transaction is disposed without commit, and the method
    ''' returns False.
    ''' </summary>
    Function DeleteMonetaryAdjustmentType(ByVal Id As Integer, ByVal SupplyChainRouteMonetaryAdjustmentId As Nullable(Of Integer)) As Boolean
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim SqlTransaction As SqlTransaction
        Dim SqlQuery As String = ""
        Dim Result As Boolean = False
        SqlConnection.Open()
        SqlTransaction = SqlConnection.BeginTransaction()
        SqlCommand.Connection = SqlConnection
        SqlCommand.Transaction = SqlTransaction
        Try
            SqlQuery = "SELECT * FROM tblFlowerOrderShipmentsMonetaryAdjustments WHERE MonetaryAdjustmentTypeId = " & Id.ToString
            SqlCommand.CommandText = SqlQuery
            If (SqlCommand.ExecuteScalar = 0) Then
                ' The optional route row is deleted before the type so both deletions commit or
                ' roll back together.
                If SupplyChainRouteMonetaryAdjustmentId.HasValue Then
                    SqlQuery = " DELETE tblSupplyChainRoutesMonetaryAdjustments WHERE SupplyChainRouteMonetaryAdjustmentId = " & SupplyChainRouteMonetaryAdjustmentId.ToString
                    SqlCommand.CommandText = SqlQuery
                    SqlCommand.ExecuteNonQuery()
                End If


                SqlQuery = " DELETE tblMonetaryAdjustmentTypes WHERE MonetaryAdjustmentTypeId = " & Id.ToString
                SqlCommand.CommandText = SqlQuery
                SqlCommand.ExecuteNonQuery()
                SqlTransaction.Commit()
                Result = True
            Else
                Result = False
            End If
        Catch ex As Exception
            SqlTransaction.Rollback()
            Throw ex
        Finally
            SqlConnection.Close()
            SqlTransaction.Dispose()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' The RIGHT OUTER JOIN keeps every adjustment type, with route columns NULL when the type has
    ''' no route adjustment. With a route id, the WHERE keeps only types linked to that route; with
    ''' Nothing it keeps only types with no route link, which is how unassigned types are listed.
    ''' </summary>
    Function GetMonetaryAdjustmentTypesDataTable(ByVal SupplyChainRouteId As Nullable(Of Integer)) As DataTable
        Dim SqlQuery As String

        SqlQuery = "SELECT tblMonetaryAdjustmentTypes.*, tblSupplyChainRoutesAdjustments.SupplyChainRouteId, "
        SqlQuery &= " tblSupplyChainRoutes.Name AS SupplyChainRouteName "
        SqlQuery &= " FROM tblSupplyChainRoutes INNER JOIN "
        SqlQuery &= " tblSupplyChainRoutesAdjustments ON "
        SqlQuery &= " tblSupplyChainRoutes.SupplyChainRouteId = tblSupplyChainRoutesAdjustments.SupplyChainRouteId RIGHT OUTER JOIN "
        SqlQuery &= " tblMonetaryAdjustmentTypes ON "
        SqlQuery &= " tblSupplyChainRoutesAdjustments.AdjustmentTypeId = tblMonetaryAdjustmentTypes.MonetaryAdjustmentTypeId "
        If SupplyChainRouteId.HasValue Then
            SqlQuery &= " WHERE tblSupplyChainRoutesAdjustments.SupplyChainRouteId = " & SupplyChainRouteId.ToString
        Else
            SqlQuery &= " WHERE tblSupplyChainRoutesAdjustments.SupplyChainRouteId IS NULL"
        End If

        Return Me.GetDataTable(SqlQuery)
    End Function

    ''' <summary>
    ''' Returns every adjustment type row with no join or filter.
    ''' </summary>
    Function GetMonetaryAdjustmentTypesDataTable() As DataTable
        Dim SqlQuery As String

        SqlQuery = "SELECT * From tblMonetaryAdjustmentTypes "

        Return Me.GetDataTable(SqlQuery)
    End Function

    ''' <summary>
    ''' Returns the route-adjustment columns for one route and type pair; MonetaryAdjustmentId is
    ''' used only when SupplyChainRouteId has a value. Without a route id, the RIGHT OUTER JOIN and
    ''' IS NULL filter yield one row per unassigned type with every selected column NULL.
    ''' </summary>
    Function GetSupplyChainRoutesMonetaryAdjustmentDataTable(ByVal SupplyChainRouteId As Nullable(Of Integer), _
                                                             ByVal MonetaryAdjustmentId As Nullable(Of Integer)) As DataTable
        Dim SqlQuery As String
        Dim DataTable As DataTable

        SqlQuery = "SELECT  tblSupplyChainRoutesAdjustments.* "
        SqlQuery &= " FROM tblSupplyChainRoutes INNER JOIN "
        SqlQuery &= " tblSupplyChainRoutesAdjustments ON "
        SqlQuery &= " tblSupplyChainRoutes.SupplyChainRouteId = tblSupplyChainRoutesAdjustments.SupplyChainRouteId RIGHT OUTER JOIN "
        SqlQuery &= " tblMonetaryAdjustmentTypes ON "
        SqlQuery &= " tblSupplyChainRoutesAdjustments.AdjustmentTypeId = tblMonetaryAdjustmentTypes.MonetaryAdjustmentTypeId "
        If SupplyChainRouteId.HasValue Then
            SqlQuery &= " WHERE tblSupplyChainRoutesAdjustments.SupplyChainRouteId = " & SupplyChainRouteId.ToString
            SqlQuery &= " AND tblSupplyChainRoutesAdjustments.AdjustmentTypeId = " & MonetaryAdjustmentId.ToString
        Else
            SqlQuery &= " WHERE tblSupplyChainRoutesAdjustments.SupplyChainRouteId IS NULL"
        End If

        DataTable = Me.GetDataTable(SqlQuery)
        Return DataTable
    End Function

    ''' <summary>
    ''' Same join as GetMonetaryAdjustmentTypesDataTable but mapped into AdjustmentType objects,
    ''' with Value, ApplicationMode and SequenceNumber taken from the route adjustment, and ordered
    ''' by SequenceNumber, the numbering DeleteSupplyChainRouteAdjustment keeps without gaps.
    ''' </summary>
    Function GetMonetaryAdjustmentTypes(ByVal SupplyChainRouteId As Nullable(Of Integer)) As List(Of AdjustmentType)
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SqlQuery As String
        Dim List As New List(Of AdjustmentType)
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        SqlQuery = " SELECT tblMonetaryAdjustmentTypes.MonetaryAdjustmentTypeId, tblMonetaryAdjustmentTypes.Name,  " & _
                                    " tblMonetaryAdjustmentTypes.Comments, tblMonetaryAdjustmentTypes.Code, tblSupplyChainRoutesAdjustments.SupplyChainRouteId, " & _
                   " tblSupplyChainRoutes.Name AS SupplyChainRouteName, tblSupplyChainRoutesAdjustments.Value, tblSupplyChainRoutesAdjustments.ApplicationMode, tblMonetaryAdjustmentTypes.MonetaryAdjustmentCategoryId, tblSupplyChainRoutesAdjustments.SequenceNumber "
        SqlQuery &= " FROM tblSupplyChainRoutes INNER JOIN "
        SqlQuery &= " tblSupplyChainRoutesAdjustments ON "
        SqlQuery &= " tblSupplyChainRoutes.SupplyChainRouteId = tblSupplyChainRoutesAdjustments.SupplyChainRouteId RIGHT OUTER JOIN "
        SqlQuery &= " tblMonetaryAdjustmentTypes ON "
        SqlQuery &= " tblSupplyChainRoutesAdjustments.AdjustmentTypeId = tblMonetaryAdjustmentTypes.MonetaryAdjustmentTypeId "
        If SupplyChainRouteId.HasValue Then
            SqlQuery &= " WHERE tblSupplyChainRoutesAdjustments.SupplyChainRouteId = " & SupplyChainRouteId.ToString
        Else
            SqlQuery &= " WHERE tblSupplyChainRoutesAdjustments.SupplyChainRouteId IS NULL"
        End If

        SqlQuery &= " ORDER BY tblSupplyChainRoutesAdjustments.SequenceNumber ASC"

        SqlCommand.CommandText = SqlQuery
        Try
            DataReader = SqlCommand.ExecuteReader
            While DataReader.Read
                List.Add(LoadAdjustmentType(DataReader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return List
    End Function

    ''' <summary>
    ''' Looks up the display name of an application mode by id; errors propagate to the caller.
    ''' </summary>
    Function GetApplicationModeName(ByVal ApplicationModeId As Integer) As String
        Dim ApplicationModeName As String
        Dim SqlQuery As String
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        SqlConnection.Open()
        Try
            Command.Connection = SqlConnection
            Command.CommandType = CommandType.Text
            SqlQuery = "  SELECT Name FROM tblApplicationMode WHERE ApplicationModeId = " & ApplicationModeId.ToString
            Command.CommandText = SqlQuery
            ApplicationModeName = CStr(Command.ExecuteScalar)
        Catch ex As Exception
            Throw ex
        Finally
            SqlConnection.Close()
            Command.Dispose()
            SqlConnection.Dispose()
        End Try
        Return ApplicationModeName
    End Function

    ''' <summary>
    ''' In one transaction, rewrites the route header and then inserts or updates each adjustment in
    ''' the list, so any failure rolls everything back, header included. Adjustments missing from
    ''' the list are left in place; removing one goes through DeleteSupplyChainRouteAdjustment.
    ''' </summary>
    Sub SaveSupplyChainRouteAdjustment(ByVal SupplyChainRoute As SupplyChainRoute, _
                                       ByVal SupplyChainRoutesAdjustments As List(Of SupplyChainRoutesAdjustment))
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim SqlTransaction As SqlTransaction
        Dim SqlQuery As String = ""
        Dim ReturnValue As Long
        Dim VendorCarrierExist As Boolean
        SqlConnection.Open()
        SqlTransaction = SqlConnection.BeginTransaction()
        SqlCommand.Connection = SqlConnection
        SqlCommand.Transaction = SqlTransaction
        Try
            SqlQuery = "UPDATE tblSupplyChainRoutes SET "
            SqlQuery &= "Name = " & FormatSQLString(SupplyChainRoute.Name)
            ' Both optional fields are written explicitly, so an OriginCityId or
            ' EstimatedFullBoxCharge without a value sets the column to NULL rather than keeping
            ' the stored value.
            If SupplyChainRoute.OriginCityId.HasValue Then
                SqlQuery &= ",DefaultOriginCityId = " & FormatSQLString(SupplyChainRoute.OriginCityId)
            Else
                SqlQuery &= ",DefaultOriginCityId = NULL"
            End If

            If SupplyChainRoute.EstimatedFullBoxCharge.HasValue Then
                SqlQuery &= ",EstimatedFullBoxCharge = " & FormatSQLString(SupplyChainRoute.EstimatedFullBoxCharge)
            Else
                SqlQuery &= ",EstimatedFullBoxCharge = NULL"
            End If
            SqlQuery &= ",CalculationMode = " & CInt(SupplyChainRoute.CalculationMode).ToString
            SqlQuery &= " WHERE SupplyChainRouteId = " & SupplyChainRoute.Id.ToString
            SqlCommand.CommandText = SqlQuery
            SqlCommand.ExecuteNonQuery()
            For Each SupplyChainRouteAdjustment As SupplyChainRoutesAdjustment In SupplyChainRoutesAdjustments
                ' The vendor or carrier is checked only when both VendorId and BusinessType are
                ' present; when the referenced row does not exist, VendorId and BusinessType are
                ' written as NULL instead of failing. ExistsVendorsAndCarriers opens its own
                ' connection, outside this transaction.
                If SupplyChainRouteAdjustment.VendorId.HasValue And SupplyChainRouteAdjustment.BusinessType IsNot Nothing Then
                    VendorCarrierExist = ExistsVendorsAndCarriers(SupplyChainRouteAdjustment.VendorId.Value, SupplyChainRouteAdjustment.BusinessType)
                Else
                    VendorCarrierExist = True
                End If

                If SupplyChainRouteAdjustment.Id = -1 Then
                    ' Id -1 marks a new adjustment; its key comes from the inherited GetNextID,
                    ' run on the transactional command, so the INSERT supplies
                    ' SupplyChainRouteAdjustmentId itself.
                    ReturnValue = CType(Me.GetNextID("tblSupplyChainRoutesAdjustments", _
                                                          "SupplyChainRouteAdjustmentId", SqlCommand), Long)

                    SqlQuery = " INSERT INTO tblSupplyChainRoutesAdjustments" & _
                               "(SupplyChainRouteAdjustmentId, SupplyChainRouteId,AdjustmentTypeId,ApplicationMode,Value,VendorId,BusinessType,SequenceNumber) VALUES ("
                    SqlQuery &= FormatSQLString(ReturnValue) & ","
                    SqlQuery &= FormatSQLString(SupplyChainRouteAdjustment.SupplyChainRoute.Id) & ","
                    SqlQuery &= FormatSQLString(SupplyChainRouteAdjustment.AdjustmentType.Id) & ","
                    SqlQuery &= SupplyChainRouteAdjustment.ApplicationMode.Id.ToString & ","
                    SqlQuery &= SupplyChainRouteAdjustment.Value.ToString & ","
                    If VendorCarrierExist Then
                        SqlQuery &= FormatSQLString(SupplyChainRouteAdjustment.VendorId) & ","
                        SqlQuery &= FormatSQLString(SupplyChainRouteAdjustment.BusinessType) & ","
                        ' SequenceNumber is taken from the AdjustmentType object rather than from
                        ' the route adjustment, so the order must be set there before saving.
                        SqlQuery &= SupplyChainRouteAdjustment.AdjustmentType.SequenceNumber.ToString & ")"
                    Else
                        SqlQuery &= "NULL, NUll,"
                        SqlQuery &= SupplyChainRouteAdjustment.AdjustmentType.SequenceNumber.ToString & ")"
                    End If

                    SqlCommand.CommandText = SqlQuery
                    SqlCommand.ExecuteNonQuery()
                Else
                    SqlQuery = " UPDATE tblSupplyChainRoutesAdjustments SET AdjustmentTypeId = " & _
                    FormatSQLString(SupplyChainRouteAdjustment.AdjustmentType.Id)
                    SqlQuery &= ", ApplicationMode = " & SupplyChainRouteAdjustment.ApplicationMode.Id.ToString
                    SqlQuery &= ", Value = " & SupplyChainRouteAdjustment.Value.ToString
                    If VendorCarrierExist Then
                        SqlQuery &= ", VendorId = " & FormatSQLString(SupplyChainRouteAdjustment.VendorId)
                        SqlQuery &= ", BusinessType = " & FormatSQLString(SupplyChainRouteAdjustment.BusinessType)
                        SqlQuery &= ", SequenceNumber = " & SupplyChainRouteAdjustment.AdjustmentType.SequenceNumber.ToString
                    Else
                        SqlQuery &= ", VendorId = NULL"
                        SqlQuery &= ", BusinessType = NULL "
                        SqlQuery &= ", SequenceNumber = " & SupplyChainRouteAdjustment.AdjustmentType.SequenceNumber.ToString
                    End If

                    SqlQuery &= " WHERE SupplyChainRouteAdjustmentId = " & SupplyChainRouteAdjustment.Id.ToString
                    SqlCommand.CommandText = SqlQuery
                    SqlCommand.ExecuteNonQuery()
                End If
            Next
            SqlTransaction.Commit()
        Catch ex As Exception
            SqlTransaction.Rollback()
            Throw ex
        Finally
            SqlConnection.Close()
            SqlTransaction.Dispose()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' BusinessType picks the table by exact, case-sensitive match: 'Vendor' counts tblVendors rows
    ''' and 'Carrier' counts tblCarriers rows with that id. Any other value leaves the query empty,
    ''' and ExecuteScalar then throws InvalidOperationException because no CommandText is set.
    ''' Returns True when the count is above 0.
    ''' </summary>
    Function ExistsVendorsAndCarriers(ByVal VendorId As Integer, ByVal BusinessType As String) As Boolean
        Dim SqlQuery As String = ""
        Dim Result As Boolean = False
        Dim numRegistros As Object
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand

        If BusinessType = "Vendor" Then
            SqlQuery = "SELECT COUNT(*) FROM [dbo].[tblVendors] WHERE VendorId =" & VendorId.ToString
        ElseIf BusinessType = "Carrier" Then
            SqlQuery = " SELECT COUNT(*) FROM [dbo].[tblCarriers] WHERE CarrierId =" & VendorId.ToString
        End If

        Try
            SqlConnection.Open()

            SqlCommand.Connection = SqlConnection

            SqlCommand.CommandText = SqlQuery
            numRegistros = SqlCommand.ExecuteScalar()
            If CInt(numRegistros) > 0 Then Result = True
            Return Result
        Catch ex As Exception
            Throw ex
        Finally
            SqlConnection.Close()
            SqlCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the route's rows for that adjustment type, then renumbers the route's remaining rows
    ''' 1, 2, 3 in their existing SequenceNumber order, all in one transaction; remaining numbers 1,
    ''' 3 and 4 become 1, 2 and 3.
    ''' </summary>
    Sub DeleteSupplyChainRouteAdjustment(ByVal SupplyChainRoutesAdjustment As SupplyChainRoutesAdjustment)
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim SqlTransaction As SqlTransaction
        Dim SqlQuery As String
        Dim SupplyChainRouteId = SupplyChainRoutesAdjustment.SupplyChainRoute.Id
        Dim dt As New DataTable
        SqlConnection.Open()
        SqlTransaction = SqlConnection.BeginTransaction()
        SqlCommand.Connection = SqlConnection
        SqlCommand.Transaction = SqlTransaction
        Try
            SqlQuery = " DELETE FROM tblSupplyChainRoutesAdjustments WHERE SupplyChainRouteId = " & SupplyChainRoutesAdjustment.SupplyChainRoute.Id.ToString
            SqlQuery &= " AND AdjustmentTypeId = " & SupplyChainRoutesAdjustment.AdjustmentType.Id.ToString
            SqlCommand.CommandText = SqlQuery
            SqlCommand.ExecuteNonQuery()

            SqlQuery = " SELECT * FROM tblSupplyChainRoutesAdjustments WHERE SupplyChainRouteId = " & SupplyChainRouteId.ToString
            SqlQuery &= " ORDER BY SequenceNumber ASC "
            ' The inherited GetDataTable is given the command that carries the transaction, so the
            ' read belongs to the same unit of work as the delete.
            dt = Me.GetDataTable(SqlQuery, SqlCommand)
            Dim cont As Integer = 1
            For Each Dr As DataRow In dt.Rows
                SqlQuery = " UPDATE tblSupplyChainRoutesAdjustments SET SequenceNumber = " & cont.ToString & " WHERE SupplyChainRouteAdjustmentId = " & Dr("SupplyChainRouteAdjustmentId").ToString
                SqlCommand.CommandText = SqlQuery
                SqlCommand.ExecuteNonQuery()
                cont += 1
            Next

            SqlTransaction.Commit()
        Catch ex As Exception
            SqlTransaction.Rollback()
            Throw ex
        Finally
            SqlConnection.Close()
            SqlTransaction.Dispose()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Refuses, with ArgumentException, to delete a route used by any shipment adjustment;
    ''' otherwise deletes segment adjustments, segments, route adjustments and finally the route,
    ''' children before parents, inside one transaction, so a failure leaves every table as it was.
    ''' </summary>
    Sub DeleteSupplyChainRoute(ByVal SupplyChainRouteId As Integer)
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim SqlTransaction As SqlTransaction
        Dim Records As Integer = 0
        Dim SqlQuery As String = ""
        Dim dt As New DataTable
        SqlConnection.Open()
        SqlTransaction = SqlConnection.BeginTransaction()
        SqlCommand.Connection = SqlConnection
        SqlCommand.Transaction = SqlTransaction
        Try
            SqlQuery = " SELECT COUNT(*) FROM tblFlowerOrderShipmentsMonetaryAdjustments WHERE SupplyChainRouteId = " & SupplyChainRouteId.ToString
            SqlCommand.CommandText = SqlQuery
            Records = CInt(SqlCommand.ExecuteScalar)

            If Records > 0 Then
                Throw New ArgumentException("This route was added to a shipment. You cannot delete it")
            End If

            SqlQuery = "SELECT * FROM tblSupplyChainSegments WHERE SupplyChainRouteId = " & SupplyChainRouteId.ToString
            dt = Me.GetDataTable(SqlQuery, SqlCommand)
            ' Segment adjustments are removed for each segment found above, before the segments
            ' they belong to are deleted.
            For Each Dr As DataRow In dt.Rows
                SqlQuery = " DELETE FROM tblSupplyChainSegmentsAdjustments WHERE SupplyChainSegmentId = " & Dr("SupplyChainSegmentId").ToString
                SqlCommand.CommandText = SqlQuery
                SqlCommand.ExecuteNonQuery()
            Next
            SqlQuery = " DELETE FROM tblSupplyChainSegments WHERE SupplyChainRouteId = " & SupplyChainRouteId.ToString
            SqlCommand.CommandText = SqlQuery
            SqlCommand.ExecuteNonQuery()

            SqlQuery = " DELETE FROM tblSupplyChainRoutesAdjustments WHERE SupplyChainRouteId = " & SupplyChainRouteId.ToString
            SqlCommand.CommandText = SqlQuery
            SqlCommand.ExecuteNonQuery()

            SqlQuery = " DELETE FROM tblSupplyChainRoutes WHERE SupplyChainRouteId = " & SupplyChainRouteId.ToString
            SqlCommand.CommandText = SqlQuery
            SqlCommand.ExecuteNonQuery()


            SqlTransaction.Commit()
        Catch ex As Exception
            SqlTransaction.Rollback()
            Throw ex
        Finally
            SqlConnection.Close()
            SqlTransaction.Dispose()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the caller's command and overwrites its CommandText. No row gives Nothing, which
    ''' CBool turns into False; a NULL value or any query error is caught and also yields False.
    ''' </summary>
    Function IsUnitOfMeasureEDIEnable(ByVal UnitOfMeasureCode As String, ByVal Command As SqlCommand) As Boolean
        Dim Res As Boolean = False

        Command.CommandText = " SELECT EdiEnable FROM tblUnitsOfMeasure WHERE UnitOfMeasureCode = " & FormatSQLString(UnitOfMeasureCode)
        Try
            Res = CBool(Command.ExecuteScalar)
        Catch ex As Exception
            Res = False
        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Returns the whole tblCities table.
    ''' </summary>
    Function GetCitiesDateTable() As DataTable
        Dim SqlQuery As String = "SELECT * FROM tblCities"
        Return Me.GetDataTable(SqlQuery)
    End Function

    ''' <summary>
    ''' Returns the EstimatedFullBoxCharge of the first route whose default origin is the city; no
    ''' such route, a NULL charge or any error all give Nothing.
    ''' </summary>
    Function GetEstimatedFullBoxesChargeByCity(ByVal CityId As Integer) As Nullable(Of Decimal)
        Dim SqlQuery As String
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim EstimatedFullBox As Nullable(Of Decimal)
        SqlConnection.Open()
        Try
            SqlCommand.Connection = SqlConnection
            SqlCommand.CommandType = CommandType.Text
            SqlQuery = "  SELECT EstimatedFullBoxCharge FROM tblSupplyChainRoutes WHERE DefaultOriginCityId = " & CityId.ToString
            SqlCommand.CommandText = SqlQuery
            Dim Value As Object = SqlCommand.ExecuteScalar
            If Value IsNot Nothing AndAlso Not IsDBNull(Value) Then EstimatedFullBox = CType(Value, Decimal)
        Catch ex As Exception
            EstimatedFullBox = Nothing
        Finally
            SqlConnection.Close()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
        Return EstimatedFullBox
    End Function

    ''' <summary>
    ''' Looks up a city name by id; any error is swallowed and yields an empty string.
    ''' </summary>
    Function GetCityName(ByVal CityId As Integer) As String
        Dim CityName As String
        Dim SqlQuery As String
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand

        SqlConnection.Open()
        Try
            SqlCommand.Connection = SqlConnection
            SqlCommand.CommandType = CommandType.Text
            SqlQuery = "  SELECT Name FROM tblCities WHERE CityId = " & CityId.ToString
            SqlCommand.CommandText = SqlQuery
            CityName = CStr(SqlCommand.ExecuteScalar)
        Catch ex As Exception
            CityName = ""
        Finally
            SqlConnection.Close()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
        Return CityName
    End Function

    ''' <summary>
    ''' Returns all seasons as a table sorted by name.
    ''' </summary>
    Function GetSeasonsDataTable() As DataTable
        Dim SqlQuery As String
        SqlQuery = " SELECT * FROM tblSeasons ORDER By Name ASC "
        Return Me.GetDataTable(SqlQuery)
    End Function

    ''' <summary>
    ''' Builds one row per code type for editing one adjustment type's codes: first the stored
    ''' codes, then every code type of every standard with NULL ids and code. Both queries alias
    ''' their columns identically so ImportRow can copy rows between the tables by column name.
    ''' </summary>
    Function GetMonetaryAdjustmentTypesCodesDataTable(ByVal MonetaryAdjustmentTypeId As Integer) As DataTable
        Dim SqlQuery As String
        SqlQuery = " SELECT tblStandards.StandardId, tblStandards.Code AS StandardCode, tblStandards.Name AS StandardName, tblCodeTypes.CodeTypeId, "
        SqlQuery &= " tblCodeTypes.Code AS CodeTypeCode, tblCodeTypes.Name AS CodeTypeName, "
        SqlQuery &= " tblMonetaryAdjustmentTypesCodes.MonetaryAdjustmentTypesCodeId, tblMonetaryAdjustmentTypesCodes.MonetaryAdjustmentTypeId,"
        SqlQuery &= " tblMonetaryAdjustmentTypesCodes.Code "
        SqlQuery &= " FROM  tblStandards INNER JOIN "
        SqlQuery &= " tblCodeTypes ON dbo.tblStandards.StandardId = tblCodeTypes.StandardId INNER JOIN "
        SqlQuery &= " tblMonetaryAdjustmentTypesCodes ON tblCodeTypes.CodeTypeId = tblMonetaryAdjustmentTypesCodes.CodeTypeId"
        SqlQuery &= " WHERE tblMonetaryAdjustmentTypesCodes.MonetaryAdjustmentTypeId = " & MonetaryAdjustmentTypeId.ToString
        Dim DataTable As DataTable = GetDataTable(SqlQuery)


        SqlQuery = " SELECT tblStandards.StandardId, tblStandards.Code AS StandardCode, tblStandards.Name AS StandardName, " & _
                   " tblCodeTypes.CodeTypeId, tblCodeTypes.Code AS CodeTypeCode, tblCodeTypes.Name AS CodeTypeName, " & _
                   " NULL AS MonetaryAdjustmentTypesCodeId, " & MonetaryAdjustmentTypeId.ToString & " AS MonetaryAdjustmentTypeId, CAST(NULL AS Varchar) AS Code " & _
                   " FROM tblStandards INNER JOIN" & _
                   " tblCodeTypes ON  tblStandards.StandardId = tblCodeTypes.StandardId "
        Dim DataTable2 As DataTable = GetDataTable(SqlQuery)

        ' A code type is added only when no stored row has its CodeTypeId, so stored codes win;
        ' with stored codes for types 2 and 5 and types 1, 2 and 5 defined, the result holds the
        ' stored 2 and 5 plus an empty row for 1. Added rows keep a NULL
        ' MonetaryAdjustmentTypesCodeId, which SaveMonetaryAdjustmentTypeAndCodes treats as an
        ' insert.
        For Each itemRow As DataRow In DataTable2.Rows
            If DataTable.Select("CodeTypeId = " & itemRow("CodeTypeId").ToString).Length = 0 Then
                DataTable.ImportRow(itemRow)
            End If
        Next

        Return DataTable
    End Function

    ''' <summary>
    ''' Returns every scenario row.
    ''' </summary>
    Function GetScenariosDataTable() As DataTable
        Dim SqlQuery As String
        SqlQuery = " SELECT * FROM tblScenarios"
        Return Me.GetDataTable(SqlQuery)
    End Function


    ''' <summary>
    ''' ScenarioId -1 inserts after checking that no scenario has the same name, throwing
    ''' ArgumentException otherwise; any other id updates name and user and records CreatedBy as
    ''' ModifiedBy with GETDATE(). The name check runs only on insert, and no transaction spans it.
    ''' Returns True or throws.
    ''' </summary>
    Function SaveScenario(ByVal ScenarioId As Integer, ByVal Name As String, ByVal UserId As Integer, ByVal CreatedBy As String) As Boolean
        Dim ExistsName As Integer = 0
        Dim SqlQuery As String
        Dim SqlConnection As New SqlConnection(Me.ConnString)
        Dim SqlCommand As New SqlCommand
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        Try
            If ScenarioId = -1 Then
                SqlQuery = " SELECT COUNT(*) FROM tblScenarios WHERE Name = " & FormatSQLString(Name)
                SqlCommand.CommandText = SqlQuery
                ExistsName = CInt(SqlCommand.ExecuteScalar)

                If ExistsName > 0 Then
                    Throw New ArgumentException("Name already exist")
                End If

                SqlQuery = " INSERT INTO tblScenarios (Name,UserId,CreatedBy,DateCreated) VALUES"
                SqlQuery &= "(" & FormatSQLString(Name) & ","
                SqlQuery &= UserId.ToString & ","
                SqlQuery &= FormatSQLString(CreatedBy) & ","
                SqlQuery &= "GETDATE())"
                SqlCommand.CommandText = SqlQuery
                SqlCommand.ExecuteNonQuery()
            Else
                SqlQuery = " UPDATE tblScenarios SET Name = " & FormatSQLString(Name) & ","
                SqlQuery &= " UserId = " & UserId.ToString & ","
                SqlQuery &= " ModifiedBy = " & FormatSQLString(CreatedBy) & ","
                SqlQuery &= " DateModified = GETDATE()"
                SqlQuery &= " WHERE ScenarioId = " & ScenarioId.ToString
                SqlCommand.CommandText = SqlQuery
                SqlCommand.ExecuteNonQuery()
            End If
            Return True
        Catch ex As Exception
            Throw ex
        Finally
            SqlConnection.Close()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every adjustment category row.
    ''' </summary>
    Function GetMonetaryAdjustmentCategoriesDataTable() As DataTable
        Dim SqlQuery As String = ""
        SqlQuery = " SELECT * FROM tblMonetaryAdjustmentCategories"
        Return Me.GetDataTable(SqlQuery)
    End Function

    Function GetMonetaryAdjustmentCategoriesDataTable(ByVal SearchText As String,
                                 ByVal SortBy As String,
                                 ByVal SortMode As String) As DataTable
        Dim DataTable As New DataTable
        Dim SqlQuery As String = ""
        If SearchText = "" Then
            SqlQuery = " SELECT * FROM tblMonetaryAdjustmentCategories"
            SqlQuery &= BuildOrderByClause(SortBy, SortMode)
            DataTable = Me.GetDataTable(SqlQuery)
        Else
            SqlQuery = " SELECT * FROM tblMonetaryAdjustmentCategories WHERE  "
            SqlQuery &= "("
            SqlQuery &= " Name LIKE '%' + @SearchText + '%'"
            SqlQuery &= ")"
            SqlQuery &= BuildOrderByClause(SortBy, SortMode)
            DataTable = GetSearchDataTable(SqlQuery, SearchText)
        End If
        Return DataTable
    End Function

    ''' <summary>
    ''' Unlike the other single-row getters, a missing id returns the freshly built, unfilled
    ''' AdjustmentCategory rather than Nothing; the While loop keeps the last row if more than one
    ''' ever matched.
    ''' </summary>
    Function GetMonetaryAdjustmentCategory(ByVal MonetaryAdjustmentCategoryId As Integer) As AdjustmentCategory
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SqlQuery As String
        Dim AdjustmentCategory As New AdjustmentCategory
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        SqlQuery = " SELECT * FROM tblMonetaryAdjustmentCategories WHERE MonetaryAdjustmentCategoryId = " & MonetaryAdjustmentCategoryId.ToString
        SqlCommand.CommandText = SqlQuery
        Try
            DataReader = SqlCommand.ExecuteReader
            While DataReader.Read
                AdjustmentCategory = LoadAdjustmentCategory(DataReader)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return AdjustmentCategory
    End Function

    ''' <summary>
    ''' Maps the four category columns; all go through Cast and CType, and DateCreated is converted
    ''' to Date.
    ''' </summary>
    Function LoadAdjustmentCategory(ByVal DataReader As IDataReader) As AdjustmentCategory
        Dim AdjustmentCategory As New AdjustmentCategory
        AdjustmentCategory.Id = CType(Cast(DataReader("MonetaryAdjustmentCategoryId"), TypeCode.Int32), Integer)
        AdjustmentCategory.Name = CType(Cast(DataReader("Name"), TypeCode.String), String)
        AdjustmentCategory.DateCreated = CType(Cast(DataReader("DateCreated"), TypeCode.DateTime), Date)
        AdjustmentCategory.CreatedBy = CType(Cast(DataReader("CreatedBy"), TypeCode.String), String)
        Return AdjustmentCategory
    End Function

    ''' <summary>
    ''' Deletes a category only when no adjustment type points at it, returning True; otherwise
    ''' returns False. The test uses the same ExecuteScalar-versus-0 comparison as
    ''' DeleteAdjustmentType, with no transaction around it.
    ''' </summary>
    Function DeleteAdjustmentCategory(ByVal Id As Integer) As Boolean
        Dim sqlQuery As String = ""
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim Result As Boolean = False
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection
        Try
            sqlQuery = "SELECT * FROM tblMonetaryAdjustmentTypes WHERE MonetaryAdjustmentCategoryId = " & Id.ToString
            SqlCommand.CommandText = sqlQuery
            If (SqlCommand.ExecuteScalar = 0) Then
                sqlQuery = " DELETE tblMonetaryAdjustmentCategories WHERE MonetaryAdjustmentCategoryId = " & Id.ToString
                SqlCommand.CommandText = sqlQuery
                SqlCommand.ExecuteNonQuery()
                Result = True
            Else
                Result = False
            End If
        Catch ex As Exception
            Throw ex
        Finally
            SqlConnection.Close()
            SqlCommand.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Same insert-or-update flow and name rules as SaveMonetaryAdjustmentType, on
    ''' tblMonetaryAdjustmentCategories. The update changes only Name, so CreatedBy and DateCreated
    ''' keep their first stored values; the caller's object is returned with its Id filled after an
    ''' insert.
    ''' </summary>
    Function SaveMonetaryAdjustmentCategory(ByVal AdjustmentCategory As AdjustmentCategory) As AdjustmentCategory
        Dim SqlQuery As String = ""
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim SqlTransaction As SqlTransaction
        Dim IsDefinedName As Boolean = False
        Dim AdjustmentCategoryName As String
        SqlConnection.Open()
        SqlTransaction = SqlConnection.BeginTransaction
        SqlCommand.Connection = SqlConnection
        SqlCommand.Transaction = SqlTransaction
        Try
            If AdjustmentCategory.Id = -1 Then
                IsDefinedName = IsAdjustmentCategoryNameDefined(AdjustmentCategory, SqlCommand)
                If IsDefinedName Then
                    Throw New ArgumentException("'" & AdjustmentCategory.Name.Trim & "' Monetary Adjustment Category is already define ")
                End If
                SqlQuery = " INSERT INTO tblMonetaryAdjustmentCategories (Name,DateCreated,CreatedBy)" & _
                           " VALUES " & _
                           "(" & FormatSQLString(AdjustmentCategory.Name) & "," & _
                                  "GETDATE()," & _
                                  FormatSQLString(AdjustmentCategory.CreatedBy) & ")"
                SqlCommand.CommandText = SqlQuery
                SqlCommand.ExecuteNonQuery()
                SqlQuery = "SELECT  @@IDENTITY "
                SqlCommand.CommandText = SqlQuery
                AdjustmentCategory.Id = CType(SqlCommand.ExecuteScalar, Integer)
            Else
                AdjustmentCategoryName = GetMonetaryAdjustmentCategoryName(AdjustmentCategory, SqlCommand)
                'Verificar nombre
                'si son iguales no hay que cmbiar el nombre
                If (AdjustmentCategoryName.ToUpper = AdjustmentCategory.Name.Trim.ToUpper) Then
                Else
                    IsDefinedName = IsAdjustmentCategoryNameDefined(AdjustmentCategory, SqlCommand)
                    If IsDefinedName Then
                        Throw New ArgumentException("Name: '" & AdjustmentCategory.Name.Trim & "' is defined in other Monetary Adjustment Category ")
                    End If
                End If
                SqlQuery = " UPDATE tblMonetaryAdjustmentCategories SET " & _
                           " Name = " & FormatSQLString(AdjustmentCategory.Name)
                SqlQuery &= " WHERE MonetaryAdjustmentCategoryId = " & AdjustmentCategory.Id.ToString
                SqlCommand.CommandText = SqlQuery
                SqlCommand.ExecuteNonQuery()

            End If
            SqlTransaction.Commit()
        Catch ex As Exception
            SqlTransaction.Rollback()
            Throw ex
        Finally
            SqlConnection.Close()
            SqlTransaction.Dispose()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
        Return AdjustmentCategory
    End Function

    ''' <summary>
    ''' Category counterpart of IsAdjustmentNameDefined: it runs on the caller's transactional
    ''' command and reads no match as False through the same Nothing-equals-0 comparison.
    ''' </summary>
    Public Function IsAdjustmentCategoryNameDefined(ByVal AdjustmentCategory As AdjustmentCategory, ByRef Command As SqlCommand) As Boolean
        Dim Result As Boolean = False
        Dim SqlQuery As String = ""
        SqlQuery = "SELECT * FROM tblMonetaryAdjustmentCategories WHERE Name = " & FormatSQLString(AdjustmentCategory.Name)
        Command.CommandText = SqlQuery
        If (Command.ExecuteScalar = 0) Then
            Result = False
        Else
            Result = True
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Collects the adjustments of several routes into one flat list, route after route in input
    ''' order, reusing one connection and command. Routes in Aggregation mode keep the server's row
    ''' order; the others are ordered by SequenceNumber.
    ''' </summary>
    Function GetSupplyChainRoutesMonetaryAdjustmentsBySupplyChainRoutes(ByVal SupplyChainRoutes As List(Of SupplyChainRoute)) _
                       As List(Of SupplyChainRoutesAdjustment)
        Dim SupplyChainRoutesMonetaryAdjustment As New SupplyChainRoutesAdjustment
        Dim SupplyChainRoutesAdjustmentList As New List(Of SupplyChainRoutesAdjustment)
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SqlQuery As String
        SqlConnection.Open()
        SqlCommand.Connection = SqlConnection

        Try
            For Each SupplyChainRoute As SupplyChainRoute In SupplyChainRoutes
                If (SupplyChainRoute.CalculationMode = SupplyChainRouteCalculationMode.Aggregation) Then
                    SqlQuery = " SELECT * FROM tblSupplyChainRoutesAdjustments WHERE SupplyChainRouteId = " & SupplyChainRoute.Id.ToString
                Else
                    SqlQuery = " SELECT * FROM tblSupplyChainRoutesAdjustments WHERE SupplyChainRouteId = " & SupplyChainRoute.Id.ToString
                    SqlQuery &= " ORDER BY SequenceNumber ASC "
                End If

                SqlCommand.CommandText = SqlQuery
                DataReader = SqlCommand.ExecuteReader
                Do While DataReader.Read
                    SupplyChainRoutesMonetaryAdjustment = LoadSupplyChainRoutesMonetaryAdjustment(DataReader)
                    SupplyChainRoutesAdjustmentList.Add(SupplyChainRoutesMonetaryAdjustment)
                Loop
                ' The reader is closed before the next route's ExecuteReader because a
                ' SqlConnection allows only one open reader at a time unless multiple active
                ' result sets are enabled; the loader's nested lookups use their own connections.
                DataReader.Close()
            Next
        Catch ex As Exception
            SupplyChainRoutesMonetaryAdjustment = Nothing
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return SupplyChainRoutesAdjustmentList
    End Function

    ''' <summary>
    ''' Returns all certifications sorted by name.
    ''' </summary>
    Function GetCertifications() As DataTable
        Dim SqlQuery As String = " SELECT * FROM tblCertifications ORDER BY Name ASC"
        Return GetDataTable(SqlQuery)
    End Function

    ''' <summary>
    ''' Returns all document formats ordered by their id.
    ''' </summary>
    Function GetDocumentFormats() As DataTable
        Dim SqlQuery As String = " SELECT * FROM [tblDocumentFormats] ORDER BY DocumentFormatId ASC "
        Return GetDataTable(SqlQuery)
    End Function

    ''' <summary>
    ''' Looks up a document format name by id; errors propagate to the caller.
    ''' </summary>
    Function GetDocumentFormatName(ByVal DocumentFormatId As Integer) As String
        Dim DocumentFormatName As String
        Dim SqlQuery As String
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        SqlConnection.Open()
        Try
            Command.Connection = SqlConnection
            Command.CommandType = CommandType.Text
            SqlQuery = "  SELECT Name FROM [tblDocumentFormats] WHERE DocumentFormatId = " & DocumentFormatId.ToString
            Command.CommandText = SqlQuery
            DocumentFormatName = CStr(Command.ExecuteScalar)
        Catch ex As Exception
            Throw ex
        Finally
            SqlConnection.Close()
            Command.Dispose()
            SqlConnection.Dispose()
        End Try
        Return DocumentFormatName
    End Function

    ''' <summary>
    ''' Writes a non-negative integer in any base from 2 to 36 using digits 0-9 then A-Z; a base
    ''' outside that range returns an empty string. Digits are produced least significant first by
    ''' Mod and integer division and prepended. Example: 255 in base 16 gives remainder 15 ('F') and
    ''' quotient 15, below the base, which becomes the leading 'F', so 'FF'. A negative num skips
    ''' the loop and then indexes baseDigits at a negative position, which throws.
    ''' </summary>
    Function ConvertToBase(ByVal num As Integer, ByVal nbase As Integer) As String
        Dim baseDigits As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        If nbase < 2 OrElse nbase > baseDigits.Length Then Return "" 'Invalid base
        Dim r As Integer
        Dim newNumber As String = ""
        Do While num >= nbase
            r = num Mod nbase
            newNumber = baseDigits(r) & newNumber
            num \= nbase
        Loop
        newNumber = baseDigits(num) & newNumber
        Return newNumber
    End Function

    ''' <summary>
    ''' Deletes only the row matching both PictureId and TableName, bound as parameters; Nothing in
    ''' either argument is sent as an empty string.
    ''' </summary>
    Sub DeleteImage(ByVal PictureId As String, _
                    ByVal TableName As String)
        Dim sqlQuery As String
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        SqlConnection.Open()
        Try
            Command.Connection = SqlConnection
            Command.CommandType = CommandType.Text
            sqlQuery = "  DELETE FROM tblPictures WHERE PictureId = @PictureId AND TableName = @TableName"
            Command.CommandText = sqlQuery
            Command.Parameters.AddWithValue("@PictureId", If(PictureId, String.Empty))
            Command.Parameters.AddWithValue("@TableName", If(TableName, String.Empty))
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            SqlConnection.Close()
            Command.Dispose()
            SqlConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' WeekId is parsed as an integer first, so ' 12 ' works and non-numeric text throws
    ''' FormatException; the count comes from the inherited GetScalar and any value above 0 means
    ''' the week exists.
    ''' </summary>
    Function ExistWeekId(ByVal WeekId As String) As Boolean
        Dim sqlQuery As String = "SELECT ISNULL(COUNT(WeekId),0) FROM [dbo].[tblWeeklyCalendar] WHERE WeekId = " & Integer.Parse(WeekId.Trim).ToString
        If CInt(Me.GetScalar(sqlQuery).ToString) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the calendar codes in ascending order.
    ''' </summary>
    Function GetCalendarCodes() As DataTable

        Dim SqlQuery As String = " SELECT Code FROM [tblCalendars] ORDER BY Code ASC "
        Return GetDataTable(SqlQuery)

    End Function

    ''' <summary>
    ''' Sends the whole DataTable to the stored procedure as one table-valued parameter;
    ''' AddWithValue with a DataTable sets the parameter type to Structured, so the table's columns
    ''' must match the procedure's table type in order and type. Returns True, or rethrows any
    ''' error.
    ''' </summary>
    Function AddBusinessUnitStructureNode(ByVal BusinessUnitStructure As DataTable) As Boolean
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Result As Boolean = False
        Connection.Open()
        Command.Connection = Connection

        Try
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "AddBusinessUnitStructureNode"
            Command.Parameters.AddWithValue("@BusinessUnitStructure", BusinessUnitStructure)
            Command.ExecuteNonQuery()
            Result = True
        Catch ex As Exception
            Result = False
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Returns the Boolean outcome as text; since failures are rethrown, a returned value is always
    ''' 'True'.
    ''' </summary>
    Function DeleteBusinessUnitStructureNode(ByVal BusinessUnitStructureId As String) As String
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Result As Boolean = False
        Connection.Open()
        Command.Connection = Connection

        Try
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "DeleteBusinessUnitStructureNode"
            Command.Parameters.AddWithValue("@BusinessUnitStructureId", BusinessUnitStructureId)
            Command.ExecuteNonQuery()
            Result = True
        Catch ex As Exception
            Result = False
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()

        End Try
        Return Result.ToString
    End Function

    ''' <summary>
    ''' Same table-valued call as AddBusinessUnitStructureNode, but every error is swallowed and
    ''' reported as False, so the caller never sees the exception.
    ''' </summary>
    Function SaveBusinesUnitStructureCustomPropertyValues(ByVal BusinesUnitStructureCustomPropertyValues As DataTable) As Boolean

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Result As Boolean = False
        Connection.Open()
        Command.Connection = Connection
        Try
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "SaveBusinesUnitStructureCustomPropertyValues"
            Command.Parameters.AddWithValue("@BusinesUnitStructureCustomPropertyValues", BusinesUnitStructureCustomPropertyValues)
            Command.ExecuteNonQuery()
            Result = True
        Catch ex As Exception
            Result = False
        Finally
            Connection.Close()
            Command.Dispose()

        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns the business-unit structure ordered by BusinessUnitStructureId.
    ''' </summary>
    Function GetBusinessUnitStructure() As DataTable
        Dim SqlQuery As String = " SELECT * FROM [tblBusinessUnitStructure] ORDER BY BusinessUnitStructureId ASC"
        Return GetDataTable(SqlQuery)
    End Function

    ''' <summary>
    ''' Looks up the customer's name, then returns order-type rows whose client column contains that
    ''' name: stage type 1 reads TblOrderTypeInitial, any other value TblOrderTypeExtemporaneous.
    ''' The name becomes a LIKE pattern, so % or _ in it act as wildcards; an unknown customer
    ''' leaves CustumerName as Nothing, and its ToString throws NullReferenceException. With no
    ''' Catch, errors propagate.
    ''' </summary>
    Function ValidateRuleOrder(ByVal CustumerId As Integer, ByVal NegotiationStageTypeId As Integer) As DataTable

        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim CustumerName As String
        Dim DataTable As DataTable
        Connection.Open()
        Try
            Command.Connection = Connection

            Dim SqlQuery As String = "select Name from tblcustomers where customerId = " & CustumerId.ToString() & ""
            Command.CommandText = SqlQuery
            CustumerName = CType(Command.ExecuteScalar, String)
            If NegotiationStageTypeId = 1 Then
                SqlQuery = " SELECT * FROM [TblOrderTypeInitial] WHERE client LIKE '%' + @SearchText + '%' "
            Else
                SqlQuery = " SELECT * FROM [TblOrderTypeExtemporaneous] WHERE client LIKE '%' + @SearchText + '%' "
            End If


            ' The search runs through GetSearchDataTable on a separate connection; the local
            ' connection served only the name lookup.
            DataTable = GetSearchDataTable(SqlQuery, CustumerName.ToString)
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return DataTable

    End Function

    ''' <summary>
    ''' Runs the GetWeekAvailableNewNegotiationMonthly procedure through an EXEC statement and
    ''' returns its first result set as a table.
    ''' </summary>
    Function ValidateRuleOrderTime() As DataTable

        Dim SqlQuery As String = " EXEC GetWeekAvailableNewNegotiationMonthly "
        Return GetDataTable(SqlQuery)

    End Function

    ''' <summary>
    ''' Returns up to SumWeek WeeklyCalendarId values greater than yearOnWeek; a SumWeek of 0
    ''' returns an empty table.
    ''' </summary>
    Function ValidateWeek(ByVal yearOnWeek As Integer, ByVal SumWeek As Integer) As DataTable

        Dim SqlQuery As String = "Select  TOP(" & SumWeek.ToString() & ")  WeeklyCalendarId FROM tblWeeklyCalendar WHERE WeeklyCalendarId > " & yearOnWeek.ToString() & ""
        Return GetDataTable(SqlQuery)

    End Function

    ''' <summary>
    ''' Lists the flower farms linked to the vendor through tblVendorsFlowerFarms; a vendor with no
    ''' links yields an empty list.
    ''' </summary>
    Function GetVendorsFlowerFarms(ByVal VendorId As Integer) As List(Of HeadquartersVendors)
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SqlQuery As String
        Dim Headquarters As HeadquartersVendors
        Dim HeadquartersList As New List(Of HeadquartersVendors)
        SqlQuery = "SELECT tblFlowerFarms.Code, tblFlowerFarms.Name, tblFlowerFarms.FlowerFarmId "
        SqlQuery &= "FROM tblVendorsFlowerFarms INNER JOIN tblFlowerFarms ON tblVendorsFlowerFarms.FlowerFarmId = tblFlowerFarms.FlowerFarmId "
        SqlQuery &= "WHERE VendorId = " & VendorId.ToString
        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = SqlQuery
        Try
            DataReader = Command.ExecuteReader
            Do While DataReader.Read
                Headquarters = LoadHeadquarters(DataReader)
                HeadquartersList.Add(Headquarters)
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If

            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return HeadquartersList
    End Function


    ''' <summary>
    ''' Encodes the text as UTF-8 and writes each byte as two upper-case hex digits with the dashes
    ''' removed, so 'AB' gives '4142' and a non-ASCII character takes two to four bytes; Nothing
    ''' throws ArgumentNullException from GetBytes.
    ''' </summary>
    Public Function ConvertToHexa(ByVal input As String) As String

        Return BitConverter.ToString(System.Text.Encoding.UTF8.GetBytes(input)).Replace("-", "")


    End Function

    ''' <summary>
    ''' Text that does not parse as a GUID gives an empty string. Bytes come from ToByteArray, which
    ''' stores the first three groups little-endian, so the result is not the GUID's digits with the
    ''' dashes removed: the first four-byte, two-byte and two-byte groups appear byte-reversed.
    ''' </summary>
    Public Function ConvertGuidToHexa(ByVal identifier As String) As String
        Dim uuid As Guid
        Dim Converted As String = String.Empty
        If Guid.TryParse(identifier, uuid) Then
            Dim gArray() As Byte = uuid.ToByteArray()
            Converted = BitConverter.ToString(gArray).Replace("-", "")
        End If
        Return Converted
    End Function

    ''' <summary>
    ''' The code of the first company row, trimmed (073 reads it as the importer code).
    ''' </summary>
    Public Function GetCompanyCodeFromDB() As String
        ' Rows(0) throws IndexOutOfRangeException when tblCompanies is empty, and a NULL code
        ' becomes an empty string through DBNull's ToString before Trim.
        Return GetDataTable("SELECT TOP 1 Code FROM [tblCompanies]").Rows(0)("Code").ToString().Trim()
    End Function

End Class

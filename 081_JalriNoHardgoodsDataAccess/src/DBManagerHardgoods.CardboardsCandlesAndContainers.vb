Imports System.Data.SqlClient


Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports System.Data


Partial Public Class DBManagerHardgoods
    Inherits DBManagerCommon



#Region "Cardboard"


    ''' <summary>
    ''' Writes the cardboard's name, vendor, category, cost, dimensions and description over the row
    ''' that has this owner company and foreign id. DateTransferred is set on every call. If no row
    ''' matches, nothing changes and no error is raised, because the affected-row count from
    ''' ExecuteNonQuery is not checked.
    ''' </summary>
    Public Sub UpdateCardboard(ByVal Cardboard As Cardboard)
        Dim sqlConnection As New SqlConnection(ConnString)
        Dim sqlCommand As New SqlCommand
        Dim SqlString As String

        ' Values are joined straight into the SQL text. Each one passes through FormatSQLString
        ' from DBManagerCommon, so the SQL's quoting depends on that helper.
        SqlString = "UPDATE tblCardboards SET"

        SqlString += " Name = " & FormatSQLString(Cardboard.Name)

        SqlString += ", VendorId = " & FormatSQLString(Cardboard.VendorId)


        ' Category must be set on the cardboard. Reading Category.Id on Nothing throws a
        ' NullReferenceException here, before any connection is opened.
        SqlString += ", CategoryId = " & FormatSQLString(Cardboard.Category.Id)

        SqlString += ", Cost = " & FormatSQLString(Cardboard.Cost)


        SqlString += ", Width = " & FormatSQLString(Cardboard.Width)
        SqlString += ", Length = " & FormatSQLString(Cardboard.Length)
        SqlString += ", Height = " & FormatSQLString(Cardboard.Height)


        ' Only the DBNull.Value instance becomes SQL NULL. Any other value, Nothing included, goes
        ' through FormatSQLString.
        If Cardboard.Description Is DBNull.Value Then
            SqlString += ", Description = NULL"
        Else
            SqlString += ", Description = " & FormatSQLString(Cardboard.Description)
        End If

        ' GETDATE() takes the time from the database server's clock, not from this machine.
        SqlString += ", DateTransferred = GETDATE()"

        ' The ForeignId column is compared with Cardboard.Id, not with a ForeignId property.
        ' Callers must therefore put the external key in Id before calling.
        SqlString += " WHERE ForeignId = " & FormatSQLString(Cardboard.Id)
        SqlString += " AND OwnerCompanyId = " & FormatSQLString(Cardboard.OwnerId)

        ' Open is inside the Try, so the Finally closes and disposes both objects even when the
        ' connection cannot be opened.
        Try
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sqlCommand.CommandType = CommandType.Text
            sqlCommand.CommandText = SqlString
            sqlCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            sqlConnection.Close()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try

    End Sub

#End Region

#Region "Candle"


    ''' <summary>
    ''' Looks up one candle by its own key and returns Nothing when no row exists. Only
    ''' HardgoodType.Name is set. GetCandles also sets the code "CD", so a candle from here keeps
    ''' whatever Code LoadCandle gave it.
    ''' </summary>
    Public Function GetCandle(ByVal CandleId As Integer) As Candle


        Dim sqlConnection As New SqlConnection(ConnString)
        Dim sqlCommand As New SqlCommand
        Dim sqlDataReader As IDataReader
        Dim SqlString As String

        SqlString = ""
        SqlString = " SELECT  * from tblCandles"
        ' CandleId is an Integer, so its ToString gives only digits. For example, 42 gives "WHERE
        ' CandleId = 42".
        SqlString += " WHERE CandleId = " & CandleId.ToString

        sqlConnection.Open()
        sqlCommand.Connection = sqlConnection
        sqlCommand.CommandText = SqlString


        Try

            sqlDataReader = sqlCommand.ExecuteReader()
            ' Only the first row is read. Any other rows with the same CandleId are ignored.
            If sqlDataReader.Read Then
                GetCandle = LoadCandle(sqlDataReader)
                ' LoadCandle must return a candle with a non-null HardgoodType. Otherwise this
                ' line throws, and the Catch passes the error on.
                GetCandle.HardgoodType.Name = "Candle"

            Else
                GetCandle = Nothing
            End If

        Catch ex As Exception
            GetCandle = Nothing
            Throw
        Finally
            ' The reader is still Nothing if ExecuteReader failed, so it is checked before
            ' closing. It is closed before the connection that it reads from.
            If Not sqlDataReader Is Nothing AndAlso Not sqlDataReader.IsClosed Then
                sqlDataReader.Close()
                sqlDataReader.Dispose()
            End If
            sqlConnection.Close()
            sqlConnection.Dispose()
            sqlCommand.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Finds a candle by the pair InsertCandle writes: OwnerCompanyId and ForeignId. It returns
    ''' Nothing when that pair is not stored yet.
    ''' </summary>
    Public Function GetCandleExternal(ByVal Candle As Candle) As Candle

        Dim sqlConnection As New SqlConnection(ConnString)
        Dim sqlCommand As New SqlCommand
        Dim sqlDataReader As IDataReader
        Dim SqlString As String

        ' Both ids are appended with ToString and are not passed through FormatSQLString, so the
        ' SQL gets them unquoted.
        SqlString = "Select * from tblCandles WHERE OwnerCompanyId = " & Candle.OwnerId.ToString
        SqlString += " AND ForeignId = " & Candle.ForeignId.ToString

        sqlConnection.Open()
        sqlCommand.Connection = sqlConnection
        sqlCommand.CommandText = SqlString


        Try
            sqlDataReader = sqlCommand.ExecuteReader()
            If sqlDataReader.Read Then
                GetCandleExternal = LoadCandle(sqlDataReader)
                GetCandleExternal.HardgoodType.Name = "Candle"
            Else
                GetCandleExternal = Nothing
            End If
        Catch ex As Exception
            GetCandleExternal = Nothing
            Throw
        Finally
            If Not sqlDataReader Is Nothing AndAlso Not sqlDataReader.IsClosed Then
                sqlDataReader.Close()
                sqlDataReader.Dispose()
            End If
            sqlConnection.Close()
            sqlConnection.Dispose()
            sqlCommand.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Inserts a new candle row and returns the CandleId it was given. CompanyId is always written
    ''' as 0. The id comes from GetNextID and is taken before the INSERT runs. It reaches the caller
    ''' only if the INSERT succeeds, because any failure is rethrown.
    ''' </summary>
    Public Function InsertCandle(ByVal Candle As Candle) As Integer

        Dim sqlConnection As New SqlConnection(ConnString)
        Dim sqlCommand As New SqlCommand
        Dim SqlString As String

        Try
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sqlCommand.CommandType = CommandType.Text


            ' Assigning to the function name sets the return value. That same value is then placed
            ' into the VALUES list.
            InsertCandle = GetNextID("tblCandles", "CandleId")
            ' The columns and the values that follow must stay in the same order, eleven of each.
            ' For example, with a next id of 57, the values begin "( 0, 57, 'name'…".
            SqlString = "INSERT INTO tblCandles (CompanyId, CandleId, Name, VendorId"
            SqlString += ", VendorCode, Cost, Length, Description, DateTransferred,ForeignId, OwnerCompanyId) VALUES"
            SqlString += "( 0, " & InsertCandle.ToString & ","
            SqlString += FormatSQLString(Candle.Name)
            SqlString += ", " & FormatSQLString(Candle.VendorId)
            SqlString += ", " & FormatSQLString(Candle.VendorCode)
            SqlString += ", " & FormatSQLString(Candle.Cost)
            SqlString += ", " & FormatSQLString(Candle.Length)

            If Candle.Description Is DBNull.Value Then
                SqlString += ", NULL"
            Else
                SqlString += ", " & FormatSQLString(Candle.Description)
            End If

            ' DateTransferred is the server time of the insert, the same rule the update methods
            ' use.
            SqlString += ", GETDATE()"
            SqlString += ", " & FormatSQLString(Candle.ForeignId)

            SqlString += ", " & FormatSQLString(Candle.OwnerId)
            SqlString += ")"

            sqlCommand.CommandText = SqlString
            sqlCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            sqlConnection.Close()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Overwrites name, vendor, vendor code, cost, length and description for the candle with this
    ''' owner and foreign id, and stamps DateTransferred. Zero matched rows pass silently.
    ''' </summary>
    Public Sub UpdateCandle(ByVal Candle As Candle)

        Dim sqlConnection As New SqlConnection(ConnString)
        Dim sqlCommand As New SqlCommand
        Dim SqlString As String

        SqlString = "UPDATE tblCandles SET"

        SqlString += " Name = " & FormatSQLString(Candle.Name)

        SqlString += ", VendorId = " & FormatSQLString(Candle.VendorId)

        SqlString += ", VendorCode = " & FormatSQLString(Candle.VendorCode)

        SqlString += ", Cost = " & FormatSQLString(Candle.Cost)


        SqlString += ", Length = " & FormatSQLString(Candle.Length)


        If Candle.Description Is DBNull.Value Then
            SqlString += ", Description = NULL"
        Else
            SqlString += ", Description = " & FormatSQLString(Candle.Description)
        End If

        SqlString += ", DateTransferred = GETDATE()"

        ' As in UpdateCardboard, the ForeignId column is matched with Candle.Id. GetCandleExternal
        ' uses Candle.ForeignId for the same column.
        SqlString += " WHERE ForeignId = " & FormatSQLString(Candle.Id)
        SqlString += " AND OwnerCompanyId = " & FormatSQLString(Candle.OwnerId)

        Try
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sqlCommand.CommandType = CommandType.Text
            sqlCommand.CommandText = SqlString
            sqlCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            sqlConnection.Close()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try

    End Sub

#End Region

#Region "Container"


    ''' <summary>
    ''' Container counterpart of GetCandle. It reads the first row with this ContainerId and returns
    ''' Nothing when there is none.
    ''' </summary>
    Public Function GetContainer(ByVal ContainerId As Integer) As Container

        Dim sqlConnection As New SqlConnection(ConnString)
        Dim sqlCommand As New SqlCommand
        Dim sqlDataReader As IDataReader
        Dim SqlString As String

        SqlString = ""
        SqlString = " SELECT  * from tblContainers"
        SqlString += " WHERE ContainerId = " & ContainerId.ToString

        sqlConnection.Open()
        sqlCommand.Connection = sqlConnection
        sqlCommand.CommandText = SqlString

        Try
            sqlDataReader = sqlCommand.ExecuteReader()
            If sqlDataReader.Read Then
                GetContainer = LoadContainer(sqlDataReader)
                GetContainer.HardgoodType.Name = "Container"

            Else
                GetContainer = Nothing
            End If
        Catch ex As Exception
            GetContainer = Nothing
            Throw
        Finally
            If Not sqlDataReader Is Nothing AndAlso Not sqlDataReader.IsClosed Then
                sqlDataReader.Close()
                sqlDataReader.Dispose()
            End If
            sqlConnection.Close()
            sqlConnection.Dispose()
            sqlCommand.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' This is the only lookup here that sends its value as a parameter. Code is trimmed, so it
    ''' must not be Nothing. Calling Trim on Nothing throws before the connection opens.
    ''' </summary>
    Public Function GetContainerByIntegrationCode(ByVal Code As String) As Container

        Dim sqlConnection As New SqlConnection(ConnString)
        Dim sqlCommand As New SqlCommand
        Dim sqlDataReader As IDataReader
        Dim SqlString As String

        SqlString = ""
        SqlString = "  SELECT * from tblContainers"
        SqlString += " WHERE IntegrationCode = @IntegrationCode"
        ' The parameter can be added before CommandText is set, because parameters are bound only
        ' when the command runs.
        sqlCommand.Parameters.AddWithValue("@IntegrationCode", Code.Trim)

        sqlConnection.Open()
        sqlCommand.Connection = sqlConnection
        sqlCommand.CommandText = SqlString

        Try
            sqlDataReader = sqlCommand.ExecuteReader()
            If sqlDataReader.Read Then
                GetContainerByIntegrationCode = LoadContainer(sqlDataReader)
                GetContainerByIntegrationCode.HardgoodType.Name = "Container"

            Else
                GetContainerByIntegrationCode = Nothing
            End If
        Catch ex As Exception
            GetContainerByIntegrationCode = Nothing
            ' On failure the exception is passed to the caller, so Nothing is never returned for
            ' an error. Nothing is returned only when no row matches.
            Throw ex
        Finally
            If Not sqlDataReader Is Nothing AndAlso Not sqlDataReader.IsClosed Then
                sqlDataReader.Close()
                sqlDataReader.Dispose()
            End If
            sqlConnection.Close()
            sqlConnection.Dispose()
            sqlCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Container counterpart of GetCandleExternal. It matches OwnerCompanyId and ForeignId, both
    ''' appended unquoted.
    ''' </summary>
    Public Function GetContainerExternal(ByVal Container As Container) As Container

        Dim sqlConnection As New SqlConnection(ConnString)
        Dim sqlCommand As New SqlCommand
        Dim sqlDataReader As IDataReader
        Dim SqlString As String

        SqlString = "Select * from tblContainers WHERE OwnerCompanyId = " & Container.OwnerId.ToString
        SqlString += " AND ForeignId = " & Container.ForeignId.ToString

        sqlConnection.Open()
        sqlCommand.Connection = sqlConnection
        sqlCommand.CommandText = SqlString


        Try
            sqlDataReader = sqlCommand.ExecuteReader()
            If sqlDataReader.Read Then
                GetContainerExternal = LoadContainer(sqlDataReader)
                GetContainerExternal.HardgoodType.Name = "Container"
            Else
                GetContainerExternal = Nothing
            End If
        Catch ex As Exception
            GetContainerExternal = Nothing
            Throw
        Finally
            If Not sqlDataReader Is Nothing AndAlso Not sqlDataReader.IsClosed Then
                sqlDataReader.Close()
                sqlDataReader.Dispose()
            End If
            sqlConnection.Close()
            sqlConnection.Dispose()
            sqlCommand.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Inserts a container with CompanyId 0 and a ContainerId from GetNextID, and returns that id.
    ''' Category and Material must both be set. Reading .Id on Nothing throws before the INSERT, and
    ''' the Finally still closes the open connection.
    ''' </summary>
    Public Function InsertContainer(ByVal Container As Container) As Integer

        Dim sqlConnection As New SqlConnection(ConnString)
        Dim sqlCommand As New SqlCommand
        Dim SqlString As String

        Try
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sqlCommand.CommandType = CommandType.Text


            InsertContainer = GetNextID("tblContainers", "ContainerId")

            ' There are fifteen columns, and the fifteen values below must follow the same order.
            ' Description comes after Width, and DateTransferred comes before ForeignId and
            ' OwnerCompanyId.
            SqlString = "INSERT INTO tblContainers (CompanyId, ContainerId, Name, VendorId, VendorCode"
            SqlString += ", CategoryId, MaterialId, Cost, Diameter, Height, Width, Description, DateTransferred,ForeignId, OwnerCompanyId) VALUES"
            SqlString += "( 0, " & InsertContainer.ToString & ","
            SqlString += FormatSQLString(Container.Name)
            SqlString += ", " & FormatSQLString(Container.VendorId)
            SqlString += ", " & FormatSQLString(Container.VendorCode)
            SqlString += ", " & FormatSQLString(Container.Category.Id)
            SqlString += ", " & FormatSQLString(Container.Material.Id)
            SqlString += ", " & FormatSQLString(Container.Cost)
            SqlString += ", " & FormatSQLString(Container.Diameter)
            SqlString += ", " & FormatSQLString(Container.Height)
            SqlString += ", " & FormatSQLString(Container.Width)

            ' The description rule is the same as for candles. Only DBNull.Value stores NULL.
            If Container.Description Is DBNull.Value Then
                SqlString += ", NULL"
            Else
                SqlString += ", " & FormatSQLString(Container.Description)
            End If

            SqlString += ", GETDATE()"
            SqlString += ", " & FormatSQLString(Container.ForeignId)

            SqlString += ", " & FormatSQLString(Container.OwnerId)
            SqlString += ")"

            sqlCommand.CommandText = SqlString
            sqlCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            sqlConnection.Close()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function

#End Region

End Class

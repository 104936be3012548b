' Reads hardgood records and cost figures from SQL Server for the DBManagerHardgoods partial
' class. The Get...External methods look up a single cardboard, candle, container, pick or sleeve
' row using a key taken from the passed entity. The cost methods ask database functions and the
' qryBoxHardgoodItems view for default, average and box costs, and turn NULL or missing results
' into zero. Each method opens its own connection per call, so calls share no connection state.
' Scalar lookups go through GetScalarWithParameters, and string parameters pass through ToDbValue
' so that Nothing reaches SQL as NULL.
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports System.Data.SqlClient


Partial Public Class DBManagerHardgoods
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "Get method"

    ''' <summary>
    ''' TransferHardgoodBy must be "Name", "IntegrationCode" or "VendorCode". Any other value leaves
    ''' the command text empty and ExecuteReader throws to the caller. Only the first
    ''' matching row is loaded.
    ''' </summary>
    Public Function GetCardboardExternal(ByVal Cardboard As Cardboard, ByVal TransferHardgoodBy As String) As Cardboard
        Dim sqlConnection1 As New SqlConnection(Me.connString)
        Dim cmd As New SqlCommand
        Dim reader As IDataReader
        Dim SQLQuery As String = ""

        ' Only the chosen branch sets the query text and adds the single @Value parameter, so the
        ' command never carries more than one parameter.
        If TransferHardgoodBy = "Name" Then
            SQLQuery = "SELECT * FROM tblCardboards WHERE Name = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Cardboard.Name))
        ElseIf TransferHardgoodBy = "IntegrationCode" Then
            SQLQuery = "SELECT * FROM tblCardboards WHERE IntegrationCode = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Cardboard.IntegrationCode))
        ElseIf TransferHardgoodBy = "VendorCode" Then
            SQLQuery = "SELECT * FROM tblCardboards WHERE VendorCode = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Cardboard.VendorCode))
        End If

        ' The connection opens outside the Try, so a connection failure reaches the caller. Query
        ' or load errors reach it too.
        sqlConnection1.Open()
        cmd.Connection = sqlConnection1
        cmd.CommandText = SQLQuery
        Try
            reader = cmd.ExecuteReader()
            If reader.Read Then
                GetCardboardExternal = Me.LoadCardboard(reader)
                ' The type name set here matches what GetHardgoodVendorCode expects: "Cardboard"
                ' becomes table tblCardboards and key field CardboardId there. It relies on
                ' LoadCardboard returning an object whose HardgoodType is already set.
                GetCardboardExternal.HardgoodType.Name = "Cardboard"
            Else
                ' Returning from inside the Try still runs the Finally block, so the reader,
                ' connection and command are released on the no-row path too.
                Return Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup pattern as GetCardboardExternal, run against tblCandles. An unrecognised
    ''' TransferHardgoodBy leaves the command text empty and the error reaches the caller. No
    ''' matching row returns Nothing; otherwise the first row is loaded.
    ''' </summary>
    Public Function GetCandleExternal(ByVal Candle As Candle, ByVal TransferHardgoodBy As String) As Candle
        Dim sqlConnection1 As New SqlConnection(Me.connString)
        Dim cmd As New SqlCommand
        Dim reader As IDataReader
        Dim SQLQuery As String = ""

        If TransferHardgoodBy = "Name" Then
            SQLQuery = "SELECT * FROM tblCandles WHERE Name = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Candle.Name))
        ElseIf TransferHardgoodBy = "IntegrationCode" Then
            SQLQuery = "SELECT * FROM tblCandles WHERE IntegrationCode = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Candle.IntegrationCode))
        ElseIf TransferHardgoodBy = "VendorCode" Then
            SQLQuery = "SELECT * FROM tblCandles WHERE VendorCode = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Candle.VendorCode))
        End If

        sqlConnection1.Open()
        cmd.Connection = sqlConnection1
        cmd.CommandText = SQLQuery
        Try
            reader = cmd.ExecuteReader()
            If reader.Read Then
                GetCandleExternal = Me.LoadCandle(reader)
                ' "Candle" lets GetHardgoodVendorCode later resolve table tblCandles and key field
                ' CandleId for this object.
                GetCandleExternal.HardgoodType.Name = "Candle"
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Container version of the same key-based lookup against tblContainers. The first matching row
    ''' wins, and no row yields Nothing.
    ''' </summary>
    Public Function GetContainerExternal(ByVal Container As Container, ByVal TransferHardgoodBy As String) As Container
        Dim sqlConnection1 As New SqlConnection(Me.connString)
        Dim cmd As New SqlCommand
        Dim reader As IDataReader
        Dim SQLQuery As String = ""

        If TransferHardgoodBy = "Name" Then
            SQLQuery = "SELECT * FROM tblContainers WHERE Name = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Container.Name))
        ElseIf TransferHardgoodBy = "IntegrationCode" Then
            SQLQuery = "SELECT * FROM tblContainers WHERE IntegrationCode = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Container.IntegrationCode))
        ElseIf TransferHardgoodBy = "VendorCode" Then
            SQLQuery = "SELECT * FROM tblContainers WHERE VendorCode = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Container.VendorCode))
        End If

        sqlConnection1.Open()
        cmd.Connection = sqlConnection1
        cmd.CommandText = SQLQuery
        Try
            reader = cmd.ExecuteReader()
            If reader.Read Then
                GetContainerExternal = Me.LoadContainer(reader)
                ' "Container" maps to tblContainers and ContainerId in GetHardgoodVendorCode.
                GetContainerExternal.HardgoodType.Name = "Container"
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Pick version of the key-based lookup against tblPicks. An unknown key name leaves the
    ''' command text empty, and the resulting exception is rethrown to the caller.
    ''' </summary>
    Public Function GetPickExternal(ByVal Pick As Pick, ByVal TransferHardgoodBy As String) As Pick
        Dim sqlConnection1 As New SqlConnection(Me.connString)
        Dim cmd As New SqlCommand
        Dim reader As IDataReader
        Dim SQLQuery As String = ""

        If TransferHardgoodBy = "Name" Then
            SQLQuery = "SELECT * FROM tblPicks WHERE Name = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Pick.Name))
        ElseIf TransferHardgoodBy = "IntegrationCode" Then
            SQLQuery = "SELECT * FROM tblPicks WHERE IntegrationCode = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Pick.IntegrationCode))
        ElseIf TransferHardgoodBy = "VendorCode" Then
            SQLQuery = "SELECT * FROM tblPicks WHERE VendorCode = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Pick.VendorCode))
        End If

        sqlConnection1.Open()
        cmd.Connection = sqlConnection1
        cmd.CommandText = SQLQuery
        Try
            reader = cmd.ExecuteReader()
            If reader.Read Then
                GetPickExternal = Me.LoadPick(reader)
                ' "Pick" maps to tblPicks and PickId in GetHardgoodVendorCode.
                GetPickExternal.HardgoodType.Name = "Pick"
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sleeve version of the key-based lookup against tblSleeves. It returns the first match or
    ''' Nothing.
    ''' </summary>
    Public Function GetSleeveExternal(ByVal Sleeve As Sleeve, ByVal TransferHardgoodBy As String) As Sleeve
        Dim sqlConnection1 As New SqlConnection(Me.connString)
        Dim cmd As New SqlCommand
        Dim reader As IDataReader
        Dim SQLQuery As String = ""

        If TransferHardgoodBy = "Name" Then
            SQLQuery = "SELECT * FROM tblSleeves WHERE Name = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Sleeve.Name))
        ElseIf TransferHardgoodBy = "IntegrationCode" Then
            SQLQuery = "SELECT * FROM tblSleeves WHERE IntegrationCode = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Sleeve.IntegrationCode))
        ElseIf TransferHardgoodBy = "VendorCode" Then
            SQLQuery = "SELECT * FROM tblSleeves WHERE VendorCode = @Value"
            cmd.Parameters.AddWithValue("@Value", ToDbValue(Sleeve.VendorCode))
        End If

        sqlConnection1.Open()
        cmd.Connection = sqlConnection1
        cmd.CommandText = SQLQuery
        Try
            reader = cmd.ExecuteReader()
            If reader.Read Then
                GetSleeveExternal = Me.LoadSleeve(reader)
                ' "Sleeve" maps to tblSleeves and SleeveId in GetHardgoodVendorCode.
                GetSleeveExternal.HardgoodType.Name = "Sleeve"
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the total ExtendedCost of all qryBoxHardgoodItems rows for the box code; nothing
    ''' divides that total by a count. A failure in Open reaches the caller, because Open runs
    ''' before the Try.
    ''' </summary>
    Public Function GetBoxAverageCost(ByVal BoxCode As String) As Decimal
        Dim sqlConnection1 As New SqlConnection(Me.connString)
        Dim cmd As New SqlCommand
        Dim SQLString As String
        Dim Retval As Double

        sqlConnection1.Open()
        Try
            cmd.Connection = sqlConnection1
            SQLString = "SELECT SUM(ExtendedCost) AS COST FROM qryBoxHardgoodItems " + _
                " WHERE BoxCode  = @BoxCode"
            cmd.CommandText = SQLString
            cmd.Parameters.AddWithValue("@BoxCode", ToDbValue(BoxCode))

            ' When no row matches, SUM yields NULL and CDec on DBNull throws. The Catch below
            ' turns that, like any query error, into 0, so an unknown box and a failed query look
            ' the same.
            Retval = CDec(cmd.ExecuteScalar())
        Catch ex As Exception
            Retval = 0.0
        Finally
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            cmd.Dispose()
        End Try
        Return Retval
    End Function

    ''' <summary>
    ''' HardgoodTypes and HardgoodIds are parallel arrays read by the same index. For example, types
    ''' {"Candle","Pick"} with ids {"12","7"} produce two entries, (Candle, 12, cost) and (Pick, 7,
    ''' cost). A shorter HardgoodIds array, or an id that is not an integer, throws.
    ''' </summary>
    Public Function GetHargoodDefaultCost(ByVal HardgoodTypes() As String, ByVal HardgoodIds() As String) As List(Of MultiValue(Of String))
        Dim MultiValueList As New List(Of MultiValue(Of String))
        Dim Counter As Integer
        Dim DBDefaults

        For Each HardgoodType As String In HardgoodTypes
            Dim HardgoodId As Integer
            ' Counter starts at 0 by default and moves forward once per type, keeping each type
            ' paired with the id at the same position.
            HardgoodId = CInt(HardgoodIds(Counter))

            ' One database round trip is made per array element, each calling the scalar function
            ' for that type and id pair.
            DBDefaults = GetScalarWithParameters("SELECT [dbo].[GetHargoodDefaultCost](@HardgoodType,@HardgoodId)", _
                New SqlParameter("@HardgoodType", SqlDbType.NVarChar) With {.Value = ToDbValue(HardgoodType)}, _
                New SqlParameter("@HardgoodId", SqlDbType.Int) With {.Value = HardgoodId})
            Dim DefaultValue As Decimal
            If DBDefaults Is Nothing Then
                DefaultValue = 0.0
            ElseIf DBDefaults Is System.DBNull.Value Then
                DefaultValue = 0.0
            Else
                ' Any non-null result is parsed from its string form with Decimal.Parse. Nothing
                ' (no row) and DBNull (a NULL result) both fall to 0 above.
                DefaultValue = Decimal.Parse(DBDefaults)
            End If

            Dim MultiValueInstance As New MultiValue(Of String)
            MultiValueInstance.Entity = "Hardgood"
            MultiValueInstance.Values.Add("HardgoodType", HardgoodType.ToString)
            MultiValueInstance.Values.Add("HardgoodId", HardgoodId.ToString)
            ' All three values are stored as strings under fixed keys, so callers read the cost
            ' back by the key "DefaultCost" and must parse it again.
            MultiValueInstance.Values.Add("DefaultCost", DefaultValue.ToString)
            MultiValueList.Add(MultiValueInstance)

            Counter += 1
        Next

        Return MultiValueList
    End Function

    ''' <summary>
    ''' Calls the same database function, GetHargoodAverageCost, with the same arguments as
    ''' GetHardgoodAverageCost below, so both methods return the same figure. NULL or no result
    ''' becomes 0.
    ''' </summary>
    Public Function GetHardgoodSuggestedCost(ByVal HardgoodType As String, ByVal HardgoodId As Integer) As Decimal
        Dim DBDefault
        DBDefault = GetScalarWithParameters("SELECT [dbo].[GetHargoodAverageCost](@HardgoodType,@HardgoodId)", _
            New SqlParameter("@HardgoodType", SqlDbType.NVarChar) With {.Value = ToDbValue(HardgoodType)}, _
            New SqlParameter("@HardgoodId", SqlDbType.Int) With {.Value = HardgoodId})
        Dim DefaultValue As Decimal
        If DBDefault Is Nothing Then
            DefaultValue = 0.0
        ElseIf DBDefault Is System.DBNull.Value Then
            DefaultValue = 0.0
        Else
            DefaultValue = Decimal.Parse(DBDefault)
        End If

        Return DefaultValue
    End Function

    ''' <summary>
    ''' Builds the table and key names from the type name. For example, "Candle" gives tblCandles
    ''' and CandleId, while "Other" gives tblHardgoods and HardgoodId. The pattern fits only when
    ''' the table name is the type name plus "s" and the key is the type name plus "Id".
    ''' </summary>
    Function GetHardgoodVendorCode(ByVal Id As Integer, ByVal HardgoodType As HardgoodType) As String
        Dim cn As New SqlConnection(connString)
        Dim cmd As New SqlCommand
        Dim strSQL As String = ""
        Dim strTableName As String
        Dim strFieldName As String
        Dim VendorCode As Object


        strTableName = CStr(IIf(HardgoodType.Name <> "Other", "tbl" + HardgoodType.Name + "s", "tblHardgoods"))
        strFieldName = CStr(IIf(HardgoodType.Name <> "Other", HardgoodType.Name & "Id", "HardgoodId"))

        cn.Open()
        cmd.Connection = cn
        ' Table and field names cannot be parameters, so they are bracket-quoted by
        ' QuoteIdentifier, while the id travels as a typed int parameter.
        strSQL = "SELECT VendorCode FROM " + QuoteIdentifier(strTableName) + " WHERE " + QuoteIdentifier(strFieldName) + "=@Id"
        cmd.Parameters.Add("@Id", SqlDbType.Int).Value = Id

        cmd.CommandText = strSQL
        Try
            VendorCode = cmd.ExecuteScalar()
            ' ExecuteScalar gives Nothing when no row matches, so the result becomes "". A NULL
            ' VendorCode comes back as DBNull, whose ToString is also "".
            If VendorCode Is Nothing Then
                VendorCode = ""
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
        End Try

        Return VendorCode.ToString()
    End Function

    ''' <summary>
    ''' Uses the same SUM query as GetBoxAverageCost, but for a list of box codes, making one round
    ''' trip per code. Any exception discards the entries already built and returns Nothing instead
    ''' of a partial list.
    ''' </summary>
    Public Function GetBoxAverageCosts(ByVal BoxCodes As List(Of String)) As List(Of MultiValue(Of String))
        Dim MultiValueList As New List(Of MultiValue(Of String))
        Dim Defaults

        Try
            For Each BoxCode As String In BoxCodes


                ' A NULL SUM for an unknown box code arrives as DBNull here and is mapped to 0
                ' below rather than throwing.
                Defaults = GetScalarWithParameters("SELECT SUM(ExtendedCost) AS COST FROM qryBoxHardgoodItems " + _
                    " WHERE BoxCode  = @BoxCode", _
                    New SqlParameter("@BoxCode", SqlDbType.NVarChar) With {.Value = ToDbValue(BoxCode)})

                Dim DefaultValue As Decimal
                If Defaults Is Nothing Then
                    DefaultValue = 0.0
                ElseIf Defaults Is System.DBNull.Value Then
                    DefaultValue = 0.0
                Else
                    DefaultValue = Decimal.Parse(Defaults)
                End If

                Dim MultiValueInstance As New MultiValue(Of String)
                MultiValueInstance.Entity = "Boxes"
                ' The code is trimmed only in the output, while the query used it untrimmed. A
                ' Nothing entry throws at Trim, which makes the whole result Nothing.
                MultiValueInstance.Values.Add("BoxCode", BoxCode.Trim)
                MultiValueInstance.Values.Add("DefaultCost", DefaultValue.ToString)
                MultiValueList.Add(MultiValueInstance)
            Next
        Catch ex As Exception
            MultiValueList = Nothing
        End Try

        Return MultiValueList
    End Function

    ''' <summary>
    ''' Looks up the type row joined to a single hardgood. If several rows came back, the loop keeps
    ''' only the last one. With no row, the freshly created empty HardgoodSubType is returned.
    ''' </summary>
    Public Function GetHardgoodSubType(ByVal HardgoodId As Integer) As HardgoodSubType

        Dim oConnection As New SqlConnection(Me.connString)
        Dim oCommand As New SqlCommand
        Dim oSqlReader As IDataReader = Nothing
        Dim SqlString As String = ""
        Dim oHardgoodSubType As New HardgoodSubType()

        SqlString = " SELECT tblHardgoodTypes.TypeId, tblHardgoodTypes.Name"
        SqlString += " FROM tblHardgoods INNER JOIN"
        SqlString += " tblHardgoodTypes ON tblHardgoods.TypeId = tblHardgoodTypes.TypeId"
        ' HardgoodId is an Integer, so its decimal digits are written straight into the SQL text.
        SqlString += " WHERE HardgoodId = " + HardgoodId.ToString

        oConnection.Open()
        oCommand.Connection = oConnection
        oCommand.CommandText = SqlString
        Try
            oSqlReader = oCommand.ExecuteReader()
            While oSqlReader.Read
                oHardgoodSubType = LoadHardgoodSubType(oSqlReader)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If oSqlReader IsNot Nothing Then
                If Not oSqlReader.IsClosed Then
                    oSqlReader.Close()
                End If
            End If
            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try

        Return oHardgoodSubType

    End Function

    ''' <summary>
    ''' Expects columns named TypeId and Name in the current reader row; both queries in this region
    ''' select exactly those two. The caller must already have called Read on the reader.
    ''' </summary>
    Public Function LoadHardgoodSubType(ByVal DataReader As IDataReader) As HardgoodSubType

        Dim oHardgoodSubType As New HardgoodSubType()

        oHardgoodSubType.Id = FormatLoadEntitieInteger(DataReader.Item("TypeId"))
        oHardgoodSubType.Name = FormatLoadEntitieString(DataReader.Item("Name"))

        Return oHardgoodSubType
    End Function

    ''' <summary>
    ''' Asks the database function GetHargoodAverageCost for the type and id pair. Nothing (no row)
    ''' or DBNull (a NULL result) gives 0; any other value is parsed from its string form.
    ''' </summary>
    Public Function GetHardgoodAverageCost(ByVal HardgoodType As String, ByVal HardgoodId As Integer) As Decimal
        Dim DBDefault
        DBDefault = GetScalarWithParameters("SELECT [dbo].[GetHargoodAverageCost](@HardgoodType,@HardgoodId)", _
            New SqlParameter("@HardgoodType", SqlDbType.NVarChar) With {.Value = ToDbValue(HardgoodType)}, _
            New SqlParameter("@HardgoodId", SqlDbType.Int) With {.Value = HardgoodId})
        Dim AverageCost As Decimal
        If DBDefault Is Nothing Then
            AverageCost = 0.0
        ElseIf DBDefault Is System.DBNull.Value Then
            AverageCost = 0.0
        Else
            AverageCost = Decimal.Parse(DBDefault)
        End If

        Return AverageCost
    End Function

    ''' <summary>
    ''' Returns every hardgood type row as a HardgoodSubType, sorted by Name. An empty table gives
    ''' an empty list, not Nothing.
    ''' </summary>
    Public Function GetHardgoodSubTypes() As List(Of HardgoodSubType)

        Dim oConnection As New SqlConnection(Me.connString)
        Dim oCommand As New SqlCommand
        Dim oSqlReader As IDataReader = Nothing
        Dim SqlString As String = ""
        Dim ListHardgoodSubType As New List(Of HardgoodSubType)

        SqlString = " SELECT tblHardgoodTypes.TypeId, tblHardgoodTypes.Name"
        SqlString += " FROM tblHardgoodTypes ORDER BY Name ASC "

        oConnection.Open()
        oCommand.Connection = oConnection
        oCommand.CommandText = SqlString
        Try
            oSqlReader = oCommand.ExecuteReader()
            While oSqlReader.Read
                ListHardgoodSubType.Add(LoadHardgoodSubType(oSqlReader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If oSqlReader IsNot Nothing Then
                If Not oSqlReader.IsClosed Then
                    oSqlReader.Close()
                End If
            End If
            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try

        Return ListHardgoodSubType

    End Function

    ''' <summary>
    ''' Reads the rows of the table-valued function GetHardgoodsExplosion for a recipe, with IsCombo
    ''' sent as a bit. The connection is never opened here: SqlDataAdapter.Fill opens a closed
    ''' connection itself and closes it again afterwards.
    ''' </summary>
    Public Function GetHardgoodsExplosion(ByVal RecipeId As Integer, ByVal IsCombo As Boolean) As DataTable
        Dim oTable As New DataTable
        Dim Connection As New SqlConnection
        Connection.ConnectionString = Me.connectionString
        Dim Command As New SqlCommand
        Dim Adapter As New SqlDataAdapter

        Try
            Dim SelectStatement As String = "select * from dbo.GetHardgoodsExplosion(@RecipeId,@IsCombo)"
            Command = New SqlCommand(SelectStatement, Connection)
            Command.Parameters.Add("@RecipeId", SqlDbType.Int).Value = RecipeId
            Command.Parameters.Add("@IsCombo", SqlDbType.Bit).Value = IsCombo

            Command.CommandType = CommandType.Text
            Adapter.SelectCommand = Command
            Adapter.Fill(oTable)
        Catch ex As System.Exception
            Throw ex
        Finally
            Command.Dispose()
            Connection.Close()
        End Try
        Return oTable
    End Function

    ''' <summary>
    ''' Runs the stored procedure GetHardgoods and returns all of its rows. All five filters are
    ''' passed through as given, so their meaning, including empty strings, is decided by the
    ''' procedure.
    ''' </summary>
    Public Function GetHardgoods(ByVal HardgoodType As String, ByVal HardgoodSubType As String, _
                                 ByVal SearchText As String, ByVal SpecificHardgoodId As String, _
                                 ByVal IdSeasons As String) As DataTable

        Dim oConnection As New SqlConnection(Me.connString)
        Dim oComand As New SqlCommand

        oConnection.Open()
        oComand.Connection = oConnection

        Dim oAdapter As New SqlDataAdapter
        Dim oDataTable As New DataTable

        oComand.CommandType = CommandType.StoredProcedure
        oComand.CommandText = "GetHardgoods"

        ' The parameter name "@HargoodType" must match the stored procedure's parameter exactly,
        ' so it cannot be renamed here alone.
        oComand.Parameters.AddWithValue("@HargoodType", HardgoodType)

        oComand.Parameters.AddWithValue("@HardgoodSubType", HardgoodSubType)

        oComand.Parameters.AddWithValue("@SearchText", SearchText)

        oComand.Parameters.AddWithValue("@SpecificHardgoodId", SpecificHardgoodId)

        oComand.Parameters.AddWithValue("@IdSeasons", IdSeasons)

        oAdapter.SelectCommand = oComand
        Try
            ' The Try has no Catch, so fill errors reach the caller, while the Finally still
            ' closes and disposes the connection and command.
            oAdapter.Fill(oDataTable)
        Finally
            oConnection.Close()
            oConnection.Dispose()
            oComand.Dispose()
        End Try

        Return oDataTable
    End Function

    ''' <summary>
    ''' AddWithValue does not send a Nothing value as SQL NULL, so Nothing is swapped for
    ''' DBNull.Value. Other strings, including "", pass through unchanged.
    ''' </summary>
    Private Shared Function ToDbValue(ByVal Value As String) As Object
        If Value Is Nothing Then
            Return DBNull.Value
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Wraps a name in square brackets and doubles any closing bracket inside it. For example,
    ''' "tblCandles" becomes "[tblCandles]" and "a]b" becomes "[a]]b]".
    ''' </summary>
    Private Shared Function QuoteIdentifier(ByVal Name As String) As String
        Return "[" + Name.Replace("]", "]]") + "]"
    End Function

    ''' <summary>
    ''' Opens a fresh connection, runs the query with the given parameters and returns the first
    ''' column of the first row. It returns Nothing when there is no row and DBNull for a NULL
    ''' value, which is why callers check for both. The Using blocks dispose the command and
    ''' connection even though Return exits from inside them.
    ''' </summary>
    Private Function GetScalarWithParameters(ByVal SQLQuery As String, ByVal ParamArray Parameters() As SqlParameter) As Object
        Using oConnection As New SqlConnection(Me.connString)
            Using oCommand As New SqlCommand(SQLQuery, oConnection)
                oCommand.Parameters.AddRange(Parameters)
                oConnection.Open()
                Return oCommand.ExecuteScalar()
            End Using
        End Using
    End Function

#End Region

End Class

' Reads the hardgood catalog tables into business-entity lists and handles related lookups: it
' builds a vendor's combo components, converts a box count to full-box equivalents, renames
' hardgoods in order-line history, loads a product's default hardgoods and finds records for
' transfer. Each method opens its own connection from ConnString and closes and disposes it in
' Finally, except GetHargoodVendorCode, which runs on a command the caller supplies. The sortable
' getters pass the caller's sort text through IsSafeSortClause before appending ORDER BY. Turning
' rows into objects is left to the class's Load* helpers, and the typed getters then set a fixed
' type name and code on each object. Failure handling varies: the sortable list getters return
' Nothing, GetHargoodVendorCode returns an empty string, and the remaining methods rethrow.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities

Partial Public Class DBManagerHardgoods
    Inherits DBManagerCommon

#Region "Get"

    ''' <summary>
    ''' Builds one SELECT per table that can hold this kind of component and joins them with UNION,
    ''' so every combo component of the vendor is checked against each table. A null SavedHardgoodId
    ''' means the component id has no row in that table.
    ''' </summary>
    Public Function GetHardgoodsCombo(ByVal VendorCode As String, ByVal JalreRiaHardgoodType As String) As List(Of ThinHardgoodComponent)
        Dim SQLConnection As New SqlConnection(ConnString)
        Dim SQLCommand As New SqlCommand
        Dim SQLDataReader As IDataReader
        Dim SQLStatement As String = ""
        Dim SList As New List(Of ThinHardgoodComponent)

        Dim SHardgoodComponent As ThinHardgoodComponent
        Dim SHardgood As ThinHardgood
        Dim GTableName As String
        Dim GGtHardgoodType As String
        Dim IdField As String
        Dim TempList As New List(Of String)

        ' The match ignores case. A type not listed here leaves TempList empty, and the trim step
        ' below then fails on an empty statement before any connection opens. GGtHardgoodType is
        ' set only for sleeves.
        Select Case JalreRiaHardgoodType.ToLower()
            Case "sleeve"
                GGtHardgoodType = "SL"
                TempList.Add("tblSleeves")
            Case "food", "tiplabel", "upclabel", "shippinglabel"
                TempList.Add("tblHardgoods")
            Case "pick"
                TempList.Add("tblPicks")
            Case "miscellane"
                TempList.Add("tblPicks")
                TempList.Add("tblCandles")
                TempList.Add("tblContainers")
                TempList.Add("tblCardboards")
        End Select

        For Each TableName As String In TempList
            ' Derives the id column from the table name by removing "tbl" and the final letter:
            ' "tblPicks" becomes "Pick" and then "PickId", and "tblHardgoods" becomes
            ' "HardgoodId". The rule needs a table name that ends in a one-letter plural.
            GTableName = TableName.Replace("tbl", "")
            GTableName = GTableName.Substring(0, GTableName.Length - 1)
            IdField = GTableName + "Id"
            ' VendorCode goes through FormatSQLString and not a parameter. Each fragment ends with
            ' " UNION " so the fragments can be joined one after another.
            SQLStatement += " SELECT tblHardgoodComboComponents.HardgoodType AS Type, tblHardgoodComboComponents.HardgoodId, tblHardgoodComboComponents.Quantity, " + _
                    " " + TableName + "." + IdField + " AS SavedHardgoodId " + _
                    " FROM tblHardgoodCombos INNER JOIN tblHardgoodComboComponents ON tblHardgoodCombos.HardgoodComboId = tblHardgoodComboComponents.HardgoodComboId " + _
                    " LEFT OUTER JOIN " + TableName + " ON tblHardgoodComboComponents.HardgoodId = " + TableName + "." + IdField + _
                    " WHERE tblHardgoodCombos.VendorCode = " + FormatSQLString(VendorCode) + " UNION "
        Next

        ' Removes the trailing " UNION " (seven characters, counting both spaces) left by the last
        ' fragment.
        SQLStatement = SQLStatement.Substring(0, SQLStatement.Length - 7)

        SQLConnection.Open()
        SQLCommand.Connection = SQLConnection
        SQLCommand.CommandText = SQLStatement

        Try
            SQLDataReader = SQLCommand.ExecuteReader()
            While (SQLDataReader.Read())
                ' Any component whose joined id is null stops the whole read. The error text pads
                ' the id to at least five digits, so 42 appears as "00042", and it uses the table
                ' name from the last loop pass.
                If SQLDataReader("SavedHardgoodId") Is System.DBNull.Value Then
                    Throw New Exception(GTableName + " '" + GGtHardgoodType + "-" + Format(SQLDataReader("HardgoodId"), "#00000") + "' is not saved in JalriNo.")
                Else
                    SHardgoodComponent = New ThinHardgoodComponent
                    SHardgood = LoadThinHardgood(SQLDataReader)
                    SHardgoodComponent.Hardgood = SHardgood
                    SHardgoodComponent.Quantity = CInt(SQLDataReader("Quantity"))
                    SList.Add(SHardgoodComponent)
                End If
            End While
        Catch ex As Exception
            ' The list is cleared and the exception is passed on, so the caller gets no partial
            ' list of components.
            SList = Nothing
            Throw ex
        Finally
            If Not SQLDataReader Is Nothing Then
                If Not SQLDataReader.IsClosed Then
                    SQLDataReader.Close()
                    SQLDataReader.Dispose()
                End If
            End If
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLCommand.Dispose()
        End Try
        Return SList
    End Function

    ''' <summary>
    ''' Empty sort arguments fall back to HardgoodId ascending. If IsSafeSortClause rejects the
    ''' text, the query runs with no ORDER BY. Any read error is swallowed, and the method returns
    ''' Nothing in place of a list.
    ''' </summary>
    Public Function GetHardgoods(ByVal SortBy As String, ByVal SortMode As String) As List(Of ThinHardgood)
        Dim SQLConnection As New SqlConnection(ConnString)
        Dim SQLCommand As New SqlCommand
        Dim SQLStatement As String = ""
        Dim SQLDataReader As IDataReader
        Dim SHardgood As ThinHardgood
        Dim SList As New List(Of ThinHardgood)
        If SortBy = "" Then
            SortBy = "HardgoodId"
        End If
        If SortMode = "" Then
            SortMode = "ASC "
        End If

        SQLStatement = " SELECT  * from tblHardgoods "
        If IsSafeSortClause(SortBy, SortMode) Then
            SQLStatement &= " ORDER BY " & SortBy & " " & SortMode
        End If

        SQLConnection.Open()
        SQLCommand.Connection = SQLConnection
        SQLCommand.CommandText = SQLStatement
        Try
            SQLDataReader = SQLCommand.ExecuteReader()
            While (SQLDataReader.Read())
                SHardgood = LoadHardgood(SQLDataReader)
                ' Rows in tblHardgoods all get the general type name "Other" and code "HG". These
                ' are set after loading, so they replace whatever LoadHardgood put there.
                SHardgood.HardgoodType.Name = "Other"
                SHardgood.HardgoodType.Code = "HG"
                SList.Add(SHardgood)
            End While
        Catch ex As Exception
            SList = Nothing
        Finally
            If Not SQLDataReader Is Nothing Then
                If Not SQLDataReader.IsClosed Then
                    SQLDataReader.Close()
                    SQLDataReader.Dispose()
                End If
            End If
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLCommand.Dispose()
        End Try
        Return SList
    End Function

    ''' <summary>
    ''' Like GetHardgoods, but the inner join keeps only hardgoods whose TypeId has a row in
    ''' tblHardgoodTypes. That type's name is returned as the HardgoodType column.
    ''' </summary>
    Public Function GetHardgoodsAndHardgoodTypes(ByVal SortBy As String, ByVal SortMode As String) As List(Of ThinHardgood)
        Dim SQLConnection As New SqlConnection(ConnString)
        Dim SQLCommand As New SqlCommand
        Dim SQLStatement As String = ""
        Dim SQLDataReader As IDataReader
        Dim SHardgood As ThinHardgood
        Dim SList As New List(Of ThinHardgood)
        If SortBy = "" Then
            SortBy = "HardgoodId"
        End If
        If SortMode = "" Then
            SortMode = "ASC "
        End If

        SQLStatement = " SELECT tblHardgoods.*, tblHardgoodTypes.Name AS HardgoodType FROM " & _
                " tblHardgoods INNER JOIN tblHardgoodTypes ON tblHardgoods.TypeId = tblHardgoodTypes.TypeId"
        If IsSafeSortClause(SortBy, SortMode) Then
            SQLStatement &= " ORDER BY " & SortBy & " " & SortMode
        End If

        SQLConnection.Open()
        SQLCommand.Connection = SQLConnection
        SQLCommand.CommandText = SQLStatement
        Try
            SQLDataReader = SQLCommand.ExecuteReader()
            While (SQLDataReader.Read())
                SHardgood = LoadHardgood(SQLDataReader)
                SHardgood.HardgoodType.Name = "Other"
                SHardgood.HardgoodType.Code = "HG"
                ' The top-level type stays "Other"/"HG", and the table's type name goes into a
                ' subtype, trimmed of padding.
                Dim SSubType As New HardgoodSubType
                SSubType.Name = SQLDataReader("HardgoodType").ToString.Trim
                SHardgood.HardgoodType.HardgoodSubType = SSubType
                SList.Add(SHardgood)
            End While
        Catch ex As Exception
            SList = Nothing
        Finally
            If Not SQLDataReader Is Nothing Then
                If Not SQLDataReader.IsClosed Then
                    SQLDataReader.Close()
                    SQLDataReader.Dispose()
                End If
            End If
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLCommand.Dispose()
        End Try
        Return SList
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetHardgoods for tblSleeves, with SleeveId as the default sort
    ''' and the type "Sleeve"/"SL".
    ''' </summary>
    Public Function GetSleeves(ByVal SortBy As String, ByVal SortMode As String) As List(Of Sleeve)
        Dim SQLConnection As New SqlConnection(ConnString)
        Dim SQLCommand As New SqlCommand
        Dim SQLStatement As String = ""
        Dim SQLDataReader As IDataReader
        Dim SSleeve As Sleeve
        Dim SList As New List(Of Sleeve)
        If SortBy = "" Then
            SortBy = "SleeveId"
        End If
        If SortMode = "" Then
            SortMode = "ASC "
        End If

        SQLStatement = " SELECT  * from tblSleeves "
        If IsSafeSortClause(SortBy, SortMode) Then
            SQLStatement &= " ORDER BY " & SortBy & " " & SortMode
        End If

        SQLConnection.Open()
        SQLCommand.Connection = SQLConnection
        SQLCommand.CommandText = SQLStatement
        Try
            SQLDataReader = SQLCommand.ExecuteReader()
            While (SQLDataReader.Read())
                SSleeve = LoadSleeve(SQLDataReader)
                SSleeve.HardgoodType.Name = "Sleeve"
                SSleeve.HardgoodType.Code = "SL"
                SList.Add(SSleeve)
            End While
        Catch ex As Exception
            SList = Nothing
        Finally
            If Not SQLDataReader Is Nothing Then
                If Not SQLDataReader.IsClosed Then
                    SQLDataReader.Close()
                    SQLDataReader.Dispose()
                End If
            End If
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLCommand.Dispose()
        End Try
        Return SList
    End Function

    ''' <summary>
    ''' Follows the same pattern for tblPicks, with PickId as the default sort and the type
    ''' "Pick"/"PK".
    ''' </summary>
    Public Function GetPicks(ByVal SortBy As String, ByVal SortMode As String) As List(Of Pick)
        Dim SQLConnection As New SqlConnection(ConnString)
        Dim SQLCommand As New SqlCommand
        Dim SQLDataReader As IDataReader
        Dim SQLStatement As String = ""
        Dim SPick As Pick
        Dim SList As New List(Of Pick)
        If SortBy = "" Then
            SortBy = "PickId"
        End If
        If SortMode = "" Then
            SortMode = "ASC "
        End If

        SQLStatement = " SELECT  * from tblPicks "
        If IsSafeSortClause(SortBy, SortMode) Then
            SQLStatement &= " ORDER BY " & SortBy & " " & SortMode
        End If

        SQLConnection.Open()
        SQLCommand.Connection = SQLConnection
        SQLCommand.CommandText = SQLStatement
        Try
            SQLDataReader = SQLCommand.ExecuteReader()
            While (SQLDataReader.Read())
                SPick = LoadPick(SQLDataReader)
                SPick.HardgoodType.Name = "Pick"
                SPick.HardgoodType.Code = "PK"
                SList.Add(SPick)
            End While
        Catch ex As Exception
            SList = Nothing
        Finally
            If Not SQLDataReader Is Nothing Then
                If Not SQLDataReader.IsClosed Then
                    SQLDataReader.Close()
                    SQLDataReader.Dispose()
                End If
            End If
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLCommand.Dispose()
        End Try
        Return SList
    End Function

    ''' <summary>
    ''' Follows the same pattern for tblContainers, with ContainerId as the default sort and the
    ''' type "Container"/"CN".
    ''' </summary>
    Public Function GetContainers(ByVal SortBy As String, ByVal SortMode As String) As List(Of Container)
        Dim SQLConnection As New SqlConnection(ConnString)
        Dim SQLCommand As New SqlCommand
        Dim SQLDataReader As IDataReader
        Dim SQLStatement As String = ""
        Dim SContainer As Container
        Dim SList As New List(Of Container)
        If SortBy = "" Then
            SortBy = "ContainerId"
        End If
        If SortMode = "" Then
            SortMode = "ASC "
        End If

        SQLStatement = " SELECT  * FROM tblContainers "
        If IsSafeSortClause(SortBy, SortMode) Then
            SQLStatement &= " ORDER BY " & SortBy & " " & SortMode
        End If

        SQLConnection.Open()
        SQLCommand.Connection = SQLConnection
        SQLCommand.CommandText = SQLStatement
        Try
            SQLDataReader = SQLCommand.ExecuteReader()
            While (SQLDataReader.Read())
                SContainer = LoadContainer(SQLDataReader)
                SContainer.HardgoodType.Name = "Container"
                SContainer.HardgoodType.Code = "CN"
                SList.Add(SContainer)
            End While
        Catch ex As Exception
            SList = Nothing
        Finally
            If Not SQLDataReader Is Nothing Then
                If Not SQLDataReader.IsClosed Then
                    SQLDataReader.Close()
                    SQLDataReader.Dispose()
                End If
            End If
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLCommand.Dispose()
        End Try
        Return SList
    End Function

    ''' <summary>
    ''' Follows the same pattern for tblCandles, with CandleId as the default sort and the type
    ''' "Candle"/"CD".
    ''' </summary>
    Public Function GetCandles(ByVal SortBy As String, ByVal SortMode As String) As List(Of Candle)
        Dim SQLConnection As New SqlConnection(ConnString)
        Dim SQLCommand As New SqlCommand
        Dim SQLStatement As String = ""
        Dim SQLDataReader As IDataReader
        Dim SCandle As Candle
        Dim SList As New List(Of Candle)
        If SortBy = "" Then
            SortBy = "CandleId"
        End If
        If SortMode = "" Then
            SortMode = "ASC "
        End If

        SQLStatement = " SELECT  * from tblCandles "
        If IsSafeSortClause(SortBy, SortMode) Then
            SQLStatement &= " ORDER BY " & SortBy & " " & SortMode
        End If

        SQLConnection.Open()
        SQLCommand.Connection = SQLConnection
        SQLCommand.CommandText = SQLStatement
        Try
            SQLDataReader = SQLCommand.ExecuteReader()
            While (SQLDataReader.Read())
                SCandle = LoadCandle(SQLDataReader)
                SCandle.HardgoodType.Name = "Candle"
                SCandle.HardgoodType.Code = "CD"
                SList.Add(SCandle)
            End While
        Catch ex As Exception
            SList = Nothing
        Finally
            If Not SQLDataReader Is Nothing Then
                If Not SQLDataReader.IsClosed Then
                    SQLDataReader.Close()
                    SQLDataReader.Dispose()
                End If
            End If
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLCommand.Dispose()
        End Try
        Return SList
    End Function

    ''' <summary>
    ''' Makes two queries on one command. The first finds the box's size code, and for sizes other
    ''' than "R" the second multiplies the count by that size's FullEquivalentFactor in SQL. The
    ''' connection is opened before the Try, so a failed open reaches the caller directly.
    ''' </summary>
    Public Function GetEquivalentFullBoxes(ByVal BoxCode As String, ByVal Boxes As Integer) As Double
        Dim SQLConnection As New SqlConnection(ConnString)
        Dim SQLCommand As New SqlCommand

        SQLConnection.Open()
        Dim EquivalentFullBoxes As Double
        Try
            SQLCommand.Connection = SQLConnection
            SQLCommand.CommandText = "  SELECT tblBoxSizes.BoxSizeCode "
            SQLCommand.CommandText &= " FROM tblBoxes INNER JOIN tblBoxSizes ON tblBoxes.BoxSizeCode = tblBoxSizes.BoxSizeCode "
            ' RTRIM on the column and Trim on the value let codes stored with trailing padding
            ' match.
            SQLCommand.CommandText &= " WHERE RTRIM(BoxCode) = @BoxCode"
            SQLCommand.Parameters.AddWithValue("@BoxCode", BoxCode.Trim)

            Dim BoxSizeCode As String = CStr(SQLCommand.ExecuteScalar)
            ' Size "R" is handled in code and skips the factor column: 7 boxes give 7 / 3 =
            ' 2.333…. A BoxCode with no row makes the scalar Nothing, which does not equal "R", so
            ' it falls through to the second query.
            If BoxSizeCode = "R" Then
                EquivalentFullBoxes = Boxes / 3
            Else
                ' The count is written into the SQL as an invariant-culture decimal, so 5 becomes
                ' "5.000" whatever the server's locale. The @BoxCode parameter added earlier stays
                ' on the command and is reused here.
                SQLCommand.CommandText = "  SELECT Convert(Decimal(12,3)," & Boxes.ToString("#0.000", System.Globalization.CultureInfo.InvariantCulture) & ")*FullEquivalentFactor  "
                SQLCommand.CommandText &= " FROM tblBoxes INNER JOIN tblBoxSizes ON tblBoxes.BoxSizeCode = tblBoxSizes.BoxSizeCode "
                SQLCommand.CommandText &= " WHERE RTRIM(BoxCode) = @BoxCode"
                EquivalentFullBoxes = SQLCommand.ExecuteScalar
            End If
        Catch ex As Exception
            Throw ex
        Finally
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLCommand.Dispose()
        End Try
        Return EquivalentFullBoxes
    End Function

    ''' <summary>
    ''' Unlike the other getters, no default sort is filled in. Returns Nothing on a failed read.
    ''' </summary>
    Public Function GetBoxes(ByVal SortBy As String, ByVal SortMode As String) As List(Of ThinBox)
        ' Rows are mapped by LoadThinBox, and no type name or code is set afterwards.
        Dim SQLConnection As New SqlConnection(ConnString)
        Dim SQLCommand As New SqlCommand
        Dim SQLDataReader As IDataReader
        Dim SQLStatement As String = ""
        Dim SBox As ThinBox = Nothing
        Dim SList As New List(Of ThinBox)

        SQLStatement = " SELECT  * from tblBoxes"
        If IsSafeSortClause(SortBy, SortMode) Then
            SQLStatement &= " ORDER BY " & SortBy & " " & SortMode
        End If

        SQLConnection.Open()
        SQLCommand.Connection = SQLConnection
        SQLCommand.CommandText = SQLStatement
        Try
            SQLDataReader = SQLCommand.ExecuteReader()
            While (SQLDataReader.Read())
                SBox = LoadThinBox(SQLDataReader)
                SList.Add(SBox)
            End While
        Catch ex As Exception
            SList = Nothing
        Finally
            If Not SQLDataReader Is Nothing Then
                If Not SQLDataReader.IsClosed Then
                    SQLDataReader.Close()
                    SQLDataReader.Dispose()
                End If
            End If
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLCommand.Dispose()
        End Try
        Return SList
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Sets the stored Name on every order line that has this hardgood id and type string, so
    ''' history lines match a renamed hardgood. If no line matches, nothing changes and no error is
    ''' raised. Values are inlined through FormatSQLString, and errors are rethrown.
    ''' </summary>
    Public Sub UpdateHardgoodNameInHistory(ByVal HardgoodId As Integer, ByVal HardgoodName As String, ByVal HardgoodType As String)
        Dim SQLConnection As New SqlConnection(ConnString)
        Dim SQLCommand As New SqlCommand
        Dim SQLStatement As String = "UPDATE tblHardgoodOrderLines SET"

        SQLStatement += " Name = " + FormatSQLString(HardgoodName)
        SQLStatement += " WHERE HardgoodId = " + FormatSQLString(HardgoodId)
        SQLStatement += " AND Type = " + FormatSQLString(HardgoodType)

        Try
            SQLConnection.Open()
            SQLCommand.Connection = SQLConnection
            SQLCommand.CommandType = CommandType.Text
            SQLCommand.CommandText = SQLStatement
            SQLCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            SQLConnection.Close()
            SQLCommand.Dispose()
            SQLConnection.Dispose()
        End Try
    End Sub

#End Region

#Region "Defualts"

    ''' <summary>
    ''' Returns a product type's default hardgoods, with a TypeCode column worked out from each
    ''' row's Type text. Unlike the list getters, a failure is rethrown and never turned into
    ''' Nothing.
    ''' </summary>
    Public Function GetDefaultHardgoods(ByVal ProductType As ProductType) As List(Of ThinHardgoodComponent)
        Dim SList As New List(Of ThinHardgoodComponent)
        Dim SHardgoodComponent As ThinHardgoodComponent
        Dim SQLConnection As New SqlConnection(ConnString)
        Dim SQLCommand As New SqlCommand
        Dim SQLDataReader As IDataReader = Nothing
        Dim SQLStatement As String = ""

        SQLStatement = " SELECT tblDefaultHardgoods.*, "
        ' The CASE maps Sleeve→SL, Container→CN, Pick→PK, CANDLE→CD and Other→HG. Any other Type
        ' value leaves TypeCode NULL.
        SQLStatement += " TypeCode = CASE Type WHEN 'Sleeve' THEN 'SL' WHEN 'Container' THEN 'CN' WHEN 'Pick' THEN 'PK' WHEN 'CANDLE' THEN 'CD' WHEN 'Other' THEN 'HG' END "
        SQLStatement += " FROM tblDefaultHardgoods "
        ' The integer id is inlined directly, since it holds only digits.
        SQLStatement &= " WHERE ProductId = " & ProductType.Id.ToString

        SQLConnection.Open()
        SQLCommand.Connection = SQLConnection
        SQLCommand.CommandText = SQLStatement
        Try
            SQLDataReader = SQLCommand.ExecuteReader()
            While (SQLDataReader.Read())
                SHardgoodComponent = LoadThinHardgoodComponent(SQLDataReader)
                SList.Add(SHardgoodComponent)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not SQLDataReader Is Nothing Then
                If Not SQLDataReader.IsClosed Then SQLDataReader.Close()
            End If
            SQLConnection.Close()
            SQLCommand.Dispose()
            SQLConnection.Dispose()
        End Try
        Return SList
    End Function
#End Region

#Region "Trasfer"
    ''' <summary>
    ''' Runs on the caller's command, so it uses that command's connection and any transaction the
    ''' caller set, and it replaces its CommandText. The type string picks the table, and an
    ''' unrecognised type falls back to tblHardgoods.
    ''' </summary>
    Public Function GetHargoodVendorCode(ByVal HardgoodId As Integer, ByVal HardgoodType As String, ByVal Command As SqlCommand) As String
        Dim VendorCode As String
        Try
            Dim SQLStatement As String
            If HardgoodType = "Sleeve" Then
                SQLStatement = " SELECT  VendorCode FROM tblSleeves WHERE SleeveId = " & HardgoodId.ToString
            ElseIf HardgoodType = "Pick" Then
                SQLStatement = " SELECT  VendorCode FROM tblPicks WHERE PickId = " & HardgoodId.ToString
            ElseIf HardgoodType = "Candle" Then
                SQLStatement = " SELECT  VendorCode FROM tblCandles WHERE CandleId = " & HardgoodId.ToString
            ElseIf HardgoodType = "Container" Then
                SQLStatement = " SELECT  VendorCode FROM tblContainers WHERE ContainerId = " & HardgoodId.ToString
            ElseIf HardgoodType = "Cardboard" Then
                SQLStatement = " SELECT VendorCode FROM tblCardboards WHERE CardboardId = " & HardgoodId.ToString
            Else
                SQLStatement = "SELECT VendorCode FROM tblHardgoods WHERE HardgoodId =  " & HardgoodId.ToString
            End If
            Command.CommandText = SQLStatement
            ' If no row matches, ExecuteScalar returns Nothing and ToString throws. That
            ' exception, like any other, is caught below, so a missing record and a failed query
            ' both give "".
            VendorCode = Command.ExecuteScalar.ToString.Trim
        Catch ex As Exception
            VendorCode = ""
        End Try
        Return VendorCode
    End Function

    ''' <summary>
    ''' Searches only tblHardgoods and uses the first matching row. It returns Nothing when nothing
    ''' matches; a failed read throws. A TransferHardgoodBy value other than the three listed leaves the
    ''' command text empty, so the read fails.
    ''' </summary>
    Public Function GetHardgoodExternal(ByVal Hardgood As ThinHardgood, ByVal TransferHardgoodBy As String) As ThinHardgood
        Dim SHardgood As ThinHardgood
        Dim SQLConnection As New SqlConnection(ConnString)
        Dim SQLCommand As New SqlCommand
        Dim SQLDataReader As IDataReader
        Dim SQLStatement As String = ""

        ' Exactly one column is compared, chosen by the TransferHardgoodBy text, with the value
        ' inlined through FormatSQLString. Name matches can hit several rows, and only the first
        ' is read.
        If TransferHardgoodBy = "Name" Then
            SQLStatement = "SELECT * FROM tblHardgoods WHERE Name = " + FormatSQLString(Hardgood.Name)
        ElseIf TransferHardgoodBy = "IntegrationCode" Then
            SQLStatement = "SELECT * FROM tblHardgoods WHERE IntegrationCode = " + FormatSQLString(Hardgood.IntegrationCode)
        ElseIf TransferHardgoodBy = "VendorCode" Then
            SQLStatement = "SELECT * FROM tblHardgoods WHERE VendorCode = " + FormatSQLString(Hardgood.VendorCode)
        End If
        SQLConnection.Open()
        SQLCommand.Connection = SQLConnection
        SQLCommand.CommandText = SQLStatement
        Try
            SQLDataReader = SQLCommand.ExecuteReader()
            If SQLDataReader.Read Then
                SHardgood = LoadHardgood(SQLDataReader)
                ' Only the type name is set here. The code stays as LoadHardgood left it, unlike
                ' GetHardgoods, which also sets "HG".
                SHardgood.HardgoodType.Name = "Other"
            Else
                SHardgood = Nothing
            End If
        Catch ex As Exception
            ' A bare Throw passes the exception on with its original stack trace.
            Throw
        Finally
            If Not SQLDataReader Is Nothing Then
                If Not SQLDataReader.IsClosed Then
                    SQLDataReader.Close()
                    SQLDataReader.Dispose()
                End If
            End If
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLCommand.Dispose()
        End Try
        Return SHardgood
    End Function

#End Region

    ''' <summary>
    ''' Accepts sort columns made only of letters, digits, underscores, dots, square brackets,
    ''' commas and spaces, so "Name, HardgoodId" passes and "Name;x" fails. The mode must be ASC,
    ''' DESC or blank, with whitespace allowed around it and any letter case: "ASC " and "desc"
    ''' pass, "DESCENDING" fails. Nothing counts as an empty string, and empty input passes both
    ''' checks.
    ''' </summary>
    Private Shared Function IsSafeSortClause(ByVal SortBy As String, ByVal SortMode As String) As Boolean
        Return Regex.IsMatch(If(SortBy, ""), "^[A-Za-z0-9_\.\[\], ]*$") AndAlso _
            Regex.IsMatch(If(SortMode, ""), "^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase)
    End Function

End Class

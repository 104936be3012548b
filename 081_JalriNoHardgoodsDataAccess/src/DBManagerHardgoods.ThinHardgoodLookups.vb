' Reads and updates hardgood rows kept in per-kind tables (sleeves, picks, candles, containers,
' cardboards and a general hardgoods table) for a data manager that inherits ConnString,
' FormatSQLString and the row loaders from DBManagerCommon or its other partial files. Each lookup
' maps a type string to one or more table names and derives the id column and the type label from
' each table name. It then runs a SELECT, joined with UNION when several tables apply, and passes
' the first row to LoadThinHardgood. Every method opens and disposes its own connection except the
' last overload, which runs on a caller-supplied command.
Option Explicit On

Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities

Partial Public Class DBManagerHardgoods
    Inherits DBManagerCommon

#Region "UPDATE"
    ''' <summary>
    ''' Writes a pick's editable fields back to tblPicks, matching on ForeignId (taken from Pick.Id)
    ''' and OwnerCompanyId, so the same Id under another owner is left alone. The values are spliced
    ''' into the SQL text through FormatSQLString rather than bound as parameters. Zero matching
    ''' rows is not checked and passes silently.
    ''' </summary>
    Public Sub UpdatePickIntercom(ByVal Pick As Pick)

        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim sSQL As String

        sSQL = "UPDATE tblPicks SET"
        sSQL += " Name = " + FormatSQLString(Pick.Name)
        sSQL += ", VendorId = " + FormatSQLString(Pick.VendorId)
        sSQL += ", VendorCode = " + FormatSQLString(Pick.VendorCode)
        sSQL += ", Cost = " + FormatSQLString(Pick.Cost)
        sSQL += ", Length = " + FormatSQLString(Pick.Length)
        ' The Is test compares against the DBNull singleton, so only a Description that holds
        ' DBNull.Value writes SQL NULL; any other value, including an empty string, goes through
        ' FormatSQLString.
        If Pick.Description Is DBNull.Value Then
            sSQL += ", Description = NULL"
        Else
            sSQL += ", Description = " + FormatSQLString(Pick.Description)
        End If
        ' The timestamp comes from the database server's clock, not the application's.
        sSQL += ", DateModified = GETDATE()"
        sSQL += " WHERE ForeignId = " + FormatSQLString(Pick.Id)
        sSQL += " AND OwnerCompanyId = " + FormatSQLString(Pick.OwnerId)

        Try

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()

        Catch ex As Exception

            ' Any failure is rethrown to the caller after the Finally block closes the connection
            ' and disposes the command.
            Throw ex

        Finally

            cn.Close()
            cmd.Dispose()
            cn.Dispose()

        End Try

    End Sub

#End Region

#Region "SELECT"

#Region "Lookup Lists"

    ''' <summary>
    ''' Returns every row of tblHardgoodRecipeProperties as a list, in whatever order the server
    ''' returns them, and an empty list when the table is empty. Id and Name must be non-null in
    ''' each row, because CInt and CStr are applied without a null check.
    ''' </summary>
    Public Function GetHardgoodRecipeProperties() As List(Of HardgoodRecipeProperty)

        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rdr As SqlClient.SqlDataReader = Nothing
        Dim sSQL As String
        Dim HardgoodRecipeProperties As New List(Of HardgoodRecipeProperty)

        'build query
        sSQL = "SELECT * FROM tblHardgoodRecipeProperties"

        ' The connection is opened before the Try, so a failure to open propagates straight to the
        ' caller.
        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = sSQL

        'execute query
        Try

            rdr = cmd.ExecuteReader

            While rdr.Read

                Dim HardgoodRecipeProperty As New HardgoodRecipeProperty

                HardgoodRecipeProperty.Id = CInt(rdr("HardgoodRecipePropertyId"))
                HardgoodRecipeProperty.Name = CStr(rdr("Name")).Trim

                ' The ordinals are looked up by column name so that IsDBNull can test each
                ' optional column. When a column is NULL, the matching property keeps whatever
                ' default HardgoodRecipeProperty gives it.
                Dim iDataType As Object = rdr.GetOrdinal("DataType")
                Dim iMaxLength As Object = rdr.GetOrdinal("MaxLength")
                Dim iHardgoodType As Object = rdr.GetOrdinal("HardgoodType")
                Dim iHardgoodSubType As Object = rdr.GetOrdinal("HardgoodSubType")
                Dim iClientValidatorFunction As Object = rdr.GetOrdinal("ClientValidatorFunction")

                ' Only Name and DataType are trimmed; HardgoodType, HardgoodSubType and
                ' ClientValidatorFunction are stored exactly as read.
                If Not rdr.IsDBNull(CInt(iDataType)) Then HardgoodRecipeProperty.DataType = CStr(rdr("DataType")).Trim
                If Not rdr.IsDBNull(CInt(iMaxLength)) Then HardgoodRecipeProperty.MaxLength = CInt(rdr("MaxLength"))
                If Not rdr.IsDBNull(CInt(iHardgoodType)) Then HardgoodRecipeProperty.HardgoodType = CStr(rdr("HardgoodType"))
                If Not rdr.IsDBNull(CInt(iHardgoodSubType)) Then HardgoodRecipeProperty.HardgoodSubType = CStr(rdr("HardgoodSubType"))
                If Not rdr.IsDBNull(CInt(iClientValidatorFunction)) Then HardgoodRecipeProperty.ClientValidatorFunction = CStr(rdr("ClientValidatorFunction"))

                HardgoodRecipeProperties.Add(HardgoodRecipeProperty)

            End While

        Catch ex As Exception

            Throw ex

        Finally

            ' The reader is closed before the connection so its resources are released in order;
            ' rdr stays Nothing if ExecuteReader itself failed.
            If Not rdr Is Nothing Then
                If rdr.IsClosed = False Then
                    rdr.Close()
                End If
            End If

            cn.Close()
            cn.Dispose()
            cmd.Dispose()

        End Try

        Return HardgoodRecipeProperties

    End Function

#End Region

#Region "Add Flower/Hardgood Component Screen"

    ''' <summary>
    ''' Looks up one hardgood by its numeric id within the table chosen by HardgoodType, returning
    ''' Nothing when no row has that id. Only this lookup trims the type before matching, so " pick
    ''' " still selects tblPicks here.
    ''' </summary>
    Public Function GetThinHardgoodFromIdAndType(ByVal Id As Integer, ByVal HardgoodType As String) As ThinHardgood

        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rdr As IDataReader = Nothing
        Dim sSQL, sTable1, sIdName1, sBaseName1 As String
        Dim ThinHardgood As New ThinHardgood

        sSQL = String.Empty
        sTable1 = String.Empty
        sIdName1 = String.Empty
        sBaseName1 = String.Empty

        ' Any type not listed, including "other", reads tblHardgoods. A Nothing HardgoodType
        ' throws NullReferenceException before any connection opens.
        Select Case HardgoodType.Trim.ToLower
            Case "sleeve" : sTable1 = "tblSleeves"
            Case "pick" : sTable1 = "tblPicks"
            Case "candle" : sTable1 = "tblCandles"
            Case "container" : sTable1 = "tblContainers"
            Case "cardboard" : sTable1 = "tblCardboards"
            Case "other" : sTable1 = "tblHardgoods"
            Case Else : sTable1 = "tblHardgoods"
        End Select
        ' The id column and the type label are derived from the table name. For example,
        ' "tblSleeves" becomes "Sleeves", then "Sleeve" after dropping the last character, so the
        ' id column is "SleeveId" and the label is 'Sleeve'. "tblHardgoods" gives "HardgoodId"
        ' and, after the Replace, the label 'Other'.
        sBaseName1 = sTable1.Replace("tbl", "")
        sBaseName1 = sBaseName1.Substring(0, sBaseName1.Length - 1)
        sIdName1 = sBaseName1 & "Id"
        sSQL &= " SELECT " & sIdName1 & " AS HardgoodId,'" & sBaseName1.Replace("Hardgood", "Other") & "' AS Type, Name"
        sSQL &= " FROM " & sTable1
        ' The integer id is written into the SQL as a quoted literal; because it comes from
        ' Integer.ToString it contains only digits and an optional minus sign.
        sSQL &= " WHERE " & sIdName1 & " = '" & Id.ToString & "'"

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = sSQL
        Try
            rdr = cmd.ExecuteReader
            ' Only the first row is read. On no match the pre-built ThinHardgood is replaced by
            ' Nothing, so callers test for Nothing to detect "not found".
            If rdr.Read Then
                ThinHardgood = LoadThinHardgood(rdr)
            Else
                ThinHardgood = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not rdr Is Nothing Then
                If Not rdr.IsClosed Then
                    rdr.Close()
                    rdr.Dispose()
                End If
            End If
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
        Return ThinHardgood

    End Function

    ''' <summary>
    ''' Looks up a hardgood by name within the table chosen by HardgoodType and fills its VendorCode
    ''' from the argument or from the stored record. Unlike the id lookup, the type is not trimmed,
    ''' so padded type strings fall through to tblHardgoods.
    ''' </summary>
    Public Function GetThinHardgoodFromNameAndType(ByVal HardgoodName As String, ByVal HardgoodType As String, ByVal VendorCode As String) As ThinHardgood

        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rdr As IDataReader = Nothing
        Dim sSQL, sTable1, sIdName1, sBaseName1 As String
        Dim ThinHardgood As New ThinHardgood

        sSQL = String.Empty
        sTable1 = String.Empty
        sIdName1 = String.Empty
        sBaseName1 = String.Empty
        HardgoodName = HardgoodName.ToUpper

        Select Case HardgoodType.ToLower
            Case "sleeve" : sTable1 = "tblSleeves"
            Case "pick" : sTable1 = "tblPicks"
            Case "candle" : sTable1 = "tblCandles"
            Case "container" : sTable1 = "tblContainers"
            Case "cardboard" : sTable1 = "tblCardboards"
            Case "other" : sTable1 = "tblHardgoods"
            Case Else : sTable1 = "tblHardgoods"
        End Select
        sBaseName1 = sTable1.Replace("tbl", "")
        sBaseName1 = sBaseName1.Substring(0, sBaseName1.Length - 1)
        sIdName1 = sBaseName1 & "Id"
        sSQL &= " SELECT " & sIdName1 & " AS HardgoodId,'" & sBaseName1.Replace("Hardgood", "Other") & "' AS Type, Name"
        sSQL &= " FROM " & sTable1
        ' The name is passed as a bound parameter; the SQL trims and lower-cases the stored Name
        ' column before comparing it.
        sSQL &= " WHERE RTRIM(LTRIM(LOWER(NAME))) = @HardgoodName"

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@HardgoodName", HardgoodName)
        Try
            rdr = cmd.ExecuteReader
            If rdr.Read Then
                ThinHardgood = LoadThinHardgood(rdr)
                ' A blank vendor code falls back to the stored code, looked up by the found id
                ' and type. A Nothing vendor code throws here.
                If (VendorCode.Trim = "") Then
                    ThinHardgood.VendorCode = GetHardgoodVendorCode(ThinHardgood.Id, ThinHardgood.HardgoodType).ToString().Trim
                Else
                    ThinHardgood.VendorCode = VendorCode.Trim
                End If
            Else
                ThinHardgood = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not rdr Is Nothing Then
                If Not rdr.IsClosed Then
                    rdr.Close()
                    rdr.Dispose()
                End If
            End If
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
        Return ThinHardgood

    End Function

    ''' <summary>
    ''' Looks up a hardgood by exact VendorCode within one table chosen by HardgoodType. A Nothing
    ''' VendorCode is bound as an empty string, but the returned object's VendorCode is set to the
    ''' original argument, which may be Nothing.
    ''' </summary>
    Public Function GetThinHardgoodFromVendorCodeAndType(ByVal VendorCode As String, ByVal HardgoodType As String) As ThinHardgood

        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rdr As IDataReader = Nothing
        Dim sSQL, sTable1, sIdName1, sBaseName1 As String
        Dim ThinHardgood As New ThinHardgood

        sSQL = String.Empty
        sTable1 = String.Empty
        sIdName1 = String.Empty
        sBaseName1 = String.Empty

        Select Case HardgoodType.ToLower
            Case "sleeve" : sTable1 = "tblSleeves"
            Case "pick" : sTable1 = "tblPicks"
            Case "candle" : sTable1 = "tblCandles"
            Case "container" : sTable1 = "tblContainers"
            Case "cardboard" : sTable1 = "tblCardboards"
            Case "other" : sTable1 = "tblHardgoods"
            Case Else : sTable1 = "tblHardgoods"
        End Select
        sBaseName1 = sTable1.Replace("tbl", "")
        sBaseName1 = sBaseName1.Substring(0, sBaseName1.Length - 1)
        sIdName1 = sBaseName1 & "Id"
        sSQL &= " SELECT " & sIdName1 & " AS HardgoodId,'" & sBaseName1.Replace("Hardgood", "Other") & "' AS Type, Name"
        sSQL &= " FROM " & sTable1
        sSQL &= " WHERE VendorCode = @VendorCode"

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@VendorCode", If(VendorCode, String.Empty))
        Try
            rdr = cmd.ExecuteReader
            If rdr.Read Then
                ThinHardgood = LoadThinHardgood(rdr)
                ThinHardgood.VendorCode = VendorCode
            Else
                ThinHardgood = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not rdr Is Nothing Then
                If Not rdr.IsClosed Then
                    rdr.Close()
                    rdr.Dispose()
                End If
            End If
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
        Return ThinHardgood

    End Function

    ''' <summary>
    ''' Finds a hardgood by integration code across the tables that the type string maps to. Unlike
    ''' the other lookups, when no row matches it returns the empty ThinHardgood created above
    ''' rather than Nothing. Any exception while reading is turned into a Nothing result instead of
    ''' being thrown.
    ''' </summary>
    Public Function GetThinHardgoodFromJalreRiaIntegrationCode(ByVal IntegrationCode As String, ByVal JalreRiaHardgoodType As String) As ThinHardgood

        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rdr As IDataReader = Nothing
        Dim sSQL, sTable, sIdName, sBaseName As String
        Dim ThinHardgood As New ThinHardgood

        sSQL = ""

        Dim sTableList As New List(Of String)

        ' Types other than the four listed leave sTableList empty. Then sSQL stays "" and the
        ' Substring call below throws ArgumentOutOfRangeException outside the Try, before the
        ' connection opens.
        Select Case JalreRiaHardgoodType.ToLower
            Case "sleeve" : sTableList.Add("tblSleeves")
            Case "food", "tiplabel" : sTableList.Add("tblHardgoods")
            ' The "miscellane" case searches four tables in one query by combining a SELECT per
            ' table with UNION.
            Case "miscellane" : sTableList.Add("tblPicks") : sTableList.Add("tblCandles") : sTableList.Add("tblContainers") : sTableList.Add("tblCardboards") 'facade to select by integration code across lots of tables
        End Select

        For Each sTable In sTableList
            sBaseName = sTable.Replace("tbl", "")
            sBaseName = sBaseName.Substring(0, sBaseName.Length - 1)
            sIdName = sBaseName & "Id"
            ' This query selects only HardgoodId and Type, with no Name column, unlike the other
            ' lookups that feed LoadThinHardgood.
            sSQL &= " SELECT " & sIdName & " AS HardgoodId,'" & sBaseName.Replace("Hardgood", "Other") & "' AS Type"
            sSQL &= " FROM " & sTable
            sSQL &= " WHERE IntegrationCode = @IntegrationCode"
            sSQL &= " UNION "
        Next sTable
        ' The number 7 is the length of " UNION ", so the trailing separator after the last SELECT
        ' is removed. With two tables, "A UNION B UNION " becomes "A UNION B".
        sSQL = sSQL.Substring(0, sSQL.Length - 7)

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@IntegrationCode", If(IntegrationCode, String.Empty))
        Try
            rdr = cmd.ExecuteReader
            ' With several tables, only the first row returned is used; the query has no ORDER BY,
            ' so which table wins on duplicate codes is not fixed.
            If rdr.Read Then ThinHardgood = LoadThinHardgood(rdr)
        Catch ex As Exception
            ThinHardgood = Nothing
        Finally
            If Not rdr Is Nothing Then
                If Not rdr.IsClosed Then
                    rdr.Close()
                    rdr.Dispose()
                End If
            End If
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
        Return ThinHardgood

    End Function

    ''' <summary>
    ''' Finds a hardgood by VendorCode across the tables that the type string maps to; an empty type
    ''' string searches all six tables. It returns Nothing on no match and copies the argument into
    ''' the result's VendorCode.
    ''' </summary>
    Public Function GetThinHardgoodFromVendorCode(ByVal VendorCode As String, ByVal JalreRiaHardgoodType As String) As ThinHardgood

        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rdr As IDataReader = Nothing
        Dim sSQL, sTable, sIdName, sBaseName As String
        Dim ThinHardgood As New ThinHardgood

        sSQL = ""

        Dim sTableList As New List(Of String)

        ' Any unlisted type, including a Nothing-free value such as "candle", leaves the table
        ' list empty, and the Substring below then throws. A Nothing type throws
        ' NullReferenceException here.
        Select Case JalreRiaHardgoodType.ToLower
            Case "sleeve" : sTableList.Add("tblSleeves")
            Case "food", "tiplabel", "upclabel", "shippinglabel" : sTableList.Add("tblHardgoods")
            Case "pick" : sTableList.Add("tblPicks")
            Case "miscellane" : sTableList.Add("tblPicks") : sTableList.Add("tblCandles") : sTableList.Add("tblContainers") : sTableList.Add("tblCardboards") 'facade to select by vendor code across lots of tables
            Case "" 'for a global search
                sTableList.Add("tblSleeves")
                sTableList.Add("tblPicks")
                sTableList.Add("tblCandles")
                sTableList.Add("tblContainers")
                sTableList.Add("tblCardboards")
                sTableList.Add("tblHardgoods")
        End Select

        For Each sTable In sTableList
            sBaseName = sTable.Replace("tbl", "")
            sBaseName = sBaseName.Substring(0, sBaseName.Length - 1)
            sIdName = sBaseName & "Id"
            ' Every branch of the UNION yields the same three columns, HardgoodId, Type and Name,
            ' which UNION requires. Because each branch carries a different Type literal,
            ' duplicate removal only merges identical rows from the same table.
            sSQL &= " SELECT " & sIdName & " AS HardgoodId,'" & sBaseName.Replace("Hardgood", "Other") & "' AS Type, Name"
            sSQL &= " FROM " & sTable
            sSQL &= " WHERE VendorCode = @VendorCode"
            sSQL &= " UNION "
        Next sTable
        sSQL = sSQL.Substring(0, sSQL.Length - 7)

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@VendorCode", If(VendorCode, String.Empty))
        Try
            rdr = cmd.ExecuteReader
            If rdr.Read Then
                ThinHardgood = LoadThinHardgood(rdr)
                ThinHardgood.VendorCode = VendorCode
            Else
                ThinHardgood = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not rdr Is Nothing Then
                If Not rdr.IsClosed Then
                    rdr.Close()
                    rdr.Dispose()
                End If
            End If
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
        Return ThinHardgood

    End Function

    ''' <summary>
    ''' Same vendor-code search as the two-argument overload, but it runs on a command supplied by
    ''' the caller, whose connection and any transaction the caller owns and must already have
    ''' opened; only the reader is closed here. Unlike that overload, "pick", "upclabel" and
    ''' "shippinglabel" map to no table here, and the result's VendorCode is not set.
    ''' </summary>
    Public Function GetThinHardgoodFromVendorCode(ByVal VendorCode As String, ByVal JalreRiaHardgoodType As String, ByVal Command As SqlClient.SqlCommand) As ThinHardgood

        Dim rdr As IDataReader = Nothing
        Dim sSQL, sTable, sIdName, sBaseName As String
        Dim ThinHardgood As New ThinHardgood

        sSQL = ""

        Dim sTableList As New List(Of String)

        Select Case JalreRiaHardgoodType.ToLower
            Case "sleeve" : sTableList.Add("tblSleeves")
            Case "food", "tiplabel" : sTableList.Add("tblHardgoods")
            Case "miscellane" : sTableList.Add("tblPicks") : sTableList.Add("tblCandles") : sTableList.Add("tblContainers") : sTableList.Add("tblCardboards") 'facade to select by vendor code across lots of tables
            Case "" 'for a global search
                sTableList.Add("tblSleeves")
                sTableList.Add("tblPicks")
                sTableList.Add("tblCandles")
                sTableList.Add("tblContainers")
                sTableList.Add("tblCardboards")
                sTableList.Add("tblHardgoods")
        End Select

        For Each sTable In sTableList
            sBaseName = sTable.Replace("tbl", "")
            sBaseName = sBaseName.Substring(0, sBaseName.Length - 1)
            sIdName = sBaseName & "Id"
            sSQL &= " SELECT " & sIdName & " AS HardgoodId,'" & sBaseName.Replace("Hardgood", "Other") & "' AS Type, Name"
            sSQL &= " FROM " & sTable
            sSQL &= " WHERE VendorCode = @VendorCode"
            sSQL &= " UNION "
        Next sTable
        sSQL = sSQL.Substring(0, sSQL.Length - 7)

        ' Overwriting CommandText and reusing an existing @VendorCode parameter lets the same
        ' command be passed to this method repeatedly without adding a second parameter of that
        ' name.
        Command.CommandText = sSQL
        If Command.Parameters.Contains("@VendorCode") Then
            Command.Parameters("@VendorCode").Value = If(VendorCode, String.Empty)
        Else
            Command.Parameters.AddWithValue("@VendorCode", If(VendorCode, String.Empty))
        End If
        Try
            rdr = Command.ExecuteReader
            If rdr.Read Then
                ThinHardgood = LoadThinHardgood(rdr)
            Else
                ThinHardgood = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            ' The connection is deliberately not closed here, since it belongs to the caller's
            ' command.
            If Not rdr Is Nothing Then
                If Not rdr.IsClosed Then
                    rdr.Close()
                    rdr.Dispose()
                End If
            End If
        End Try
        Return ThinHardgood

    End Function

#End Region

#End Region

End Class

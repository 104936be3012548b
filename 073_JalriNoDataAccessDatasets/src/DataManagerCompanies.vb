Imports System.Data
Imports System.Data.SqlClient
Imports System.IO

Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
''' <summary>
''' Data-access class for companies, seasons, departments, printing tasks, mail alerts and
''' geography. Reads mostly go through the inherited GetDataTable and GetScalar. Writes open their
''' own SqlConnection from Me.ConnectionString and close and dispose it in a Finally block. Most
''' write methods catch every exception and report failure as False. Callers must check the Boolean
''' result, because no exception reaches them.
''' </summary>
Public Class DataManagerCompanies
    Inherits JalriNo.DataAccess.Datasets.DataManagerCommon

    ''' <summary>
    ''' The values are set explicitly from 1 to 4, so each member keeps its number if the members
    ''' are reordered.
    ''' </summary>
    Public Enum Action
        Add = 1
        Delete = 2
        Update = 3
        Read = 4
    End Enum

    ''' <summary>
    ''' GetCompanyAddress fills this structure. It never assigns AccountNumber, Code, CustomerGroup
    ''' or Carrier, so those fields stay Nothing when the structure comes from that method.
    ''' </summary>
    Public Structure Address
        Dim Name As String
        Dim AccountNumber As String
        Dim Street As String
        Dim City As String
        Dim State As String
        Dim StateCode As String
        Dim ZipCode As String
        Dim TollFree As String
        Dim Phone As String
        Dim Mobile As String
        Dim Fax As String
        Dim Code As String
        Dim CustomerGroup As String
        Dim Carrier As String
        Dim BusinessName As String
        Dim NIT As String
        Dim CountryPhoneCode As String
        Dim CityPhoneCode As String
        Dim Email As String
    End Structure
    ''' <summary>
    ''' No values are given, so Flowers is 0, Hardgoods 1, Insurances 2 and JobAgencies 3. Inserting
    ''' a member before the end renumbers every member after it, which changes any number already
    ''' stored.
    ''' </summary>
    Public Enum VendorTypes

        Flowers
        Hardgoods
        Insurances
        JobAgencies

    End Enum
    ''' <summary>
    ''' Every method reads Me.ConnectionString, so the string passed here decides which database all
    ''' calls of this instance use.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")
    End Sub

#Region "Companies"

    ''' <summary>
    ''' Finds the local company, which is the tblCompanies row with CompanyId 0. Its GlobalCompanyId
    ''' selects the tblGlobalCompanies row, and that row's Code is returned trimmed. Any failure
    ''' inside the Try block yields "" instead of an exception.
    ''' </summary>
    Public Function GetLocalCompanyCode() As String

        Dim sqlQuery As String
        Dim code As String = ""
        Dim sqlconTalreVikERP As New SqlConnection(Me.ConnectionString)
        Dim sqlcomTalreVikERP As New SqlCommand

        ' The connection is opened before the Try, so a failure to open is not caught and reaches
        ' the caller.
        sqlconTalreVikERP.Open()
        sqlcomTalreVikERP.Connection = sqlconTalreVikERP

        sqlQuery = "SELECT Code FROM tblGlobalCompanies WHERE GlobalCompanyId = "
        sqlQuery += " (SELECT GlobalCompanyId FROM tblCompanies WHERE CompanyId = 0)"

        Try

            sqlcomTalreVikERP.CommandText = sqlQuery
            ' When no row matches, ExecuteScalar returns Nothing, CType gives Nothing, and .Trim
            ' throws. A NULL Code gives DBNull, and the cast throws. Both exceptions land in the
            ' Catch and return "".
            code = CType(sqlcomTalreVikERP.ExecuteScalar(), String).Trim

        Catch ex As Exception
            code = ""

        Finally
            sqlconTalreVikERP.Close()
            sqlconTalreVikERP.Dispose()
            sqlcomTalreVikERP.Dispose()
        End Try

        Return code

    End Function

    ''' <summary>
    ''' Returns every company row, sorted by Name.
    ''' </summary>
    Public Function GetCompanies() As DataTable

        Dim sqlQuery As String

        sqlQuery = "SELECT * FROM tblCompanies ORDER BY Name"
        Return Me.GetDataTable(sqlQuery)

    End Function

    ''' <summary>
    ''' Returns all companies sorted by a caller-chosen column. The column is checked against the
    ''' real table schema, not against a fixed list. Example: SortBy "[name]" with SortMode "desc"
    ''' becomes sortColumn "name". The check finds the column case-insensitively, and the query ends
    ''' "ORDER BY [Name] DESC", using the schema's spelling of the column.
    ''' </summary>
    Public Function GetCompanies(ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim sqlQuery As String = "SELECT * FROM tblCompanies"

        ' TOP 0 returns no rows but still carries the full column list, which is what the check
        ' below needs.
        Dim companyColumns As DataTable = Me.GetDataTable("SELECT TOP 0 * FROM tblCompanies")
        ' A Nothing SortBy becomes "". Surrounding brackets are stripped so that "[Name]" and
        ' "Name" both match. An empty name is never a column, so it throws.
        Dim sortColumn As String = If(SortBy, "").Trim().TrimStart("["c).TrimEnd("]"c)
        If companyColumns Is Nothing OrElse Not companyColumns.Columns.Contains(sortColumn) Then
            Throw New ArgumentException("Unknown sort column.", "SortBy")
        End If

        ' A Nothing or empty SortMode is allowed and leaves the direction blank, which means
        ' ascending. Any other value must be ASC or DESC in any letter case.
        Dim sortDirection As String = If(SortMode, "").Trim().ToUpperInvariant()
        If sortDirection <> "" AndAlso sortDirection <> "ASC" AndAlso sortDirection <> "DESC" Then
            Throw New ArgumentException("Unknown sort mode.", "SortMode")
        End If

        ' The name comes from the schema column rather than from the caller's text, and any "]" is
        ' doubled, so the bracketed identifier stays closed.
        sqlQuery += " " & "ORDER BY" & " [" & companyColumns.Columns(sortColumn).ColumnName.Replace("]", "]]") & "] " & sortDirection

        Return Me.GetDataTable(sqlQuery)

    End Function

    ''' <summary>
    ''' CompanyId is an Integer, so its text is digits only and needs no quoting.
    ''' </summary>
    Public Function GetCompanyInfo(ByVal CompanyId As Integer) As DataTable

        Dim sqlQuery As String

        sqlQuery = "SELECT * FROM tblCompanies WHERE CompanyId = " & CompanyId.ToString()
        Return Me.GetDataTable(sqlQuery)

    End Function

    ''' <summary>
    ''' Returns the Logo column as text, or Nothing when the stored value is NULL.
    ''' </summary>
    Public Function GetCompanyLogo(CompanyId As Integer) As String

        Dim sqlQuery As String = "SELECT Logo FROM tblCompanies WHERE CompanyId = " & CompanyId.ToString()
        Dim result = Me.GetScalar(sqlQuery)

        If (result Is DBNull.Value) Then
            Return Nothing
        Else
            Return result.ToString
        End If

    End Function

    ''' <summary>
    ''' Builds an Address from the first tblCompanies row with this id. When no row exists, the
    ''' returned structure has every field Nothing. When a row exists, each NULL column becomes ""
    ''' and other values are trimmed, so callers can tell the two cases apart.
    ''' </summary>
    Public Function GetCompanyAddress(ByVal CompanyId As Integer) As Address

        Dim sqlQuery As String
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim companyAddress As New Address

        sqlQuery = "SELECT * FROM tblCompanies WHERE CompanyId = " & CompanyId.ToString()
        dt = Me.GetDataTable(sqlQuery)

        ' The early return hands back the untouched New Address, so its fields are Nothing rather
        ' than "".
        If dt.Rows.Count = 0 Then Return companyAddress

        dr = dt.Rows(0)

        With companyAddress

            If Not (dr("Name") Is DBNull.Value) Then
                .Name = CType(dr("Name"), String).Trim()
            Else
                .Name = ""
            End If
            ' The table column Address maps to the Street field, not to the structure's name.
            If Not (dr("Address") Is DBNull.Value) Then
                .Street = CType(dr("Address"), String).Trim()
            Else
                .Street = ""
            End If
            If Not (dr("City") Is DBNull.Value) Then
                .City = CType(dr("City"), String).Trim()
            Else
                .City = ""
            End If
            ' The single State column fills both State and StateCode, so the two fields always
            ' hold the same text here.
            If Not (dr("State") Is DBNull.Value) Then
                .State = CType(dr("State"), String).Trim()
                .StateCode = CType(dr("State"), String).Trim()
            Else
                .State = ""
                .StateCode = ""
            End If
            If Not (dr("ZipCode") Is DBNull.Value) Then
                .ZipCode = CType(dr("ZipCode"), String).Trim()
            Else
                .ZipCode = ""
            End If
            ' The PhoneNumber, TollFreeNumber and MobileNumber columns map to the shorter field
            ' names Phone, TollFree and Mobile.
            If Not (dr("PhoneNumber") Is DBNull.Value) Then
                .Phone = CType(dr("PhoneNumber"), String).Trim()
            Else
                .Phone = ""
            End If
            If Not (dr("Fax") Is DBNull.Value) Then
                .Fax = CType(dr("Fax"), String).Trim()
            Else
                .Fax = ""
            End If
            If Not (dr("TollFreeNumber") Is DBNull.Value) Then
                .TollFree = CType(dr("TollFreeNumber"), String).Trim()
            Else
                .TollFree = ""
            End If
            If Not (dr("MobileNumber") Is DBNull.Value) Then
                .Mobile = CType(dr("MobileNumber"), String).Trim()
            Else
                .Mobile = ""
            End If
            If Not (dr("BusinessName") Is DBNull.Value) Then
                .BusinessName = CType(dr("BusinessName"), String).Trim()
            Else
                .BusinessName = ""
            End If

            If Not (dr("NIT") Is DBNull.Value) Then
                .NIT = CType(dr("NIT"), String).Trim()
            Else
                .NIT = ""
            End If

            If Not (dr("CountryPhoneCode") Is DBNull.Value) Then
                .CountryPhoneCode = CType(dr("CountryPhoneCode"), String).Trim()

            Else
                .CountryPhoneCode = ""
            End If
            If Not (dr("CountryPhoneCode") Is DBNull.Value) Then
                .CountryPhoneCode = CType(dr("CountryPhoneCode"), String).Trim()

            Else
                .CountryPhoneCode = ""
            End If

            If Not (dr("CityPhoneCode") Is DBNull.Value) Then
                .CityPhoneCode = CType(dr("CityPhoneCode"), String).Trim()

            Else
                .CityPhoneCode = ""
            End If


            If Not (dr("Email") Is DBNull.Value) Then
                .Email = CType(dr("Email"), String).Trim()
            Else
                .Email = ""
            End If


        End With

        Return companyAddress

    End Function

    ''' <summary>
    ''' A CompanyId of 0 returns every row of tblCompanies with no filter. Any other value is
    ''' matched against GlobalCompanyId in qryExternalCompanies, the same lookup
    ''' GetExternalCompanyInfo does.
    ''' </summary>
    Public Function GetPlantCompanyInfo(ByVal CompanyId As Integer) As DataTable

        Dim sqlQuery As String

        If CompanyId = 0 Then
            sqlQuery = "SELECT * FROM tblCompanies "
        Else
            sqlQuery = "SELECT * FROM qryExternalCompanies WHERE GlobalCompanyId = " & CompanyId.ToString()
        End If

        Return Me.GetDataTable(sqlQuery)


    End Function

    ''' <summary>
    ''' A GlobalCompanyId of 0 means no filter: every global company is returned.
    ''' </summary>
    Public Function GetGlobalCompanyInfo(ByVal GlobalCompanyId As Integer) As DataTable

        Dim sqlQuery As String

        If GlobalCompanyId = 0 Then
            sqlQuery = "SELECT * FROM tblGlobalCompanies "
        Else
            sqlQuery = "SELECT * FROM tblGlobalCompanies WHERE GlobalCompanyId = " & GlobalCompanyId.ToString()
        End If

        Return Me.GetDataTable(sqlQuery)


    End Function

#End Region

#Region "Seasons"

    ''' <summary>
    ''' With OnlyNames, only the id and name come back. Otherwise ISNULL turns NULL Color and
    ''' Abbreviation into '', so callers can read those two columns as strings without checking for
    ''' DBNull.
    ''' </summary>
    Public Function GetSeasons(ByVal OnlyNames As Boolean) As DataTable

        Dim sqlQuery As Object

        If OnlyNames Then
            sqlQuery = "SELECT SeasonId, Name FROM tblSeasons ORDER BY Name"
        Else
            sqlQuery = "SELECT SeasonId, Name, ISNULL(Color,'') AS Color," &
                    "	SeasonTransferCostId, GeneralColorId, IsUsedInPlantingAreas, ISNULL(Abbreviation,'') AS Abbreviation FROM tblSeasons ORDER BY Name"
        End If

        Return Me.GetDataTable(sqlQuery)

    End Function

    ''' <summary>
    ''' Returns the season's SeasonTransferCostId, with 0 standing for both a missing season and a
    ''' NULL value. Exceptions are rethrown to the caller after the Finally block closes the
    ''' connection.
    ''' </summary>
    Public Function GetSeasonTransferCostId(ByVal SeasonId As Integer) As Integer

        Dim SeasonTransferCostId As Integer
        Dim sqlconTalreVikERP As New SqlConnection(Me.ConnectionString)
        Dim sqlcomTalreVikERP As New SqlCommand

        Try

            sqlconTalreVikERP.Open()
            sqlcomTalreVikERP.Connection = sqlconTalreVikERP
            sqlcomTalreVikERP.CommandType = CommandType.Text

            sqlcomTalreVikERP.CommandText = "SELECT SeasonTransferCostId FROM tblSeasons WHERE SeasonId = " & SeasonId.ToString()
            Dim data = sqlcomTalreVikERP.ExecuteScalar()
            ' ExecuteScalar returns Nothing when no row matches and DBNull.Value when the column
            ' is NULL. Both cases are mapped to 0.
            If (data Is DBNull.Value) OrElse (data Is Nothing) Then

                SeasonTransferCostId = 0

            Else

                ' The Object-to-Integer conversion is implicit, so it relies on Option Strict
                ' being off.
                SeasonTransferCostId = data

            End If

        Catch ex As Exception
            Throw ex
        Finally
            sqlconTalreVikERP.Close()
            sqlconTalreVikERP.Dispose()
            sqlcomTalreVikERP.Dispose()

        End Try

        Return SeasonTransferCostId


    End Function

    ''' <summary>
    ''' Returns one year's season intervals, ordered by start month and day, then end month and day,
    ''' then name, so they read in calendar order.
    ''' </summary>
    Public Function GetSeasonIntervals(ByVal Year As Integer) As DataTable

        Dim sqlQuery As Object

        sqlQuery = "SELECT * FROM qrySeasonsAndIntervals"

        sqlQuery += " WHERE Year = " + Year.ToString()

        sqlQuery += " ORDER BY FirstMonth, FirstDay, LastMonth, LastDay, Name"

        Return Me.GetDataTable(sqlQuery)

    End Function

    ''' <summary>
    ''' Adds a season under the next id from GetNextID and returns False on any failure while
    ''' running the insert. The id is taken before the connection opens.
    ''' </summary>
    Public Function InsertSeason(ByVal Name As String, ByVal Color As String) As Boolean

        Dim sqlQuery As String
        Dim Id As Integer
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)
        Dim sqlComTalreVikERP As SqlCommand

        Id = Me.GetNextID("tblSeasons", "SeasonId")

        sqlQuery = "INSERT INTO tblSeasons (SeasonId, Name, Color) VALUES "
        ' Apostrophes are handled differently per column. Name swaps each one for a backtick, so
        ' the stored text changes. Color doubles it, which is SQL escaping and keeps the stored
        ' text. Example: Id 7, Name "Mother's Day", Color "Red" gives VALUES (7, 'Mother`s
        ' Day','Red').
        sqlQuery = sqlQuery & "(" + Id.ToString() + ", '" & Name.Replace("'", "`") & "','" + Replace(Color, "'", "''") + "')"

        Try
            sqlConTalreVikERP.Open()
            sqlComTalreVikERP = New SqlCommand(sqlQuery, sqlConTalreVikERP)
            sqlComTalreVikERP.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            sqlConTalreVikERP.Close()
            If sqlComTalreVikERP IsNot Nothing Then sqlComTalreVikERP.Dispose()
            sqlConTalreVikERP.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Sets the season's GeneralColorId and replaces its whole color list with ColorIds, all in one
    ''' transaction. Either every statement commits or none does, and any failure returns False. An
    ''' empty list leaves the season with no colors. A duplicate id is inserted twice unless a table
    ''' constraint rejects it, and a rejection rolls back the whole save.
    ''' </summary>
    Public Function SaveSeasonAndColors(ByVal ColorIds As List(Of Integer), ByVal SeasonId As Integer, ByVal GeneralColorId As Integer) As Boolean

        Dim sqlQuery As String
        Dim sqlTran As SqlTransaction
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)
        Dim sqlComTalreVikERP As New SqlCommand
        Dim Res As Boolean = True

        Try
            sqlConTalreVikERP.Open()
            ' The transaction can start only after Open. Every statement below runs under it
            ' because the command's Transaction property is set.
            sqlTran = sqlConTalreVikERP.BeginTransaction()
            sqlComTalreVikERP.Connection = sqlConTalreVikERP
            sqlComTalreVikERP.CommandType = CommandType.Text
            sqlComTalreVikERP.Transaction = sqlTran

            sqlQuery = " UPDATE tblSeasons SET GeneralColorId = " + GeneralColorId.ToString() + " WHERE SeasonId = " + SeasonId.ToString()
            sqlComTalreVikERP.CommandText = sqlQuery
            sqlComTalreVikERP.ExecuteNonQuery()

            ' Deleting before inserting makes ColorIds replace the stored colors instead of adding
            ' to them.
            sqlQuery = " DELETE tblSeasonAndColors WHERE SeasonId = " + SeasonId.ToString()
            sqlComTalreVikERP.CommandText = sqlQuery
            sqlComTalreVikERP.ExecuteNonQuery()

            For Each ColorItem As Integer In ColorIds

                sqlQuery = " INSERT INTO tblSeasonAndColors (SeasonId, ColorId) " &
                            " VALUES (" + SeasonId.ToString() + "," + ColorItem.ToString() + ")"

                sqlComTalreVikERP.CommandText = sqlQuery
                sqlComTalreVikERP.ExecuteNonQuery()

            Next

            ' The commit happens only after every insert succeeds. Any earlier exception skips it
            ' and goes to the rollback.
            sqlComTalreVikERP.Transaction.Commit()

        Catch ex As Exception
            ' If Open or BeginTransaction failed, no transaction was assigned, so the check avoids
            ' calling Rollback on Nothing.
            If sqlComTalreVikERP.Transaction IsNot Nothing Then sqlComTalreVikERP.Transaction.Rollback()
            Res = False
        Finally
            sqlConTalreVikERP.Close()
            sqlComTalreVikERP.Dispose()
            sqlConTalreVikERP.Dispose()
        End Try

        Return Res

    End Function

    ''' <summary>
    ''' The LEFT OUTER JOIN keeps season-color rows whose ColorId has no tblFlowerColors row. For
    ''' those rows, Name is DBNull.
    ''' </summary>
    Public Function GetSeasonAndColors(ByVal SeasonId As Integer) As DataTable

        Dim sqlQuery As String
        sqlQuery = " SELECT tblSeasonAndColors.SeasonAndColorId, tblSeasonAndColors.SeasonId, tblSeasonAndColors.ColorId, tblFlowerColors.Name" &
                   " FROM tblSeasonAndColors LEFT OUTER JOIN " &
                   " tblFlowerColors ON tblSeasonAndColors.ColorId = tblFlowerColors.ColorId WHERE tblSeasonAndColors.SeasonId = " + SeasonId.ToString()
        Return Me.GetDataTable(sqlQuery)

    End Function

    ''' <summary>
    ''' The affected-row count is ignored, so deleting an id that does not exist still returns True.
    ''' Only an exception gives False.
    ''' </summary>
    Public Function DeleteSeason(ByVal Id As Integer) As Boolean

        Dim sqlQuery As String
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)

        sqlQuery = "DELETE FROM tblSeasons WHERE SeasonId = " & Id.ToString()

        Dim sqlComTalreVikERP As SqlCommand

        Try
            sqlConTalreVikERP.Open()
            sqlComTalreVikERP = New SqlCommand(sqlQuery, sqlConTalreVikERP)
            sqlComTalreVikERP.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            sqlConTalreVikERP.Close()
            If sqlComTalreVikERP IsNot Nothing Then sqlComTalreVikERP.Dispose()
            sqlConTalreVikERP.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Uses the same apostrophe handling as InsertSeason: backticks in Name, doubled quotes in
    ''' Color. It returns True even when no season has this id.
    ''' </summary>
    Public Function UpdateSeason(ByVal Id As Integer, ByVal Name As String, ByVal Color As String) As Boolean

        Dim sqlQuery As String
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)

        sqlQuery = "UPDATE tblSeasons SET Name = '" & Name.Replace("'", "`") & "'"
        sqlQuery = sqlQuery & ", Color = '" + Replace(Color, "'", "''") + "'"
        sqlQuery = sqlQuery & " WHERE SeasonId = " & Id.ToString()

        Dim sqlComTalreVikERP As SqlCommand

        Try
            sqlConTalreVikERP.Open()
            sqlComTalreVikERP = New SqlCommand(sqlQuery, sqlConTalreVikERP)
            sqlComTalreVikERP.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            sqlConTalreVikERP.Close()
            If sqlComTalreVikERP IsNot Nothing Then sqlComTalreVikERP.Dispose()
            sqlConTalreVikERP.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes every season's id and name, ordered by name, to Seasons.xml in the General subfolder
    ''' of Path. FileMode.Create overwrites an existing file. The subfolder must already exist, or
    ''' FileStream throws. No exception is caught here.
    ''' </summary>
    Public Sub WriteXMLSeasons(ByVal Path As String, ByVal IncludeEveryday As Boolean)
        Dim fsStream As FileStream
        Dim mstrSQL As Object
        Dim Result As DataSet
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)
        Dim sqlDATalreVikERP As SqlDataAdapter
        Dim XMLFileName As String = Path & "/General/Seasons.xml"

        mstrSQL = "SELECT SeasonId, Name FROM tblSeasons"

        If Not IncludeEveryday Then

            ' Season id 0 is left out of the file only when IncludeEveryday is False.
            mstrSQL += " WHERE SeasonId <> 0"

        End If

        mstrSQL += " ORDER BY Name"

        sqlDATalreVikERP = New SqlDataAdapter(mstrSQL, sqlConTalreVikERP)
        Result = New DataSet
        ' Fill opens and closes the connection itself. The table name "tblSeasons" becomes the
        ' element name for each row in the written XML.
        sqlDATalreVikERP.Fill(Result, "tblSeasons")
        fsStream = New FileStream(XMLFileName, FileMode.Create, FileAccess.Write)
        Result.WriteXml(fsStream)
        fsStream.Close()
        Result.Dispose()
    End Sub

    ''' <summary>
    ''' Returns one string per day of the month listing the colors of every season interval covering
    ''' that day, comma-separated. A day no interval covers keeps the marker "Withe". Example for
    ''' month 3: an interval from month 2 day 20 to month 3 day 10 colored "Red" paints days 1 to
    ''' 10. A later interval from month 3 day 5 to day 15 colored "Blue" turns days 5 to 10 into
    ''' "Red,Blue" and days 11 to 15 into "Blue".
    ''' </summary>
    Public Function GetMonthColors(ByVal year As Integer, ByVal month As Integer) As Array
        Dim sqlCmd As Object
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim sqlcon As New SqlConnection(Me.ConnectionString)
        Dim sqlda As SqlDataAdapter
        Dim sqlcom As SqlCommand
        ' VB array bounds are inclusive, so this array has 32 elements, indexes 0 to 31. Day d is
        ' stored at index d - 1.
        Dim daysMonth(31) As String

        sqlCmd = "SELECT * FROM qrySeasonsAndIntervals WHERE [Year] = " + year.ToString()
        ' Only intervals with FirstMonth at or before the month and LastMonth at or after it are
        ' read. The ordering decides which color comes first in a day's list.
        sqlCmd += " AND (FirstMonth <= " + month.ToString() + " AND LastMonth >= " + month.ToString() + ")"
        sqlCmd += " ORDER BY FirstMonth, LastMonth"

        Try
            sqlda = New SqlDataAdapter(sqlCmd, sqlcon)
            sqlda.Fill(dt)

            ' Only indexes 0 to 30, days 1 to 31, get the marker. Index 31 stays Nothing.
            For j As Integer = 0 To 30
                daysMonth(j) = "Withe"
            Next

            For Each dr In dt.Rows
                Dim diaInicial As Integer
                Dim diaFinal As Integer
                ' The part of the interval inside this month is chosen here. If it starts and ends
                ' in this month, it runs FirstDay to LastDay. If it only starts here, FirstDay to
                ' 31. If it only ends here, 1 to LastDay. If it spans the whole month, 1 to 31.
                ' Day 31 is painted even in shorter months.
                If (dr("FirstMonth") = dr("LastMonth")) Then
                    diaInicial = dr("FirstDay")
                    diaFinal = dr("LastDay")
                Else
                    If dr("FirstMonth") = month Then
                        diaInicial = dr("FirstDay")
                        diaFinal = 31
                    Else
                        If dr("LastMonth") = month Then
                            diaInicial = 1
                            diaFinal = dr("LastDay")
                        Else
                            diaInicial = 1
                            diaFinal = 31
                        End If

                    End If
                End If

                For k As Integer = diaInicial To diaFinal
                    ' The first color replaces the marker, and each later color is appended after
                    ' a comma.
                    If daysMonth(k - 1) = "Withe" Then
                        daysMonth(k - 1) = CStr(dr("Color")).Trim
                    Else
                        daysMonth(k - 1) += "," + CStr(dr("Color")).Trim
                    End If
                Next
            Next
        Catch ex As Exception
            Throw ex
        Finally
            ' Fill normally leaves the connection closed already, so the state is checked first.
            If sqlcon.State <> ConnectionState.Closed Then
                sqlcon.Close()
            End If
            dt.Dispose()
        End Try

        Return daysMonth
    End Function

    ''' <summary>
    ''' Stores a season's single interval for a year: the old row for that season and year is
    ''' deleted, and a new one is inserted. The two statements are not in a transaction, so an
    ''' insert failure after the delete leaves no interval for that year, and the method returns
    ''' False. Example: Id 3 with FirstDay 1, LastDay 15, FirstMonth 2, LastMonth 3 stores an
    ''' interval from month 2 day 1 to month 3 day 15.
    ''' </summary>
    Public Function SetSeasonInterval(ByVal Id As Integer, ByVal Year As Integer, ByVal FirstDay As Integer, ByVal LastDay As Integer, ByVal FirstMonth As Integer, ByVal LastMonth As Integer) As Boolean

        Dim sqlQuery As String
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)
        Dim sqlComTalreVikERP As SqlCommand

        Try
            sqlConTalreVikERP.Open()

            sqlQuery = "DELETE FROM tblSeasonIntervals "
            sqlQuery = sqlQuery & "WHERE SeasonId = " + Id.ToString() + " AND [Year] = " + Year.ToString()
            sqlComTalreVikERP = New SqlCommand(sqlQuery, sqlConTalreVikERP)
            sqlComTalreVikERP.CommandType = CommandType.Text
            sqlComTalreVikERP.ExecuteNonQuery()

            sqlQuery = "INSERT INTO tblSeasonIntervals (SeasonId, [Year], FirstDay, LastDay, FirstMonth, LastMonth) VALUES "
            sqlQuery = sqlQuery & "(" & Id.ToString() & "," & Year.ToString() & "," & FirstDay.ToString() & "," & LastDay.ToString()
            sqlQuery = sqlQuery & "," & FirstMonth.ToString() & "," & LastMonth.ToString() & ")"

            ' The same command object is reused for the insert, with only its CommandText changed.
            sqlComTalreVikERP.CommandText = sqlQuery
            sqlComTalreVikERP.ExecuteNonQuery()

            Return True

        Catch ex As Exception
            Return False
        Finally
            sqlConTalreVikERP.Close()
            sqlConTalreVikERP.Dispose()
            If sqlComTalreVikERP IsNot Nothing Then sqlComTalreVikERP.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' No return type is declared, so the function returns Object holding the Boolean. It removes
    ''' every interval of the season for that year.
    ''' </summary>
    Public Function DeleteSeasonInterval(ByVal Id As Integer, ByVal Year As Integer)

        Dim sqlQuery As String
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)
        Dim sqlComTalreVikERP As SqlCommand

        Try
            sqlConTalreVikERP.Open()

            sqlQuery = "DELETE FROM tblSeasonIntervals "
            sqlQuery = sqlQuery & "WHERE SeasonId = " + Id.ToString() + " AND [Year] = " + Year.ToString()
            sqlComTalreVikERP = New SqlCommand(sqlQuery, sqlConTalreVikERP)
            sqlComTalreVikERP.CommandType = CommandType.Text
            sqlComTalreVikERP.ExecuteNonQuery()

            Return True

        Catch ex As Exception
            Return False
        Finally
            sqlConTalreVikERP.Close()
            sqlConTalreVikERP.Dispose()
            If sqlComTalreVikERP IsNot Nothing Then sqlComTalreVikERP.Dispose()
        End Try

    End Function

#End Region

#Region "Departments"

    ''' <summary>
    ''' Rows with CompanyId -1 are returned together with the given company's departments, whatever
    ''' CompanyId is passed.
    ''' </summary>
    Public Function GetDepartments(ByVal CompanyId As Integer) As DataTable

        Dim sqlQuery As String

        sqlQuery = "SELECT * FROM tblDepartments "
        sqlQuery += " WHERE CompanyId = " & CompanyId.ToString()
        sqlQuery += " OR CompanyId = -1"
        sqlQuery += " ORDER BY Name"
        Return Me.GetDataTable(sqlQuery)

    End Function

    Public Function GetDepartmentAreas() As DataTable

        Dim sqlQuery As String

        sqlQuery = "SELECT * FROM tblDepartmentAreas "
        sqlQuery += " ORDER BY Name"
        Return Me.GetDataTable(sqlQuery)

    End Function

    ''' <summary>
    ''' The ByRef Id receives the new key from GetNextID before the insert runs. If the insert
    ''' fails, Id still holds that number even though no row was written, so check the Boolean
    ''' result first.
    ''' </summary>
    Public Function InsertDepartment(ByRef Id As Integer,
ByVal CompanyId As Integer,
ByVal Name As String
) As Boolean

        Dim sqlQuery As String
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)
        Dim sqlComTalreVikERP As SqlCommand

        Id = Me.GetNextID("tblDepartments", "DepartmentId")

        sqlQuery = "INSERT INTO tblDepartments (DepartmentId, CompanyId, Name) VALUES "
        ' Apostrophes in Name become backticks, so the stored name differs from the input wherever
        ' a quote appeared.
        sqlQuery = sqlQuery & "(" & Id.ToString() & "," & CompanyId.ToString() & ",'" & Name.Replace("'", "`") & "')"

        Try
            sqlConTalreVikERP.Open()
            sqlComTalreVikERP = New SqlCommand(sqlQuery, sqlConTalreVikERP)
            sqlComTalreVikERP.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            sqlConTalreVikERP.Close()
            If sqlComTalreVikERP IsNot Nothing Then sqlComTalreVikERP.Dispose()
            sqlConTalreVikERP.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Only the name is changed, and a department keeps its CompanyId. Apostrophes are turned into
    ''' backticks as in InsertDepartment.
    ''' </summary>
    Public Function UpdateDepartment(ByVal Id As Integer, ByVal Name As String) As Boolean

        Dim sqlQuery As String
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)

        sqlQuery = "UPDATE tblDepartments SET Name = '" & Name.Replace("'", "`") & "'"
        sqlQuery = sqlQuery & " WHERE DepartmentId = " & Id.ToString()

        Dim sqlComTalreVikERP As SqlCommand

        Try
            sqlConTalreVikERP.Open()
            sqlComTalreVikERP = New SqlCommand(sqlQuery, sqlConTalreVikERP)
            sqlComTalreVikERP.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            sqlConTalreVikERP.Close()
            If sqlComTalreVikERP IsNot Nothing Then sqlComTalreVikERP.Dispose()
            sqlConTalreVikERP.Dispose()
        End Try

    End Function

    Public Function DeleteDepartment(ByVal Id As Integer) As Boolean

        Dim sqlQuery As String
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)

        sqlQuery = "DELETE FROM tblDepartments WHERE DepartmentId = " & Id.ToString()

        Dim sqlComTalreVikERP As SqlCommand

        Try
            sqlConTalreVikERP.Open()
            sqlComTalreVikERP = New SqlCommand(sqlQuery, sqlConTalreVikERP)
            sqlComTalreVikERP.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            sqlConTalreVikERP.Close()
            If sqlComTalreVikERP IsNot Nothing Then sqlComTalreVikERP.Dispose()
            sqlConTalreVikERP.Dispose()
        End Try

    End Function

#End Region

#Region "Utilitarios"

    ''' <summary>
    ''' Returns each distinct FieldName in tblOrdersAndChanges once, alphabetically.
    ''' </summary>
    Public Function GetFieldNames() As DataTable
        Dim sqlQuery As String

        sqlQuery = "SELECT DISTINCT FieldName FROM tblOrdersAndChanges"
        sqlQuery += " ORDER BY FieldName ASC"

        Return Me.GetDataTable(sqlQuery)
    End Function

    ''' <summary>
    ''' Turns a string into a SQL literal in place. Nothing or "" becomes the bare word NULL,
    ''' because VB's "=" treats Nothing as equal to "". Any other value is wrapped in single quotes,
    ''' with apostrophes turned into backticks. Example: "Joe's" becomes 'Joe`s'.
    ''' </summary>
    Private Sub FormatToSQL(ByRef strVar As String)

        If strVar = "" Then
            strVar = "NULL"
        Else
            strVar = "'" & strVar.Replace("'", "`") & "'"
        End If

    End Sub

    ''' <summary>
    ''' Counts weeks from day 1 of the date's year, starting at week 1. The count rises each time a
    ''' day falls on FirstDayOfWeek, except day 1 itself. Example: if the year starts on a Wednesday
    ''' and FirstDayOfWeek is Monday, days 1 to 5 are week 1 and day 6, the first Monday, starts
    ''' week 2.
    ''' </summary>
    Public Shared Function GetWeekOfYear(ByVal FirstDayOfWeek As DayOfWeek, ByVal objDate As DateTime) As Integer

        Dim intYear As Integer = objDate.Year
        ' Dropping the time of day lets the equality test match the midnight dates produced by the
        ' loop.
        objDate = New Date(objDate.Year, objDate.Month, objDate.Day)

        Dim datFecha2 As Date = New DateTime(intYear, 1, 1)
        Dim datFecha3 As Date = New DateTime(intYear, 12, 31)
        Dim NumDeSemana As Integer = 1
        Dim NumDelDia As Integer = 1

        While (datFecha2 <= datFecha3)
            ' The NumDelDia check stops day 1 from starting a second week when the year begins on
            ' FirstDayOfWeek.
            If FirstDayOfWeek = datFecha2.DayOfWeek And NumDelDia <> 1 Then
                NumDeSemana += 1
            End If

            If datFecha2 = objDate Then
                Return NumDeSemana
            End If

            datFecha2 = datFecha2.AddDays(1)
            NumDelDia += 1
        End While

    End Function

#End Region

#Region "Central Printing"

    Public Function GetPrintingTasks() As DataTable

        Dim sqlQuery As String = ""

        sqlQuery = "SELECT * FROM tblPrintingTasks"
        Return Me.GetDataTable(sqlQuery)

    End Function

    Public Function GetDefaultProductionPrinters() As DataTable

        Dim sqlQuery As String = ""

        ' The stored procedure is run through an "exec" text command, so GetDataTable needs no
        ' CommandType change.
        sqlQuery = "exec GetDefaultProductionPrinters"
        Return Me.GetDataTable(sqlQuery)

    End Function

    ''' <summary>
    ''' With IsProducGroup True, the printer is looked up for a group whose id and name both match,
    ''' through the join to tblProductionGroups. With False, the row whose ProductionGroupId is NULL
    ''' is returned, which is the row SavePrinterPallet writes when given "NULL".
    ''' </summary>
    Public Function GetProductionDefaultPrinterName(ByVal ProductionGroupId As Integer, ByVal Name As String, ByVal IsProducGroup As Boolean) As DataTable

        Dim sqlQuery As String = ""

        If IsProducGroup Then
            sqlQuery += " SELECT PrinterName FROM tblProductionGroupsDefaultPrinters INNER JOIN tblProductionGroups ON "
            sqlQuery += " tblProductionGroupsDefaultPrinters.ProductionGroupId = tblProductionGroups.GroupId "
            sqlQuery += "	WHERE tblProductionGroupsDefaultPrinters.ProductionGroupId = " + ProductionGroupId.ToString + " AND tblProductionGroups.Name = '" + Replace(Name, "'", "''") + "'"
        Else
            sqlQuery = "SELECT PrinterName FROM tblProductionGroupsDefaultPrinters WHERE ProductionGroupId IS NULL"
        End If


        Return Me.GetDataTable(sqlQuery)

    End Function

    ''' <summary>
    ''' A row comes back only when GroupId and Name both match, so an empty table means the pair is
    ''' not in tblProductionGroups. Apostrophes in Name are doubled.
    ''' </summary>
    Public Function IsProductionGroupOrEmployee(ByVal ProductionGroupId As Integer, ByVal Name As String) As DataTable

        Dim sqlQuery As String = ""

        sqlQuery = "SELECT * FROM  tblProductionGroups WHERE GroupId = " + ProductionGroupId.ToString + " AND Name ='" + Replace(Name, "'", "''") + "'"

        Return Me.GetDataTable(sqlQuery)

    End Function


    ''' <summary>
    ''' Resolves the printer for a task. The row for this task and StorageZoneId wins, and the
    ''' default zone -1 is used when none is passed. Without such a row, the task's own row in
    ''' qryPrintingTasks is used. The outputs start as "" and 0, so both stay that way when neither
    ''' lookup finds a row. Exceptions are rethrown after cleanup.
    ''' </summary>
    Public Sub GetPrinterByPrintingTask(ByVal PrintingTaskId As Integer, ByRef Printer As String, ByRef PrinterModelId As Integer, Optional ByVal StorageZoneId As Integer = -1)

        Dim sqlCmd As New SqlCommand
        Dim rs As SqlDataReader
        Dim sqlQuery As String

        Printer = ""
        PrinterModelId = 0

        sqlCmd.Connection = New SqlConnection(ConnectionString)
        sqlCmd.Connection.Open()
        sqlCmd.CommandType = CommandType.Text

        Try
            sqlQuery = " SELECT * FROM qryPrintingTaskAndStorageZones "
            sqlQuery += " WHERE PrintingTaskId = " + PrintingTaskId.ToString
            sqlQuery += " AND StorageZoneId = " + StorageZoneId.ToString
            sqlCmd.CommandText = sqlQuery
            rs = sqlCmd.ExecuteReader
            ' HasRows decides between the zone row and the fallback. Only the first zone row is
            ' read.
            If (rs.HasRows) Then
                If rs.Read Then
                    Printer = CType(rs("Printer"), String).Trim
                    PrinterModelId = CType(rs("PrinterModelId"), Integer)
                End If
            Else
                sqlQuery = "SELECT * FROM qryPrintingTasks WHERE PrintingTaskId = " + PrintingTaskId.ToString
                ' The first reader must be closed before the same connection can run another
                ' ExecuteReader.
                rs.Close()
                sqlCmd.CommandText = sqlQuery
                rs = sqlCmd.ExecuteReader
                If rs.Read Then
                    ' In the fallback, a NULL Printer becomes "". PrinterModelId is still cast
                    ' directly.
                    If Not (rs("Printer") Is DBNull.Value) Then
                        Printer = CType(rs("Printer"), String).Trim
                    Else
                        Printer = ""
                    End If
                    PrinterModelId = CType(rs("PrinterModelId"), Integer)
                End If
                rs.Close()
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not rs Is Nothing Then
                If Not rs.IsClosed Then
                    rs.Close()
                End If
            End If
            sqlCmd.Connection.Close()
            sqlCmd.Connection.Dispose()
            sqlCmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Saves a task's printer settings. A ZoneId of 0 or more updates the task-and-zone row, or
    ''' inserts it when no row exists. A negative ZoneId updates the task's own tblPrintingTasks row
    ''' and also sets RelayAddress. Every failure returns False.
    ''' </summary>
    Public Function SavePrintingTask(ByVal PrintingTaskId As Integer, ByVal PrinterName As String,
ByVal PrinterModelId As Integer, ByVal PrintingMode As PrintingMode, ZoneId As Integer, ByVal RelayName As String) As Boolean
        Dim SqlQuery As String
        Dim SqlCon As New SqlConnection(Me.ConnectionString)
        Dim SqlCom As SqlCommand

        Try

            SqlCon.Open()

            ' The command is created before its text is known. CommandText is assigned before each
            ' execution below.
            SqlCom = New SqlCommand(SqlQuery, SqlCon)

            If PrinterName IsNot Nothing Then PrinterName = PrinterName.Trim
            If ZoneId >= 0 Then
                SqlQuery = "SELECT * FROM tblPrintingTaskAndStorageZones "
                SqlQuery = SqlQuery & " WHERE PrintingTaskId = " & FormatSQLString(PrintingTaskId)
                SqlQuery = SqlQuery & " AND StorageZoneId = " & FormatSQLString(ZoneId)

                SqlCom.CommandText = SqlQuery

                ' ExecuteScalar gives the first column of the first matching row, or Nothing when
                ' no row exists. That decides between insert and update.
                Dim scalar = SqlCom.ExecuteScalar
                If scalar Is Nothing OrElse scalar Is DBNull.Value Then
                    SqlQuery = "INSERT INTO tblPrintingTaskAndStorageZones (PrintingTaskId, StorageZoneId, Printer, PrinterModelId, PrintingMode) VALUES ("
                    SqlQuery = SqlQuery & FormatSQLString(PrintingTaskId) & ","
                    SqlQuery = SqlQuery & FormatSQLString(ZoneId) & ","
                    ' A Nothing or empty PrinterName is stored as '', not NULL. Other names have
                    ' their apostrophes doubled.
                    If PrinterName Is Nothing Or PrinterName = "" Then
                        SqlQuery = SqlQuery & "'',"
                    Else
                        SqlQuery = SqlQuery & "'" & PrinterName.Replace("'", "''") & "',"
                    End If
                    SqlQuery = SqlQuery & FormatSQLString(PrinterModelId) & ","
                    SqlQuery = SqlQuery & FormatSQLString(PrintingMode)
                    SqlQuery = SqlQuery & " ) "
                Else
                    SqlQuery = "UPDATE tblPrintingTaskAndStorageZones SET "
                    If PrinterName Is Nothing Or PrinterName = "" Then
                        SqlQuery = SqlQuery & " Printer = '',"
                    Else
                        SqlQuery = SqlQuery & " Printer = '" & PrinterName.Replace("'", "''") & "',"
                    End If
                    SqlQuery = SqlQuery & " PrinterModelId = " & FormatSQLString(PrinterModelId) & ","
                    SqlQuery = SqlQuery & " PrintingMode = " & FormatSQLString(PrintingMode)
                    SqlQuery = SqlQuery & " WHERE PrintingTaskId = " & FormatSQLString(PrintingTaskId)
                    SqlQuery = SqlQuery & " AND StorageZoneId = " & FormatSQLString(ZoneId)

                End If
            Else
                SqlQuery = "UPDATE tblPrintingTasks SET "
                If PrinterName Is Nothing Or PrinterName = "" Then
                    PrinterName = ""
                End If
                ' Only the task-level printer name goes in as a SQL parameter. The value is added
                ' to the command before it runs.
                SqlQuery = SqlQuery & " Printer = @printerName, "

                ' A Nothing or empty RelayName clears RelayAddress to NULL. Any other value is
                ' quoted with apostrophes doubled.
                If RelayName Is Nothing Or RelayName = "" Then

                    SqlQuery = SqlQuery & " RelayAddress = NULL,"

                Else

                    SqlQuery = SqlQuery & " RelayAddress = '" + RelayName.Replace("'", "''") + "',"

                End If

                SqlQuery = SqlQuery & " PrinterModelId = " & FormatSQLString(PrinterModelId) & ","
                SqlQuery = SqlQuery & " PrintingMode = " & FormatSQLString(PrintingMode)
                SqlQuery = SqlQuery & " WHERE PrintingTaskId = " & FormatSQLString(PrintingTaskId)

                SqlCom.Parameters.AddWithValue("@printerName", PrinterName)

            End If

            SqlCom.CommandText = SqlQuery
            SqlCom.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            If SqlCon.State = ConnectionState.Open Then
                SqlCon.Close()
            End If
            If SqlCom IsNot Nothing Then SqlCom.Dispose()
            SqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the HasMultipleJalriNoLocalServicesListener flag from the first row of
    ''' [settings.general]. No row gives Nothing, which converts to False. A NULL or unconvertible
    ''' value throws and is caught as False, as is any connection error.
    ''' </summary>
    Public Function DeterminateMultipleJalriNoLocalSerivesListeners() As Boolean

        Dim ConexionSQL As New SqlConnection(Me.ConnectionString)
        Dim sqlCmd As SqlCommand
        Dim sqlQuery As String
        Dim result As Boolean = False

        sqlCmd = New SqlCommand
        sqlCmd.Connection = ConexionSQL
        sqlCmd.CommandText = "SELECT HasMultipleJalriNoLocalServicesListener FROM [settings.general]"
        Try
            If (sqlCmd.Connection.State = ConnectionState.Closed) Then sqlCmd.Connection.Open()

            result = sqlCmd.ExecuteScalar

            If (sqlCmd.Connection.State = ConnectionState.Open) Then sqlCmd.Connection.Close()

        Catch ex As Exception
            result = False
        Finally
            If (sqlCmd.Connection.State = ConnectionState.Open) Then sqlCmd.Connection.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Sets or clears a production group's default printer. ProductionGroupId is a string, and the
    ''' text "NULL" targets the row whose group id is NULL, the one GetProductionDefaultPrinterName
    ''' reads when IsProducGroup is False. A Nothing or empty PrinterName deletes the row. Any other
    ''' name updates the row, or inserts it when missing. Failures return False.
    ''' </summary>
    Public Function SavePrinterPallet(ByVal ProductionGroupId As String, ByVal PrinterName As String) As Boolean
        Dim sqlQuery As String
        Dim SqlCon As New SqlConnection(Me.ConnectionString)
        Dim sqlCmd As SqlCommand

        If PrinterName Is Nothing Or PrinterName = "" Then
            Try
                SqlCon.Open()
                ' The command is created with an unset query. Its CommandText is assigned just
                ' before ExecuteNonQuery.
                sqlCmd = New SqlCommand(sqlQuery, SqlCon)

                sqlQuery = "DELETE FROM tblProductionGroupsDefaultPrinters "

                If ProductionGroupId = "NULL" Then
                    sqlQuery = sqlQuery & " WHERE ProductionGroupId IS NULL"
                Else
                    sqlQuery = sqlQuery & " WHERE ProductionGroupId = " & FormatSQLString(ProductionGroupId)
                End If

                sqlCmd.CommandText = sqlQuery
                sqlCmd.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                Return False
            Finally
                If SqlCon.State = ConnectionState.Open Then
                    SqlCon.Close()
                End If
                If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
                SqlCon.Dispose()
            End Try
        Else
            PrinterName = PrinterName.Trim
            Try
                SqlCon.Open()
                sqlCmd = New SqlCommand(sqlQuery, SqlCon)
                sqlQuery = "SELECT * FROM tblProductionGroupsDefaultPrinters "
                If ProductionGroupId = "NULL" Then
                    sqlQuery = sqlQuery & " WHERE ProductionGroupId IS NULL"
                Else
                    sqlQuery = sqlQuery & " WHERE ProductionGroupId = " & FormatSQLString(ProductionGroupId)
                End If

                sqlCmd.CommandText = sqlQuery
                ' A Nothing or DBNull first column means there is no row for this group, so a new
                ' one is inserted.
                Dim scalar = sqlCmd.ExecuteScalar

                If (scalar Is Nothing OrElse scalar Is DBNull.Value) Then
                    sqlQuery = "INSERT INTO tblProductionGroupsDefaultPrinters (ProductionGroupId, PrinterName) VALUES ("
                    If (ProductionGroupId = "NULL") Then
                        sqlQuery = sqlQuery & "NULL,"
                    Else
                        sqlQuery = sqlQuery & FormatSQLString(ProductionGroupId) & ","
                    End If


                    If PrinterName Is Nothing Or PrinterName = "" Then
                        sqlQuery = sqlQuery & "''"
                    Else
                        sqlQuery = sqlQuery & "'" & PrinterName.Replace("'", "''") & "'"
                    End If
                    sqlQuery = sqlQuery & ")"
                Else
                    sqlQuery = "UPDATE tblProductionGroupsDefaultPrinters SET "
                    If PrinterName Is Nothing Or PrinterName = "" Then
                        sqlQuery = sqlQuery & " PrinterName = ''"
                    Else
                        sqlQuery = sqlQuery & " PrinterName = '" & PrinterName.Replace("'", "''") & "'"
                    End If
                    If ProductionGroupId = "NULL" Then
                        sqlQuery = sqlQuery & " WHERE ProductionGroupId IS NULL"
                    Else
                        sqlQuery = sqlQuery & " WHERE ProductionGroupId = " & FormatSQLString(ProductionGroupId)
                    End If

                End If
                sqlCmd.CommandText = sqlQuery
                sqlCmd.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                Return False
            Finally
                If SqlCon.State = ConnectionState.Open Then
                    SqlCon.Close()
                End If
                If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
                SqlCon.Dispose()
            End Try
        End If

    End Function

    ''' <summary>
    ''' Sets the printer for a task and storage zone. The row's key is looked up first: a found key
    ''' updates that row, and no key inserts one. Unlike SavePrintingTask, PrintingMode is not
    ''' written. A negative PrinterModelId is stored as 0. Failures return False.
    ''' </summary>
    Public Function SavePrintingTaskZone(ByVal PrintingTaskId As Integer, ByVal StorageZoneId As Integer, ByVal Printer As String, ByVal PrinterModelId As Integer) As Boolean
        Dim sqlQuery As String
        Dim sqlConGlobalEDI As New SqlConnection(ConnectionString)
        Dim sqlCmd As SqlCommand
        Dim result As Boolean
        Dim KeyInDataBase As Integer = -1

        Try
            sqlConGlobalEDI.Open()

            sqlQuery = "SELECT PrintingTaskStorageZoneId FROM tblPrintingTaskAndStorageZones"
            sqlQuery = sqlQuery + " WHERE PrintingTaskId = " + PrintingTaskId.ToString()
            sqlQuery = sqlQuery + " AND StorageZoneId = " + StorageZoneId.ToString()

            sqlCmd = New SqlCommand(sqlQuery, sqlConGlobalEDI)

            ' With no matching row, ExecuteScalar returns Nothing, which is not DBNull.
            ' CType(Nothing, Integer) then gives 0, and the insert branch is taken. A stored key
            ' of 0 is likewise treated as absent.
            If sqlCmd.ExecuteScalar() IsNot DBNull.Value Then
                KeyInDataBase = CType(sqlCmd.ExecuteScalar(), Integer)
            Else
                KeyInDataBase = -1
            End If


            If KeyInDataBase = -1 Or KeyInDataBase = 0 Then
                sqlQuery = "INSERT INTO tblPrintingTaskAndStorageZones"
                sqlQuery += " (PrintingTaskId, StorageZoneId, Printer, PrinterModelId)"
                sqlQuery += " VALUES ("
                sqlQuery += PrintingTaskId.ToString()
                sqlQuery = sqlQuery + ", " + StorageZoneId.ToString()
                If Printer Is Nothing Or Printer = "" Then
                    sqlQuery += ", ''"
                Else
                    sqlQuery = sqlQuery + ", '" + Printer.Trim().Replace("'", "''") + "'"
                End If

                If PrinterModelId > -1 Then
                    sqlQuery += ", " + PrinterModelId.ToString()
                Else
                    sqlQuery += ", 0"
                End If

                sqlQuery += ")"
            Else

                sqlQuery = "UPDATE tblPrintingTaskAndStorageZones SET "
                sqlQuery = sqlQuery + "PrintingTaskId = " + PrintingTaskId.ToString()
                sqlQuery = sqlQuery + ", StorageZoneId = " + StorageZoneId.ToString()

                If Printer Is Nothing Or Printer = "" Then
                    sqlQuery = sqlQuery + ", Printer = ''"
                Else
                    sqlQuery = sqlQuery + ", Printer = '" + Printer.Trim().Replace("'", "''") + "'"
                End If

                If PrinterModelId > -1 Then
                    sqlQuery = sqlQuery + ", PrinterModelId = " + PrinterModelId.ToString()
                Else
                    sqlQuery = sqlQuery + ", PrinterModelId = 0 "
                End If

                ' The update targets the row by its PrintingTaskStorageZoneId key. It also
                ' rewrites PrintingTaskId and StorageZoneId, with the same values used in the
                ' lookup.
                sqlQuery = sqlQuery + " WHERE PrintingTaskStorageZoneId = " + KeyInDataBase.ToString()
            End If

            sqlCmd = New SqlCommand(sqlQuery, sqlConGlobalEDI)
            sqlCmd.ExecuteNonQuery()
            result = True
        Catch ex As Exception
            result = False
        Finally
            sqlConGlobalEDI.Close()
            If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
            sqlConGlobalEDI.Dispose()
        End Try

        Return result
    End Function
#End Region

#Region "JalriNo App"

#Region "Companies"

    ''' <summary>
    ''' Inserts a company under a fresh CompanyId and returns it through the ByRef parameter. If
    ''' anything inside the Try fails, CompanyId is set to -1 and the method returns False. Blank
    ''' string arguments are stored as NULL.
    ''' </summary>
    Public Function InsertCompany(ByRef CompanyId As Integer,
ByVal Name As String,
ByVal Address As String,
ByVal City As String,
ByVal State As String,
ByVal ZipCode As String,
ByVal TollFreeNumber As String,
ByVal PhoneNumber As String,
ByVal Fax As String,
ByVal CompConnString As String) As Boolean

        Dim sqlQuery As String
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)
        Dim sqlComTalreVikERP As New SqlCommand


        ' The parameters are ByVal, so FormatToSQL's ByRef changes reach only these local copies.
        ' The caller's strings stay unchanged. After this block, each variable holds a ready SQL
        ' literal or NULL.
        FormatToSQL(Name)
        FormatToSQL(Address)
        FormatToSQL(City)
        FormatToSQL(State)
        FormatToSQL(ZipCode)
        FormatToSQL(TollFreeNumber)
        FormatToSQL(PhoneNumber)
        FormatToSQL(Fax)
        FormatToSQL(CompConnString)

        Try

            sqlConTalreVikERP.Open()

            sqlComTalreVikERP.Connection = sqlConTalreVikERP
            sqlComTalreVikERP.CommandType = CommandType.Text

            ' The id is taken inside the Try, so a failure in GetNextID also ends with CompanyId
            ' -1 and False.
            CompanyId = Me.GetNextID("tblCompanies", "CompanyId")

            sqlQuery = "INSERT INTO tblCompanies (CompanyId, Name, Address, City, State, ZipCode, TollFreeNumber, PhoneNumber, Fax, ConnString) VALUES "
            sqlQuery = sqlQuery & "(" & CompanyId.ToString()
            sqlQuery = sqlQuery & "," & Name
            sqlQuery = sqlQuery & "," & Address
            sqlQuery = sqlQuery & "," & City
            sqlQuery = sqlQuery & "," & State
            sqlQuery = sqlQuery & "," & ZipCode
            sqlQuery = sqlQuery & "," & TollFreeNumber
            sqlQuery = sqlQuery & "," & PhoneNumber
            sqlQuery = sqlQuery & "," & Fax
            sqlQuery = sqlQuery & "," & CompConnString & ")"

            sqlComTalreVikERP.CommandText = sqlQuery
            sqlComTalreVikERP.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            CompanyId = -1
            Return False
        Finally
            sqlConTalreVikERP.Close()
            sqlComTalreVikERP.Dispose()
            sqlConTalreVikERP.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Every column is rewritten. A Nothing or "" argument sets the column to NULL; it does not
    ''' leave the column unchanged, so callers must pass the current value of fields they are not
    ''' editing.
    ''' </summary>
    Public Function UpdateCompany(ByVal CompanyId As Integer,
ByVal Name As String,
ByVal Address As String,
ByVal City As String,
ByVal State As String,
ByVal ZipCode As String,
ByVal TollFreeNumber As String,
ByVal PhoneNumber As String,
ByVal Fax As String,
ByVal CompConnString As String) As Boolean

        Dim sqlQuery As String
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)
        Dim sqlComTalreVikERP As New SqlCommand


        FormatToSQL(Name)
        FormatToSQL(Address)
        FormatToSQL(City)
        FormatToSQL(State)
        FormatToSQL(ZipCode)
        FormatToSQL(TollFreeNumber)
        FormatToSQL(PhoneNumber)
        FormatToSQL(Fax)
        FormatToSQL(CompConnString)

        Try
            sqlConTalreVikERP.Open()

            sqlComTalreVikERP.Connection = sqlConTalreVikERP
            sqlComTalreVikERP.CommandType = CommandType.Text

            sqlQuery = "UPDATE tblCompanies SET"
            sqlQuery = sqlQuery & " Name = " & Name
            sqlQuery = sqlQuery & ", Address = " & Address
            sqlQuery = sqlQuery & ", City = " & City
            sqlQuery = sqlQuery & ", State = " & State
            sqlQuery = sqlQuery & ", ZipCode = " & ZipCode
            sqlQuery = sqlQuery & ", TollFreeNumber = " & TollFreeNumber
            sqlQuery = sqlQuery & ", PhoneNumber = " & PhoneNumber
            sqlQuery = sqlQuery & ", Fax = " & Fax
            sqlQuery = sqlQuery & ", ConnString = " & CompConnString
            sqlQuery = sqlQuery & " WHERE CompanyId = " + CompanyId.ToString()

            sqlComTalreVikERP.CommandText = sqlQuery
            sqlComTalreVikERP.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Return False
        Finally
            sqlConTalreVikERP.Close()
            sqlComTalreVikERP.Dispose()
            sqlConTalreVikERP.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns True even when no company has this id. Only an exception gives False.
    ''' </summary>
    Public Function DeleteCompany(ByVal Id As Integer) As Boolean

        Dim sqlQuery As String
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)

        sqlQuery = "DELETE FROM tblCompanies WHERE CompanyId = " & Id.ToString()

        Dim sqlComTalreVikERP As SqlCommand

        Try
            sqlConTalreVikERP.Open()
            sqlComTalreVikERP = New SqlCommand(sqlQuery, sqlConTalreVikERP)
            sqlComTalreVikERP.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            sqlConTalreVikERP.Close()
            If sqlComTalreVikERP IsNot Nothing Then sqlComTalreVikERP.Dispose()
            sqlConTalreVikERP.Dispose()
        End Try

    End Function

#End Region

#Region "Mail Alerts"

    ''' <summary>
    ''' Rows whose AlertId is -1 are returned for every AlertId, along with the rows of the
    ''' requested alert, ordered by first name.
    ''' </summary>
    Public Function GetMailAlerts(ByVal AlertId As Integer) As DataTable

        Dim sqlQuery As String

        sqlQuery = "SELECT * FROM tblMailAlerts "
        sqlQuery += " WHERE AlertId = " & AlertId.ToString()
        sqlQuery += " OR AlertId = -1"
        sqlQuery += " ORDER BY FirstName"
        Return Me.GetDataTable(sqlQuery)

    End Function

    ''' <summary>
    ''' The ByRef Id receives the next MailAlertId before the insert runs. Email, FirstName and
    ''' LastName must not be Nothing: their Replace calls run outside the Try, so a Nothing value
    ''' throws to the caller.
    ''' </summary>
    Public Function InsertMailAlerts(ByRef Id As Integer,
ByVal AlertId As Integer,
ByVal Email As String,
ByVal FirstName As String,
ByVal LastName As String) As Boolean

        Dim sqlQuery As String
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)

        Id = Me.GetNextID("tblMailAlerts", "MailAlertId")

        sqlQuery = "INSERT INTO tblMailAlerts (MailAlertId, AlertId, Email, FirstName, LastName) VALUES "
        ' Apostrophes are doubled here rather than turned into backticks, so the stored text
        ' matches the input.
        sqlQuery = sqlQuery & "(" + Id.ToString() + "," + AlertId.ToString() + "," & "'" + Email.Replace("'", "''") & "','" + FirstName.Replace("'", "''") & "','" + LastName.Replace("'", "''") + "')"

        Try
            sqlConTalreVikERP.Open()
            Dim sqlComTalreVikERP As New SqlCommand(sqlQuery, sqlConTalreVikERP)
            sqlComTalreVikERP.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            sqlConTalreVikERP.Close()
            sqlConTalreVikERP.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Rewrites the alert, email and both names of one recipient row. The same rule holds: none of
    ''' the strings may be Nothing, because Replace runs before the Try.
    ''' </summary>
    Public Function UpdateMailAlert(ByVal Id As Integer,
                                       ByVal AlertId As Integer,
                                       ByVal Email As String,
                                             ByVal FirstName As String,
                                                    ByVal LastName As String) As Boolean
        Dim sqlQuery As String
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)

        sqlQuery = "UPDATE tblMailAlerts SET AlertId = " & AlertId.ToString()
        sqlQuery += ", Email = '" & Email.Replace("'", "''") & "'"
        sqlQuery += ", FirstName = '" & FirstName.Replace("'", "''") & "'"
        sqlQuery += ", LastName = '" & LastName.Replace("'", "''") & "'"
        sqlQuery = sqlQuery & " WHERE MailAlertId = " & Id.ToString()

        Try
            sqlConTalreVikERP.Open()
            Dim sqlComTalreVikERP As New SqlCommand(sqlQuery, sqlConTalreVikERP)
            sqlComTalreVikERP.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            sqlConTalreVikERP.Close()
            sqlConTalreVikERP.Dispose()
        End Try
    End Function

    Public Function DeleteMailAlert(ByVal Id As Integer) As Boolean

        Dim sqlQuery As String
        Dim sqlConTalreVikERP As New SqlConnection(ConnectionString)

        sqlQuery = "DELETE FROM tblMailAlerts WHERE MailAlertId = " & Id.ToString()

        Dim sqlComTalreVikERP As SqlCommand

        Try
            sqlConTalreVikERP.Open()
            sqlComTalreVikERP = New SqlCommand(sqlQuery, sqlConTalreVikERP)
            sqlComTalreVikERP.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            sqlConTalreVikERP.Close()
            If sqlComTalreVikERP IsNot Nothing Then sqlComTalreVikERP.Dispose()
            sqlConTalreVikERP.Dispose()
        End Try

    End Function

#End Region

#Region "Utilities"

    Public Function GetExternalCompanies() As DataTable

        Dim sqlQuery As String

        sqlQuery = "SELECT * FROM qryExternalCompanies"
        Return Me.GetDataTable(sqlQuery)

    End Function

    ''' <summary>
    ''' The id is matched against GlobalCompanyId, the same filter GetPlantCompanyInfo uses for
    ''' non-zero ids.
    ''' </summary>
    Public Function GetExternalCompanyInfo(ByVal CompanyId As Integer) As DataTable

        Dim sqlQuery As String

        sqlQuery = "SELECT * FROM qryExternalCompanies WHERE GlobalCompanyId = " & CompanyId.ToString()
        Return Me.GetDataTable(sqlQuery)

    End Function

    ''' <summary>
    ''' Builds a SQL Server connection string. Integrated security is used only when user and
    ''' password are both blank. Example: ("srv", "db", "", "") gives
    ''' "server=srv;database=db;Trusted_Connection=yes;". ("srv", "db", "u", "p") gives
    ''' "server=srv;database=db;uid=u;pwd=p;". A user with a blank password still uses uid and pwd.
    ''' </summary>
    Public Shared Function CreateSQLConnectionString(ByVal Server As String, ByVal DataBase As String, ByVal DBUser As String, ByVal DBPassword As String) As String

        Dim RET As String

        RET = "server=" & Server & ";"
        RET = RET & "database=" & DataBase & ";"

        If DBUser = "" And DBPassword = "" Then
            RET = RET & "Trusted_Connection=yes;"
        Else
            RET = RET & "uid=" & DBUser & ";pwd=" & DBPassword & ";"
        End If

        Return RET

    End Function

#End Region

#Region "Printers And Storage Zones"

    ''' <summary>
    ''' Removes the per-zone printer row that SavePrintingTask and SavePrintingTaskZone write for
    ''' this task and zone. It returns True even when no such row existed.
    ''' </summary>
    Public Function DeletePrinterStorageZone(ByVal PrintingTaskId As Integer, ByVal StorageZoneId As Integer) As Boolean

        Dim ConexionSQL As New SqlConnection(Me.ConnectionString)
        Dim sqlQuery As String = ""
        Dim sqlCmd As New SqlCommand

        Try

            ConexionSQL.Open()

            sqlQuery = "DELETE FROM tblPrintingTaskAndStorageZones"
            sqlQuery = sqlQuery & " WHERE PrintingTaskId = " & PrintingTaskId.ToString()
            sqlQuery = sqlQuery & " AND StorageZoneId = " & StorageZoneId.ToString()

            sqlCmd = New SqlCommand(sqlQuery, ConexionSQL)
            sqlCmd.ExecuteNonQuery()

            Return True

        Catch ex As Exception
            Return False
        Finally
            ConexionSQL.Close()
            ConexionSQL.Dispose()
            sqlCmd.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns the task's printer trimmed. No row gives "". A NULL Printer makes the String cast
    ''' throw, and the Catch turns that into "".
    ''' </summary>
    Public Function GetPrinterName(ByVal PrintingTaskId As Integer) As String

        Dim sqlQuery As String = "SELECT Printer FROM qryPrintingTasks WHERE PrintingTaskId = " & PrintingTaskId
        Dim dt As DataTable
        Dim result As String

        dt = Me.GetDataTable(sqlQuery)

        Try
            If dt.Rows.Count = 0 Then
                result = ""
            Else
                result = CType(dt.Rows(0)("Printer"), String).Trim
            End If

        Catch ex As Exception
            result = ""
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns Nothing when no task has this name, when its id is NULL, or on any error, so callers
    ''' can tell a missing task from a real id.
    ''' </summary>
    Public Function GetPrintingTaskId(ByVal TaskName As String) As Integer?

        Dim ConGlobalEDIERP As New SqlConnection(ConnectionString)
        Dim SqlCmdGlobalEDIERP As New SqlCommand
        Dim sqlQuery As String
        Dim result As Integer?

        Try
            ConGlobalEDIERP.Open()

            sqlQuery = "SELECT PrintingTaskId FROM tblPrintingTasks WHERE NAME = " & FormatSQLString(TaskName)
            SqlCmdGlobalEDIERP = New SqlCommand(sqlQuery, ConGlobalEDIERP)

            Dim scalar = SqlCmdGlobalEDIERP.ExecuteScalar()
            If scalar IsNot Nothing AndAlso scalar IsNot DBNull.Value Then result = CType(scalar, Integer)
        Catch ex As Exception
            result = Nothing
        Finally
            ConGlobalEDIERP.Close()
            ConGlobalEDIERP.Dispose()
            SqlCmdGlobalEDIERP.Dispose()
        End Try

        Return result
    End Function

#End Region

#Region "Trading Partners"

    Public Function GetEDITradingPartners() As DataTable

        Dim sqlQuery As String

        sqlQuery = "SELECT * FROM tblEDITradingPartners ORDER BY Name ASC "
        Return Me.GetDataTable(sqlQuery)

    End Function

#End Region

#Region "CylaFen Companies"

    ''' <summary>
    ''' Inner joins keep only clients that have at least one connection. A client with several
    ''' connections appears once per connection.
    ''' </summary>
    Public Function GetCylaFenCompanies() As DataTable
        Dim sqlQuery As String

        sqlQuery = " SELECT System.SystemClients.Name, System.SystemClients.Code, System.SystemConnections.Address, System.SystemConnections.ConnectionMode"
        sqlQuery += " FROM  System.SystemClients INNER JOIN"
        sqlQuery += " System.SystemClientsConnections ON System.SystemClients.SystemClientId = System.SystemClientsConnections.SystemClientId INNER JOIN"
        sqlQuery += " System.SystemConnections ON System.SystemClientsConnections.SystemConnectionId = System.SystemConnections.SystemConnectionId"

        Return Me.GetDataTable(sqlQuery)
    End Function

    ''' <summary>
    ''' Adds each connection's provider and keeps only connections whose provider Type is
    ''' 'JalriNoDataBase'.
    ''' </summary>
    Public Function GetCylaFenDataBaseCompanies() As DataTable

        Dim sqlQuery As String

        sqlQuery = " SELECT System.SystemClients.Name, System.SystemClients.Code, System.SystemConnections.Address, System.SystemConnections.ConnectionMode, "
        sqlQuery += " System.SystemProviders.Name AS SystemProvider, System.SystemProviders.Type"
        sqlQuery += " FROM  System.SystemClients INNER JOIN"
        sqlQuery += " System.SystemClientsConnections ON System.SystemClients.SystemClientId = System.SystemClientsConnections.SystemClientId INNER JOIN"
        sqlQuery += " System.SystemConnections ON System.SystemClientsConnections.SystemConnectionId = System.SystemConnections.SystemConnectionId INNER JOIN"
        sqlQuery += " System.SystemProviders ON System.SystemConnections.SystemProviderId = System.SystemProviders.SystemProviderId"
        sqlQuery += " WHERE System.SystemProviders.Type = 'JalriNoDataBase'"

        Return Me.GetDataTable(sqlQuery)
    End Function

    ''' <summary>
    ''' Returns the first row whose client Name matches, or Nothing when none does. The row belongs
    ''' to the DataTable filled on the first query.
    ''' </summary>
    Public Function GetCylaFenCompanyCodeByName(ByVal CompanyName As String) As DataRow

        Dim sqlQuery As String
        Dim dt As New DataTable
        Dim result As DataRow

        sqlQuery = " SELECT System.SystemClients.Name, System.SystemClients.Code, System.SystemConnections.Address, System.SystemConnections.ConnectionMode"
        sqlQuery += " FROM  System.SystemClients INNER JOIN"
        sqlQuery += " System.SystemClientsConnections ON System.SystemClients.SystemClientId = System.SystemClientsConnections.SystemClientId INNER JOIN"
        sqlQuery += " System.SystemConnections ON System.SystemClientsConnections.SystemConnectionId = System.SystemConnections.SystemConnectionId"
        sqlQuery += " WHERE System.SystemClients.Name = " & Me.FormatSQLString(CompanyName)

        dt = Me.GetDataTable(sqlQuery)

        If dt.Rows.Count > 0 Then
            result = dt.Rows(0)
        Else
            result = Nothing
        End If

        dt = Me.GetDataTable(sqlQuery)
        Return result
    End Function

    ''' <summary>
    ''' Like GetCylaFenCompanyCodeByName, but only connections whose provider Type is
    ''' 'JalriNoService' count.
    ''' </summary>
    Public Function GetCylaFenWebServiceCompany(ByVal CompanyName As String) As DataRow

        Dim sqlQuery As String
        Dim dt As New DataTable
        Dim result As DataRow

        sqlQuery = " SELECT System.SystemClients.Name, System.SystemClients.Code, System.SystemConnections.Address, System.SystemConnections.ConnectionMode, "
        sqlQuery += " System.SystemProviders.Name AS SystemProvider, System.SystemProviders.Type"
        sqlQuery += " FROM  System.SystemClients INNER JOIN"
        sqlQuery += " System.SystemClientsConnections ON System.SystemClients.SystemClientId = System.SystemClientsConnections.SystemClientId INNER JOIN"
        sqlQuery += " System.SystemConnections ON System.SystemClientsConnections.SystemConnectionId = System.SystemConnections.SystemConnectionId INNER JOIN"
        sqlQuery += " System.SystemProviders ON System.SystemConnections.SystemProviderId = System.SystemProviders.SystemProviderId"
        sqlQuery += " WHERE System.SystemClients.Name = " & Me.FormatSQLString(CompanyName) & " AND System.SystemProviders.Type = 'JalriNoService'"

        dt = Me.GetDataTable(sqlQuery)

        If dt.Rows.Count > 0 Then
            result = dt.Rows(0)
        Else
            result = Nothing
        End If

        dt = Me.GetDataTable(sqlQuery)
        Return result
    End Function

    ''' <summary>
    ''' Returns the first 'WinWebServices' connection address, trimmed. With no row, ExecuteScalar
    ''' returns Nothing and ToString throws, which the Catch turns into "". A NULL address gives ""
    ''' through DBNull's ToString.
    ''' </summary>
    Public Function GetWinWebServicesAddress() As String

        Dim result As String
        Dim sqlQuery As String

        Dim ConexionSQL As New SqlConnection(Me.ConnectionString)
        Dim sqlCom As New SqlCommand

        Try

            ConexionSQL.Open()
            sqlQuery = "  SELECT System.SystemConnections.Address "
            sqlQuery += " FROM  System.SystemClients INNER JOIN"
            sqlQuery += " System.SystemClientsConnections ON System.SystemClients.SystemClientId = System.SystemClientsConnections.SystemClientId INNER JOIN"
            sqlQuery += " System.SystemConnections ON System.SystemClientsConnections.SystemConnectionId = System.SystemConnections.SystemConnectionId INNER JOIN"
            sqlQuery += " System.SystemProviders ON System.SystemConnections.SystemProviderId = System.SystemProviders.SystemProviderId"
            sqlQuery += " WHERE  System.SystemProviders.Type = 'WinWebServices'"

            sqlCom = New SqlCommand(sqlQuery, ConexionSQL)

            result = sqlCom.ExecuteScalar().ToString.Trim

        Catch ex As Exception
            result = ""

        Finally
            ConexionSQL.Close()
            ConexionSQL.Dispose()
            sqlCom.Dispose()
        End Try


        Return result
    End Function

#End Region

    ''' <summary>
    ''' Returns the first row of tblCompanies with no filter or ordering, so SQL does not fix which
    ''' row comes first. The table must not be empty, or Rows(0) throws to the caller.
    ''' </summary>
    Public Function GetCompany() As DataRow
        Dim sqlQuery As String

        sqlQuery = "SELECT * FROM tblCompanies "
        Return Me.GetDataTable(sqlQuery).Rows(0)
    End Function

#End Region

#Region "Countries"

    ''' <summary>
    ''' A CountryId of 0 or more updates that country. A negative CountryId inserts a new one and
    ''' writes the new id back through the ByRef parameter. A DivisionTypeId of -1 stores NULL. If
    ''' execution fails, CountryId becomes -1. Example: SaveCountry(-1, ..., -1) inserts under the
    ''' next id with a NULL division type.
    ''' </summary>
    Public Function SaveCountry(ByRef CountryId As Integer, ByVal CountryName As String, ByVal CountryCode As String, ByVal DivisionTypeId As Integer) As Boolean
        Dim SQLConnection As New SqlConnection(Me.ConnectionString)
        Dim SQLCommand As New SqlCommand
        ' GetNextID runs before the branch, so it is called even when the row is being updated.
        Dim NextCountryId As Integer = Me.GetNextID("tblCountries", "CountryId")
        Dim Result As Boolean = False
        Dim sqlQuery As String
        If Not CountryId < 0 Then
            sqlQuery = " UPDATE tblCountries SET "
            sqlQuery += " Name = " & DataManagerGeneral.FormatSQLString(CountryName) & ","
            sqlQuery += " Code = " & DataManagerGeneral.FormatSQLString(CountryCode) & ","
            ' IIf returns Object, so concatenating its result with "+" relies on Option Strict
            ' being off.
            sqlQuery += " CountryDivisionTypeId = " + IIf(Not DivisionTypeId = -1, DivisionTypeId.ToString, "NULL")
            sqlQuery += " WHERE CountryId = " & CountryId.ToString
        Else
            sqlQuery = " INSERT INTO tblCountries (CountryId, Name, Code, CountryDivisionTypeId) VALUES ("
            sqlQuery += NextCountryId.ToString & ","
            sqlQuery += DataManagerGeneral.FormatSQLString(CountryName) & ","
            sqlQuery += DataManagerGeneral.FormatSQLString(CountryCode) & ","
            sqlQuery += IIf(Not DivisionTypeId = -1, DivisionTypeId.ToString, "NULL") + ")"
            ' The id is written back before the insert runs, and the Catch resets it to -1 on
            ' failure.
            CountryId = NextCountryId
        End If

        Try
            SQLConnection.Open()
            SQLCommand.Connection = SQLConnection
            SQLCommand.CommandText = sqlQuery
            SQLCommand.ExecuteNonQuery()
            Result = True
        Catch ex As Exception
            CountryId = -1
            Result = False
        Finally
            SQLConnection.Close()
            SQLCommand.Dispose()
            SQLConnection.Dispose()
        End Try

        Return Result
    End Function

    Public Function DeleteCountry(ByVal CountryId As Integer) As Boolean
        Dim SQLConnection As New SqlConnection(Me.ConnectionString)
        Dim SQLCommand As New SqlCommand
        Dim sqlQuery As String
        Dim Result As Boolean = False

        sqlQuery = " DELETE FROM tblCountries WHERE CountryId = " & CountryId.ToString()
        Try
            SQLConnection.Open()
            SQLCommand.Connection = SQLConnection
            SQLCommand.CommandText = sqlQuery
            SQLCommand.ExecuteNonQuery()
            Result = True
        Catch ex As Exception
            Result = False
        Finally
            SQLConnection.Close()
            SQLCommand.Dispose()
            SQLConnection.Dispose()
        End Try

        Return Result

    End Function

    Public Function GetCountries() As DataTable
        Dim sqlQuery As String = " SELECT * FROM qryCountries"

        Return GetDataTable(sqlQuery)
    End Function

    Public Function GetCountryDivisionTypes() As DataTable
        Dim sqlQuery As String = " SELECT CountryDivisionTypeId, Name FROM tblCountryDivisionTypes "

        Return GetDataTable(sqlQuery)
    End Function

#End Region

#Region "States"

    ''' <summary>
    ''' A CountryId of -1 returns states of every country.
    ''' </summary>
    Public Function GetStates(ByVal CountryId As Integer) As DataTable
        Dim sqlQuery As String = " SELECT * FROM qryStates"

        If Not CountryId = -1 Then
            sqlQuery += " WHERE CountryId = " & CountryId.ToString
        End If
        Return GetDataTable(sqlQuery)
    End Function

    Public Function GetStates() As DataTable
        Dim sqlQuery As String = " SELECT * FROM qryStates"


        Return GetDataTable(sqlQuery)
    End Function

#End Region

#Region "Cities"

    ''' <summary>
    ''' A StateId of -1 returns cities of every state.
    ''' </summary>
    Public Function GetCities(ByVal StateId As Integer) As DataTable
        Dim sqlQuery As String = " SELECT * FROM qryCities"

        If Not StateId = -1 Then
            sqlQuery += " WHERE StateId = " & StateId.ToString
        End If
        Return GetDataTable(sqlQuery)
    End Function

    ''' <summary>
    ''' Returns a city's name, or Nothing when the id text is not a whole number, no city matches,
    ''' or the name is NULL. The original text is concatenated only after Long.TryParse accepts it,
    ''' and TryParse allows only an optional sign, digits and surrounding spaces. Example: "42"
    ''' queries CityId = 42, while "4a" returns Nothing without a query.
    ''' </summary>
    Public Function GetCity(ByVal CityId As String) As String

        Dim parsedCityId As Long
        If Not Long.TryParse(CityId, parsedCityId) Then Return Nothing

        Dim sqlQuery As String = " SELECT TOP 1 Name FROM tblCities WHERE CityId = " & CityId
        Dim result = Me.GetScalar(sqlQuery)

        If (result Is Nothing OrElse result Is DBNull.Value) Then
            Return Nothing
        Else
            Return result.ToString
        End If

    End Function

#End Region

#Region "States"

    ''' <summary>
    ''' Works like SaveCountry: a StateId of 0 or more updates, and a negative one inserts under the
    ''' next id and writes it back, or -1 on failure. CountryId is always written as a number, with
    ''' no NULL mapping.
    ''' </summary>
    Public Function SaveState(ByRef StateId As Integer, ByVal StateName As String, ByVal StateCode As String, ByVal CountryId As Integer) As Boolean
        Dim SQLConnection As New SqlConnection(Me.ConnectionString)
        Dim SQLCommand As New SqlCommand
        Dim NextStateId As Integer = Me.GetNextID("tblStates", "StateId")
        Dim Result As Boolean = False
        Dim sqlQuery As String
        If Not StateId < 0 Then
            sqlQuery = " UPDATE tblStates SET "
            sqlQuery += " Name = " & DataManagerGeneral.FormatSQLString(StateName) & ","
            sqlQuery += " Code = " & DataManagerGeneral.FormatSQLString(StateCode) & ","
            sqlQuery += " CountryId = " & CountryId.ToString
            sqlQuery += " WHERE StateId = " & StateId.ToString
        Else
            sqlQuery = " INSERT INTO tblStates (StateId, Name, Code, CountryId) VALUES ("
            sqlQuery += NextStateId.ToString & ","
            sqlQuery += DataManagerGeneral.FormatSQLString(StateName) & ","
            sqlQuery += DataManagerGeneral.FormatSQLString(StateCode) & ","
            sqlQuery += CountryId.ToString & ")"
            StateId = NextStateId
        End If

        Try
            SQLConnection.Open()
            SQLCommand.Connection = SQLConnection
            SQLCommand.CommandText = sqlQuery
            SQLCommand.ExecuteNonQuery()
            Result = True
        Catch ex As Exception
            StateId = -1
            Result = False
        Finally
            SQLConnection.Close()
            SQLCommand.Dispose()
            SQLConnection.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Calls the DeleteState stored procedure. The result is the Boolean in the first column of the
    ''' last row it returns, and no rows give False. That column must be a bit value for GetBoolean.
    ''' Exceptions are rethrown after cleanup.
    ''' </summary>
    Public Function DeleteState(ByVal StateId As Integer) As Boolean

        Dim sqlcon = New SqlConnection(Me.ConnectionString)
        Dim response As Boolean = False
        Dim data As SqlDataReader
        Dim sqlcmd As New SqlCommand
        Dim spquery As String = "DeleteState"
        Try

            sqlcon.Open()

            sqlcmd.Connection = sqlcon
            sqlcmd.CommandText = spquery
            sqlcmd.CommandType = CommandType.StoredProcedure

            sqlcmd.Parameters.AddWithValue("@StateId", StateId)

            data = sqlcmd.ExecuteReader()

            If data.HasRows Then

                While data.Read()

                    response = data.GetBoolean(0)

                End While

            End If


        Catch ex As Exception

            response = False
            Throw ex
        Finally
            sqlcon.Close()
            sqlcmd.Dispose()
            sqlcon.Dispose()
            If data IsNot Nothing Then data.Close()
        End Try

        Return response

    End Function

#End Region

#Region "Get Date"

    ''' <summary>
    ''' Asks the database function for the current UTC time with its time-zone offset applied. If
    ''' the query or the parsing fails, a fixed value of five hours behind UTC on this machine is
    ''' used instead.
    ''' </summary>
    Public Function GetDateInAzureEnvironment() As Date

        Dim sqlQuery As String
        Dim daTemp As New DataTable
        Dim Result As Date

        Try
            sqlQuery = "SELECT [dbo].[GetDateApplyingOffsetTimeZone]((GETUTCDATE()))"
            daTemp = GetDataTable(sqlQuery)
            ' The value goes through text. ToString and Date.Parse both use the current culture,
            ' so the round trip matches on the same machine.
            Result = Date.Parse(daTemp.Rows(0)(0).ToString)
        Catch ex As Exception
            Result = Date.UtcNow.AddHours(-5)
        End Try

        Return Result
    End Function

#End Region

#Region "EDI"

    ''' <summary>
    ''' Fills a table from the EDI.GetPartnerSettings stored procedure. The Using blocks dispose the
    ''' adapter, command and connection even when Fill throws, and exceptions still reach the
    ''' caller.
    ''' </summary>
    Public Function GetPartnerSettings() As DataTable

        Dim dt As New DataTable

        Using con As New SqlConnection(Me.ConnectionString)

            Using comm As New SqlCommand("[EDI].[GetPartnerSettings]", con)

                comm.CommandType = CommandType.StoredProcedure
                ' The connection is opened explicitly. Fill leaves a connection it did not open
                ' still open, which is why it is closed explicitly afterwards.
                comm.Connection.Open()

                Using data As New SqlDataAdapter(comm)
                    data.Fill(dt)
                End Using

                comm.Connection.Close()
            End Using
        End Using

        Return dt

    End Function

#End Region

End Class

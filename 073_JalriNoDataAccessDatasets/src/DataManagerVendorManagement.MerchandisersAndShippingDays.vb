Imports JalriNo.DataAccess
Imports JalriNo.Enums

Partial Public Class DataManagerVendorManagement
    Inherits DataManagerCommon

#Region "CRUD methods"

#Region "Merchandiser"


    ''' <summary>
    ''' No return type is declared, so the function returns Object, and every path returns an
    ''' anonymous object with Done and Message that callers read late-bound. The name check runs
    ''' before the code check, so a record that fails both reports only the name message.
    ''' MerchandiserId is ByRef and is set to the next key before the INSERT runs, so the caller
    ''' holds that value even when the INSERT then fails and Done is False.
    ''' </summary>
    Public Function InsertMerchandiser(ByRef MerchandiserId As Integer, ByVal FirstName As String, ByVal LastName As String, _
                                       ByVal Picture As String, ByVal IsAdmin As String, ByVal Sex As Short, ByVal SocialSecurity As String, ByVal LicenseNumber As String, ByVal Code As String, ByVal EMail As String, ByVal HomePhone As String, _
                                       ByVal MobilePhone As String, ByVal StateId As Integer, ByVal City As String, ByVal Address As String, ByVal ZipCode As String, ByVal Salary As Single, ByVal ApplicationMode As Integer, ByVal EmploymentDate As String, ByVal UserId As Integer, ByVal WorkEndDate As String, ByVal Comments As String)

        Dim Connection As New SqlClient.SqlConnection(strConn)
        Dim Command As New SqlClient.SqlCommand
        Dim strSQL As String

        ' Passes -1 as the third argument, where UpdateMerchandiser passes the record's own id. A
        ' False result ends the call before any connection is opened.
        If Me.ValidateNameMerchandiser(FirstName, LastName, -1) = True Then
            If Me.ValidateMerchadiserCode(Code, -1) = True Then

                'Erase special chars
                FormatToSQL(FirstName)
                FormatToSQL(LastName)
                FormatToSQL(Picture)
                FormatToSQL(SocialSecurity)
                FormatToSQL(LicenseNumber)
                FormatToSQL(Code)
                FormatToSQL(EMail)
                FormatToSQL(HomePhone)
                FormatToSQL(MobilePhone)
                FormatToSQL(City)
                FormatToSQL(Address)
                FormatToSQL(ZipCode)
                FormatToSQL(EmploymentDate)
                FormatToSQL(WorkEndDate)
                FormatToSQL(Comments)
                FormatToSQL(IsAdmin)

                Try
                    Connection.Open()
                    Command.Connection = Connection
                    Command.CommandType = CommandType.Text
                    ' The new key comes from GetNextID for this table and column and is written
                    ' explicitly as the first value, rather than being generated by the INSERT
                    ' itself.
                    MerchandiserId = CInt(Me.GetNextID("tblMerchandisers", "MerchandiserId"))

                    ' The text arguments are concatenated into the statement with no quotes of
                    ' their own, so whatever form FormatToSQL leaves them in is exactly what lands
                    ' in the SQL. FormatToSQL is called as a statement, so a change reaches these
                    ' ByVal parameters only if it takes its argument ByRef. Sex, StateId, Salary,
                    ' ApplicationMode and UserId are numeric and never pass through it.
                    strSQL = "INSERT INTO tblMerchandisers (MerchandiserId,  FirstName, LastName, Picture, Sex, SocialSecurity, LicenseNumber, Code, EMail, HomePhone, MobilePhone, "
                    strSQL += " StateId, City , Address, ZipCode, Salary, SalaryApplicationMode,  EmploymentDate, UserId, WorkEndDate, Comments, IsAdmin) VALUES "
                    strSQL &= "(" & MerchandiserId.ToString & "," & FirstName & "," & LastName & "," & Picture & "," & Sex.ToString & "," & SocialSecurity & "," & LicenseNumber & ","
                    strSQL &= Code & "," & EMail & "," & HomePhone & "," & MobilePhone & ","
                    ' A StateId of -1 means no state and is written as NULL. Salary uses the
                    ' invariant culture so the decimal separator is always a period: 1234.5 is
                    ' written as 1234.5, not 1234,5, which would add an extra value to the
                    ' comma-separated VALUES list.
                    strSQL &= IIf(StateId <> -1, StateId.ToString, "NULL") & "," & City & "," & Address & "," & ZipCode & "," & Salary.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & ApplicationMode.ToString & "," & EmploymentDate & ","
                    ' For UserId the no-user sentinel is -10, not -1. IIf returns an Object, so
                    ' ToString gives either the number text (7 gives "7") or the word NULL.
                    ' IsAdmin arrives as a String and goes last in the list after FormatToSQL.
                    strSQL &= IIf(UserId <> -10, UserId, "NULL").ToString & "," & WorkEndDate & "," & Comments & ", " & IsAdmin & ")"

                    Command.CommandText = strSQL
                    Command.ExecuteNonQuery()
                    Return New With {.Done = True, .Message = "Saved Successfully"}
                Catch ex As Exception
                    ' Database errors are not thrown to the caller; the exception text becomes the
                    ' Message and Done is False.
                    Return New With {.Done = False, .Message = ex.Message}
                Finally
                    ' Finally runs after the Return in Try or Catch, so the connection is closed
                    ' on every path that reached the Try.
                    Connection.Close()
                    Command.Dispose()
                    Connection.Dispose()
                End Try
            Else
                Return New With {.Done = False, .Message = "Error: Code is already assigned."}
            End If
        Else
            Return New With {.Done = False, .Message = "Error: Merchandiser is already exist."}
        End If

    End Function

    ''' <summary>
    ''' Follows the same flow as InsertMerchandiser and returns the same Done/Message object. Here
    ''' the record's own id is passed to both checks and used in the WHERE clause, and the ByRef id
    ''' is never changed. If no row has that id, the UPDATE affects nothing and Done is still True,
    ''' because the row count from ExecuteNonQuery is ignored.
    ''' </summary>
    Public Function UpdateMerchandiser(ByRef MerchandiserId As Integer, ByVal FirstName As String, ByVal LastName As String, _
                                       ByVal Picture As String, ByVal IsAdmin As String, ByVal Sex As Short, ByVal SocialSecurity As String, ByVal LicenseNumber As String, _
                                       ByVal Code As String, ByVal EMail As String, ByVal HomePhone As String, _
                                       ByVal MobilePhone As String, ByVal StateId As Integer, ByVal City As String, ByVal Address As String, ByVal ZipCode As String, ByVal Salary As Single, ByVal ApplicationMode As Integer, _
                                        ByVal EmploymentDate As String, ByVal UserId As Integer, ByVal WorkEndDate As String, ByVal Comments As String)

        Dim Connection As New SqlClient.SqlConnection(strConn)
        Dim Command As New SqlClient.SqlCommand
        Dim strSQL As String

        'Check if the merchandiser name does not already exist
        If Me.ValidateNameMerchandiser(FirstName, LastName, MerchandiserId) = True Then
            'Check if the Code does not already exist 
            If Me.ValidateMerchadiserCode(Code, MerchandiserId) = True Then
                'Erase special chars
                FormatToSQL(FirstName)
                FormatToSQL(LastName)
                FormatToSQL(Picture)
                FormatToSQL(SocialSecurity)
                FormatToSQL(LicenseNumber)
                FormatToSQL(Code)
                FormatToSQL(EMail)
                FormatToSQL(HomePhone)
                FormatToSQL(MobilePhone)
                FormatToSQL(City)
                FormatToSQL(Address)
                FormatToSQL(ZipCode)
                FormatToSQL(EmploymentDate)
                FormatToSQL(WorkEndDate)
                FormatToSQL(Comments)
                FormatToSQL(IsAdmin)

                Try
                    Connection.Open()
                    Command.Connection = Connection
                    Command.CommandType = CommandType.Text

                    strSQL = "UPDATE tblMerchandisers SET "

                    strSQL &= " FirstName = " & FirstName

                    strSQL &= " ,LastName = " & LastName

                    strSQL &= " ,Picture = " & Picture

                    strSQL &= " ,SocialSecurity = " & SocialSecurity

                    strSQL &= " ,LicenseNumber = " & LicenseNumber

                    strSQL &= " ,Sex = " & Sex.ToString

                    strSQL &= " ,Code = " & Code

                    strSQL &= " ,EMail = " & EMail

                    strSQL &= " ,HomePhone = " & HomePhone

                    strSQL &= " ,MobilePhone = " & MobilePhone

                    ' Uses the same sentinels as the insert: StateId -1 and UserId -10 become
                    ' NULL. Every column is rewritten on each call, so callers must pass the full
                    ' current record, not only the fields that changed.
                    strSQL &= " ,StateId = " & IIf(StateId <> -1, StateId.ToString, "NULL")

                    strSQL &= " ,City = " & City

                    strSQL &= " ,Address = " & Address

                    strSQL &= " ,ZipCode = " & ZipCode

                    strSQL &= " ,Salary = " & Salary.ToString(System.Globalization.CultureInfo.InvariantCulture)

                    strSQL &= " ,SalaryApplicationMode = " & ApplicationMode.ToString

                    strSQL &= " ,EmploymentDate = " & EmploymentDate

                    strSQL &= " ,UserId = " & IIf(UserId <> -10, UserId, "NULL").ToString

                    strSQL &= " ,WorkEndDate = " & WorkEndDate

                    strSQL &= " ,Comments = " & Comments

                    strSQL &= " ,IsAdmin = " & IsAdmin

                    ' Without this clause every row in the table would be overwritten. The key is
                    ' an Integer, so its text is digits only.
                    strSQL &= " WHERE MerchandiserId = " & MerchandiserId.ToString

                    Command.CommandText = strSQL
                    Command.ExecuteNonQuery()
                    Return New With {.Done = True, .Message = "Saved Successfully"}
                Catch ex As Exception
                    Return New With {.Done = False, .Message = ex.Message}
                Finally
                    Connection.Close()
                    Command.Dispose()
                    Connection.Dispose()
                End Try
            Else
                Return New With {.Done = False, .Message = "Error: Code is already assigned."}
            End If

        Else

            Return New With {.Done = False, .Message = "Error: Merchandiser is already exist."}
        End If

    End Function

    ''' <summary>
    ''' Returns True whenever the DELETE runs without error, including when no row had that id. Any
    ''' exception is swallowed and reported as False.
    ''' </summary>
    Public Function DeleteMerchandiser(ByVal MerchandiserId As Integer) As Boolean

        Dim Connection As New SqlClient.SqlConnection(strConn)
        Dim Command As New SqlClient.SqlCommand
        Dim strSQL As String

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            strSQL = "DELETE FROM tblMerchandisers WHERE MerchandiserId = " & MerchandiserId.ToString

            Command.CommandText = strSQL
            Command.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The LEFT OUTER JOIN keeps a merchandiser with no matching state; State and CountryId are
    ''' then NULL.
    ''' </summary>
    Public Function GetMerchandiser(ByVal MerchandiserId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "SELECT tblMerchandisers.*, tblStates.Name AS State, tblStates.CountryId  FROM tblMerchandisers LEFT OUTER JOIN "
        strSQL &= "tblStates ON  tblStates.StateId = tblMerchandisers.StateId "
        strSQL &= " WHERE MerchandiserId = " & MerchandiserId.ToString

        Return GetDataTable(strSQL)

    End Function


    ''' <summary>
    ''' Sorting is optional. A blank StortBy leaves out ORDER BY, so row order is whatever the
    ''' server returns. VB treats a Nothing string as equal to "", so a null StortBy also skips
    ''' sorting.
    ''' </summary>
    Public Function GetMerchandisers(ByVal StortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String

        strSQL = "SELECT tblMerchandisers.*, tblStates.Name AS State "
        strSQL &= " FROM tblMerchandisers LEFT OUTER JOIN "
        strSQL &= "tblStates ON  tblStates.StateId = tblMerchandisers.StateId "

        If StortBy <> "" Then
            strSQL &= FormatOrderBy(StortBy, SortMode)
        End If


        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' DistrictIds and StoreIds are comma-separated id lists, where the exact string "-1" means no
    ''' filter. A merchandiser matches a list if it appears for those ids in either
    ''' tblDistrictsAndStores or tblSuplentMerchandiser, and when both lists are given the two
    ''' conditions are joined with AND. Example: DistrictIds "3,5" with StoreIds "-1" gives WHERE
    ''' (MerchandiserId IN(... DistrictId IN(3,5)) OR MerchandiserId IN(... DistrictId IN(3,5))).
    ''' </summary>
    Public Function GetMerchandisers(ByVal DistrictIds As String, ByVal StoreIds As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String

        ' The literal spans two source lines, so it contains a line break, which SQL reads as
        ' whitespace.
        strSQL = "SELECT tblMerchandisers.MerchandiserId, tblMerchandisers.FirstName, tblMerchandisers.LastName, tblStates.Name AS State,tblMerchandisers. City, 
                  tblMerchandisers.HomePhone, tblMerchandisers.MobilePhone, tblMerchandisers.Salary, tblMerchandisers.Comments "
        strSQL &= " FROM tblMerchandisers LEFT OUTER JOIN "
        strSQL &= "tblStates ON  tblStates.StateId = tblMerchandisers.StateId "


        If DistrictIds <> "-1" Or StoreIds <> "-1" Then
            strSQL &= " WHERE "

            If DistrictIds <> "-1" Then
                ' Each list goes through FormatIntegerList, so a non-integer item throws before
                ' any query runs.
                strSQL &= " (MerchandiserId IN(SELECT MerchandiserId FROM tblDistrictsAndStores WHERE DistrictId IN(" & FormatIntegerList(DistrictIds) & " )) "
                strSQL &= " OR MerchandiserId IN(SELECT MerchandiserId FROM tblSuplentMerchandiser WHERE DistrictId IN(" & FormatIntegerList(DistrictIds) & " ))) "
                ' The AND is added only when the store condition will follow, so a single filter
                ' never ends in a dangling AND.
                If StoreIds <> "-1" Then
                    strSQL &= " AND "
                End If
            End If

            If StoreIds <> "-1" Then
                strSQL &= " (MerchandiserId IN(SELECT MerchandiserId FROM tblDistrictsAndStores WHERE CustomerId IN (" & FormatIntegerList(StoreIds) & ")) "
                strSQL &= " OR MerchandiserId IN(SELECT MerchandiserId FROM tblSuplentMerchandiser WHERE CustomerId IN (" & FormatIntegerList(StoreIds) & "))) "
            End If

        End If


        If SortBy <> "" Then
            strSQL &= FormatOrderBy(SortBy, SortMode)
        End If


        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Matches one term as a substring against FullName, the state name, HomePhone and MobilePhone,
    ''' and returns a row if any of them contains it. Doubling single quotes keeps the term inside
    ''' its literal, while % and _ in the term still act as LIKE wildcards. An empty term gives LIKE
    ''' '%%', which matches every row where any of these columns is non-null.
    ''' </summary>
    Public Function GetMerchandisersBySingleSearchParameter(ByVal SearchParameter As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String

        SearchParameter = Replace(SearchParameter, "'", "''")

        strSQL = "SELECT tblMerchandisers.MerchandiserId, tblMerchandisers.Sex, tblMerchandisers.Code, tblMerchandisers.Address, tblMerchandisers.ZipCode, "
        strSQL &= " tblMerchandisers.City, tblStates.Name AS State, tblMerchandisers.Salary, tblMerchandisers.Comments, tblMerchandisers.FirstName, "
        strSQL &= " tblMerchandisers.LastName, tblMerchandisers.Picture, tblMerchandisers.SocialSecurity, tblMerchandisers.LicenseNumber, tblMerchandisers.EmploymentDate, "
        strSQL &= " tblMerchandisers.WorkEndDate, tblMerchandisers.EMail, tblMerchandisers.HomePhone, tblMerchandisers.MobilePhone, tblMerchandisers.FullName, "
        strSQL &= " tblMerchandisers.SalaryApplicationMode, tblMerchandisers.StateId, tblMerchandisers.UserId, tblMerchandisers.IsAdmin "
        strSQL &= " FROM tblMerchandisers LEFT OUTER JOIN "
        ' Because the join is outer, a merchandiser without a state can still match on name or
        ' phone; for that row the state comparison is simply not true.
        strSQL &= "tblStates ON  tblStates.StateId = tblMerchandisers.StateId  WHERE  tblMerchandisers.FullName LIKE '%" & SearchParameter & "%' OR "
        strSQL &= " tblStates.Name LIKE '%" & SearchParameter & "%' OR "
        strSQL &= " tblMerchandisers.HomePhone LIKE '%" & SearchParameter & "%' OR "
        strSQL &= " tblMerchandisers.MobilePhone LIKE '%" & SearchParameter & "%'"


        If SortBy <> "" Then
            strSQL &= FormatOrderBy(SortBy, SortMode)
        End If


        Return GetDataTable(strSQL)
    End Function
    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row. With several merchandisers linked
    ''' to the customer only one name comes back, and with none the result stays Nothing. Errors
    ''' reach the caller after the Finally block releases the connection.
    ''' </summary>
    Public Function GetMerchandiserNameByStore(ByVal CustomerId As Integer) As String
        Dim MerchandiserName As String = Nothing
        Dim Connection As New SqlClient.SqlConnection(strConn)
        Dim Command As New SqlClient.SqlCommand


        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandText = " SELECT tblMerchandisers.FullName FROM tblDistrictsAndStores INNER JOIN " & _
                                  " tblMerchandisers ON tblDistrictsAndStores.MerchandiserId = tblMerchandisers.MerchandiserId " & _
                                  " WHERE CustomerId = " & CustomerId.ToString

            MerchandiserName = Command.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return MerchandiserName

    End Function
    ''' <summary>
    ''' Returns every merchandiser, not only those linked to the store. Selected is 1 when the
    ''' merchandiser has a tblSuplentMerchandiser row for this customer and district, and
    ''' IsAreaManager comes from that row, or 0 when there is none. Principal holds the id when a
    ''' tblDistrictsAndStores row exists for the same pair, and NULL otherwise. GROUP BY folds
    ''' duplicate joined rows into one per combination. Example: a substitute for customer 10 in
    ''' district 2 gets Selected 1 and sorts before all unselected merchandisers, with names
    ''' ascending within each group.
    ''' </summary>
    Public Function GetMerchandisersByStores(ByVal DistrictId As Integer, ByVal CustomerId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "SELECT t1.MerchandiserId, t1.FullName, IIF(t2.MerchandiserId IS NULL, 0, 1) AS Selected, t3.MerchandiserId AS Principal, ISNULL(t2.IsAreaManager, 0) AS IsAreaManager "
        strSQL &= " FROM tblMerchandisers t1 "
        strSQL &= " LEFT OUTER JOIN tblSuplentMerchandiser t2 ON t2.MerchandiserId = t1.MerchandiserId AND t2.CustomerId = " & CustomerId.ToString & " AND t2.DistrictId = " & DistrictId.ToString
        strSQL &= " LEFT OUTER JOIN tblDistrictsAndStores t3 ON t1.MerchandiserId = t3.MerchandiserId AND t3.CustomerId = " & CustomerId.ToString & " AND t3.DistrictId = " & DistrictId.ToString
        strSQL &= " GROUP BY t1.MerchandiserId, t1.FullName, t2.MerchandiserId, t3.MerchandiserId, t2.IsAreaManager "
        strSQL &= " ORDER BY  IIF(t2.MerchandiserId IS NULL, 0, 1) DESC, t1.FullName ASC "

        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Returns all columns for every merchandiser with that UserId, or an empty table when there
    ''' are none.
    ''' </summary>
    Public Function GetMerchandisersByUserId(ByVal UserId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM tblMerchandisers WHERE UserId = " & UserId.ToString

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Builds the ORDER BY clause from caller text. Each dot-separated part is trimmed, stripped of
    ''' surrounding brackets and re-quoted, so "tblMerchandisers.FullName" becomes
    ''' [tblMerchandisers].[FullName]. The mode is case-insensitive and must be empty, ASC or DESC,
    ''' otherwise ArgumentException is thrown. ("FullName", "desc") gives " ORDER BY [FullName]
    ''' DESC", and the leading space lets callers append it directly.
    ''' </summary>
    Private Shared Function FormatOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        Dim Parts As String() = SortBy.Split("."c)
        ' The builder is used only for QuoteIdentifier, which wraps a name in brackets and doubles
        ' any ] inside it; no connection is needed for that.
        Using Builder As New SqlClient.SqlCommandBuilder()
            For Index As Integer = 0 To Parts.Length - 1
                Parts(Index) = Builder.QuoteIdentifier(Parts(Index).Trim().TrimStart("["c).TrimEnd("]"c))
            Next
        End Using
        ' If(SortMode, "") turns Nothing into "", so a null mode gives a clause with no direction,
        ' which SQL treats as ascending.
        Dim Mode As String = If(SortMode, "").Trim().ToUpperInvariant()
        If Mode <> "" AndAlso Mode <> "ASC" AndAlso Mode <> "DESC" Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        Return " ORDER BY " & String.Join(".", Parts) & " " & Mode
    End Function

    ''' <summary>
    ''' Re-renders a comma-separated id string as plain invariant integers and drops blank items, so
    ''' " 3, ,5" becomes "3,5". Any other item, such as "3a" or a value beyond Integer range, makes
    ''' Integer.Parse throw. An input with only blank items returns "".
    ''' </summary>
    Private Shared Function FormatIntegerList(ByVal Ids As String) As String
        Dim Values As New System.Collections.Generic.List(Of String)
        For Each Item As String In Ids.Split(","c)
            If Item.Trim() <> "" Then
                Values.Add(Integer.Parse(Item.Trim(), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", Values)
    End Function

    ''' <summary>
    ''' Accepts a mixed list of quoted strings and integers. A quoted item has its outer quotes
    ''' removed, doubled quotes collapsed and then every quote doubled again, so escaped and
    ''' unescaped text end up the same: 'O'Neil' and 'O''Neil' both become 'O''Neil'. An unquoted
    ''' item must parse as an integer. Splitting happens on every comma, inside quotes or not, so
    ''' 'A,B' arrives as two pieces and the integer parse throws.
    ''' </summary>
    Private Shared Function FormatValueList(ByVal Values As String) As String
        Dim Items As New System.Collections.Generic.List(Of String)
        For Each Item As String In Values.Split(","c)
            Dim Value As String = Item.Trim()
            If Value = "" Then Continue For
            If Value.Length >= 2 AndAlso Value.StartsWith("'") AndAlso Value.EndsWith("'") Then
                Items.Add("'" & Value.Substring(1, Value.Length - 2).Replace("''", "'").Replace("'", "''") & "'")
            Else
                Items.Add(Integer.Parse(Value, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", Items)
    End Function

#End Region

#Region "Customer Shipping Day and Storage Zones"

    'Get Customer Shipping Days and Storage Zones
    Public Function GetCustomersShippingDaysAndStorageZonesCapacities(ByVal CompanyId As Integer, ByVal CustomerGroupIds As String, ByVal States As String, ByVal StartsWith As String) As DataTable
        ' In each filter argument, "-1" means no filter. CustomerGroupIds also accepts -2 for
        ' customers with no group. With "4,-2,7" the -2 is removed, leaving "4,7", and the clause
        ' becomes (GroupId IS NULL OR GroupId IN(4,7)); with "-2" alone only the IS NULL test
        ' remains.
        Dim SQL As String
        Dim hasNoGroup As Boolean = False
        SQL = "SELECT qryCustomers.CustomerId, qryCustomers.Name, qryCustomers.State, qryCustomersAndGroups.GroupId, tblCustomersAndShippingDays.[Day], "
        SQL &= " tblCustomersAndShippingDays.CarrierId, ISNULL(tblCustomersAndShippingDays.ShippingTime,'') AS ShippingTime, "
        SQL &= " tblCustomersAndShippingDays.TransitTime AS TransitTime, "
        SQL &= " tblCustomersAndInventoryZones.Capacity, tblCustomersAndInventoryZones.StoreInventoryZoneId, "
        SQL &= " ISNULL(tblCarriers.ShortName,'') AS Carrier, ISNULL(tblCarriers.CarrierId,'') AS CarrierId "
        ' The right outer joins keep every customer of the company even with no shipping day or
        ' carrier, and the left joins keep customers with no zone or group. A customer therefore
        ' appears once per combination of its shipping days, zones and group rows; 2 days and 3
        ' zones give 6 rows. Ordering by CustomerId keeps those rows together for the caller to
        ' fold.
        SQL &= " FROM tblCarriers RIGHT OUTER JOIN "
        SQL &= " tblCustomersAndShippingDays ON tblCarriers.CarrierId = tblCustomersAndShippingDays.CarrierId RIGHT OUTER JOIN "
        SQL &= " qryCustomers ON tblCustomersAndShippingDays.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN "
        SQL &= " tblCustomersAndInventoryZones ON qryCustomers.CustomerId = tblCustomersAndInventoryZones.CustomerId LEFT OUTER JOIN "
        SQL &= " qryCustomersAndGroups ON qryCustomers.CustomerId = qryCustomersAndGroups.CustomerId "
        SQL &= " WHERE qryCustomers.CompanyId = " & CompanyId.ToString
        If CustomerGroupIds.Contains("-1") = False Then
            If CustomerGroupIds.Contains("-2") Then
                ' The middle pattern is replaced first, and with a comma, so the neighbours stay
                ' separated: "4,-2,7" becomes "4,7". For "-2,4" and "4,-2", the token and its
                ' single comma are removed instead.
                CustomerGroupIds = CustomerGroupIds.Replace(",-2,", ",").Replace(",-2", "").Replace("-2,", "").Replace("-2", "")
                hasNoGroup = True
            End If
            SQL &= " AND ("
            If hasNoGroup Then
                SQL &= " qryCustomersAndGroups.GroupId IS NULL "
                ' OR is added only when group ids remain after removing -2, so the IS NULL test
                ' can also stand alone.
                If CustomerGroupIds.Length > 0 Then SQL &= " OR "
            End If
            If CustomerGroupIds.Length > 0 Then
                SQL &= " qryCustomersAndGroups.GroupId IN(" & FormatIntegerList(CustomerGroupIds) & ")"
            End If
            SQL &= ")"
        End If

        If States.Contains("-1") = False Then
            ' State values go through FormatValueList, so quoted names and integers are both
            ' accepted; "'FL','GA'" gives IN('FL','GA').
            SQL &= " AND qryCustomers.State IN(" & FormatValueList(States) & ")"
        End If
        If StartsWith.Contains("-1") = False Then
            ' The characters form a T-SQL bracket class, so StartsWith "ABC" gives LIKE '[ABC]%'
            ' and matches names whose first character is A, B or C; "A-D" would be read as a
            ' range. Quotes are doubled so the text stays inside the literal.
            SQL &= " AND qryCustomers.Name LIKE '[" & StartsWith.Replace("'", "''") & "]%'"
        End If

        SQL &= " ORDER BY qryCustomers.CustomerId ASC "

        Dim DataTable As DataTable = GetDataTable(SQL)
        Return DataTable
    End Function

    'Get customer shipping days
    Public Function GetCustomersShippingDaysByCustomerId(ByVal CustomerId As Integer) As DataTable

        Dim SQL As String = ""
        SQL &= " SELECT * FROM "
        SQL &= " qryCustomersAndShippingDays "
        SQL &= " WHERE CustomerId = " & CustomerId.ToString

        Return GetDataTable(SQL)

    End Function

    'Insert Customer Shipping Days
    Public Function InsertCustomerShippingDay(ByVal CustomerId As Integer, ByVal ShippingDays As ArrayList, ByVal ShippingTimes As ArrayList, ByVal Carriers As ArrayList, ByVal TransitTime As ArrayList, ByVal DefaultCarrierId As ArrayList) As Boolean

        ' Replaces a customer's shipping days as a whole. Existing rows are deleted and the lists
        ' rewritten inside one transaction, so a failure in any statement rolls back the delete
        ' too, and errors come back as False rather than being thrown. The lists are parallel and
        ' indexed together. ShippingDays sets the row count, so the other lists need at least as
        ' many items. An empty ShippingDays commits only the delete and returns True.
        Dim Connection As New SqlClient.SqlConnection(strConn)
        Dim Command As New SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction
        Dim strSQL As String
        Dim Counter As Integer
        Dim bolInsert As Boolean = False

        ' The connection and transaction are opened before the Try, so a failure here is thrown to
        ' the caller instead of returning False, and the Finally cleanup does not cover it.
        Connection.Open()
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.Transaction = Transaction

        Try
            'DELETE CUSTOMER SHIPPING DAYS BEFORE INSERT
            strSQL = "DELETE FROM tblCustomersAndShippingDays WHERE CustomerId = " & CustomerId.ToString
            Command.CommandText = strSQL
            Command.ExecuteNonQuery()

            'Insert
            For Counter = 0 To ShippingDays.Count - 1
                strSQL = "INSERT INTO tblCustomersAndShippingDays "
                strSQL &= " (CustomerId, [Day], CarrierId, ShippingTime, TransitTime, DefaultCarrierId) "
                strSQL &= " VALUES (" & CustomerId.ToString & " ,"
                ' Items are Objects read late-bound. The stored day is the given value minus one,
                ' so 3 is stored as 2.
                strSQL &= ShippingDays.Item(Counter) - 1 & ","
                ' An empty carrier, shipping time or transit time item becomes NULL; any other
                ' value goes through DataManagerGeneral.FormatSQLString.
                strSQL &= IIf(Carriers.Item(Counter) = "", "NULL", DataManagerGeneral.FormatSQLString(Carriers.Item(Counter))) & ","
                strSQL &= IIf(ShippingTimes.Item(Counter) = "", "NULL", DataManagerGeneral.FormatSQLString(ShippingTimes.Item(Counter))) & ","
                strSQL &= IIf(TransitTime.Item(Counter) = "", "NULL", DataManagerGeneral.FormatSQLString(TransitTime.Item(Counter))) & ","
                ' Only the first DefaultCarrierId element is used, and the same value is written
                ' on every row; "-1" there means NULL.
                strSQL &= IIf(DefaultCarrierId(0) = "-1", "NULL", DataManagerGeneral.FormatSQLString(DefaultCarrierId(0))) & ")"

                Command.CommandText = strSQL
                Command.ExecuteNonQuery()

            Next

            bolInsert = True

            Transaction.Commit()

        Catch Ex As Exception
            ' Rollback undoes the delete as well as any rows already inserted, so the customer
            ' keeps the days it had before the call.
            Transaction.Rollback()
            bolInsert = False
        Finally
            Command.Dispose()
            Connection.Close()
            Connection.Dispose()
            Transaction.Dispose()
        End Try

        Return bolInsert

    End Function


    ''' <summary>
    ''' With no declared type, the Boolean result comes back as Object. It is True only when at
    ''' least one row was deleted, so a customer with no shipping days gives False. Unlike the
    ''' insert, errors are rethrown after the connection is released.
    ''' </summary>
    Public Function DeleteCustomerShippingDays(ByVal CustomerId As Integer)

        Dim Connection As New SqlClient.SqlConnection(strConn)
        Dim Command As New SqlClient.SqlCommand
        Dim strSQL As String
        Dim bolDelete As Boolean = False
        Dim ExitCode As Integer = 0

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            'DELETE CUSTOMER SHIPPING DAYS 
            strSQL = "DELETE FROM tblCustomersAndShippingDays WHERE CustomerId = " & CustomerId.ToString
            Command.CommandText = strSQL
            ExitCode = Command.ExecuteNonQuery()


        Catch Ex As Exception
            Throw Ex
        Finally

            Command.Dispose()
            Connection.Close()
            Connection.Dispose()

        End Try

        ' ExitCode holds the affected-row count from ExecuteNonQuery.
        If ExitCode > 0 Then
            bolDelete = True
        Else
            bolDelete = False
        End If

        Return bolDelete

    End Function

    'Insert Customer Storage Zones and Capacities
    Public Function InsertCustomerStorageZoneCapacity(ByVal CustomerId As Integer, ByVal CustomerStorageZonesArray As ArrayList, ByVal CustomerStorageZoneCapacityArray As ArrayList) As Boolean

        ' Uses the same replace-all pattern as InsertCustomerShippingDay: delete the customer's
        ' zones, insert one row per zone with the capacity at the same index, then commit, or roll
        ' back and return False on any error. Zone and capacity items are concatenated as they
        ' are, with no NULL handling, so each must render as a valid SQL value.
        Dim Connection As New SqlClient.SqlConnection(strConn)
        Dim Command As New SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction
        Dim strSQL As String
        Dim Counter As Integer
        Dim bolInsert As Boolean = False

        Connection.Open()
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.Transaction = Transaction

        Try
            'DELETE CUSTOMER STORAGE ZONES 
            strSQL = "DELETE FROM tblCustomersAndInventoryZones WHERE CustomerId = " & CustomerId.ToString
            Command.CommandText = strSQL
            Command.ExecuteNonQuery()

            'Insert
            For Counter = 0 To CustomerStorageZonesArray.Count - 1

                strSQL = "INSERT INTO tblCustomersAndInventoryZones "
                strSQL &= " (CustomerId, StoreInventoryZoneId, Capacity) "
                strSQL &= " VALUES (" & CustomerId.ToString & ","
                strSQL &= CustomerStorageZonesArray.Item(Counter) & ","
                strSQL &= CustomerStorageZoneCapacityArray.Item(Counter) & ")"

                Command.CommandText = strSQL
                Command.ExecuteNonQuery()

            Next

            bolInsert = True

            Transaction.Commit()

        Catch Ex As Exception
            Transaction.Rollback()
            bolInsert = False
        Finally
            Command.Dispose()
            Connection.Close()
            Connection.Dispose()
            Transaction.Dispose()
        End Try

        Return bolInsert

    End Function
    'DeleteCustomerStorageZonesCapacities
    Public Function DeleteCustomerStorageZonesCapacities(ByVal CustomerId As Integer) As Boolean

        ' Follows the same rules as DeleteCustomerShippingDays for the inventory zone table: True
        ' only if rows were removed, and errors are rethrown.
        Dim Connection As New SqlClient.SqlConnection(strConn)
        Dim Command As New SqlClient.SqlCommand
        Dim strSQL As String
        Dim bolDelete As Boolean = False
        Dim ExitCode As Integer = 0

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            'DELETE CUSTOMER STORAGE ZONES 
            strSQL = "DELETE FROM tblCustomersAndInventoryZones WHERE CustomerId = " & CustomerId.ToString
            Command.CommandText = strSQL
            ExitCode = Command.ExecuteNonQuery()


        Catch Ex As Exception
            Throw Ex
        Finally

            Command.Dispose()
            Connection.Close()
            Connection.Dispose()

        End Try

        If ExitCode > 0 Then
            bolDelete = True
        Else
            bolDelete = False
        End If

        Return bolDelete

    End Function

    'GetStoreOrderReturns
    Public Function GetStoreOrderReturns(ByVal StoreOrderId As Integer) As DataTable

        ' BunchesReturned is returned as BunchesOut and BunchesShipped as BunchesIn, both 0 when
        ' NULL, and StoreId comes back as CustomerId. IsSaved is a constant 1 on every row.
        Dim SQL As String = "SELECT StoreOrderReturnId, StoreOrderId, LineId, StoreId AS CustomerId, DueDate, ISNULL(BunchesReturned,0) AS BunchesOut, "
        SQL &= " ISNULL(BunchesShipped, 0) AS BunchesIn, "
        SQL &= " ProductId,  DateInvoiced, DateInvoiceModified, IsCombo, RecipeId, Name, Price, "
        ' AmountIn uses the raw BunchesShipped, not the ISNULL value, so a NULL shipped count
        ' gives a NULL amount while BunchesIn shows 0. A Price of 2.5 with 4 shipped gives 10.
        SQL &= " AmountIn = (Price * BunchesShipped), "
        SQL &= " Slot, Pack, BoxCode, StoreBoxes, StemsPerBunch, RosesPerBunch, 1 AS IsSaved"
        SQL &= " FROM qryStoreSalesAndReturns "
        SQL &= " WHERE StoreOrderId = " & StoreOrderId.ToString
        ' Rows are ordered by LineId, so lines come back in their stored sequence.
        SQL &= " ORDER BY LineId ASC "


        Dim DataTable As DataTable = GetDataTable(SQL, 900)
        Return DataTable

    End Function


#End Region

#End Region


End Class

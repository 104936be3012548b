' Reads and writes carriers, their transport-service links, carrier codes, carrier groups and
' group pickup schedules by building SQL text and running it. Queries go through the base-class
' helpers GetDataTable and GetScalar, or through an SqlConnection that the method opens itself.
' Multi-table writes open one transaction, run their changes inside it and commit only after the
' last statement. InsertCarrier and UpdateCarrier pass their command to SaveCarrierCodes, and the
' grouped InsertCarrierGroup passes its transaction to SaveSchedule, so both helpers expect an
' open transaction and never commit. Text input becomes SQL literals in place, while sort input
' passes through FormatOrderBy, FormatSortColumn and FormatSortMode before it reaches an ORDER BY
' clause.
Imports System.Data.SqlClient
Imports JalriNo.Tools
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums

''' <summary>
''' Connection-owning methods read _connectionString and build SQL through GetDataTable, GetScalar,
''' GetNextID and FormatSQLString, none of which are declared here, so they come from
''' DataManagerCommon.
''' </summary>
Public Class DataManagerCarriers : Inherits DataManagerCommon

    ''' <summary>
    ''' The connection string is only handed to the base constructor; methods here open a new
    ''' SqlConnection on each call and dispose it before returning.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

    ''' <summary>
    ''' Rewrites the caller's variable because it is ByRef. "" and Nothing both compare equal to ""
    ''' in Visual Basic, so either becomes NULL. Any other value has its apostrophes turned into
    ''' backticks and is wrapped in quotes, so O'Hara becomes 'O`Hara'.
    ''' </summary>
    Private Sub FormatToSQL(ByRef strVar As String)
        If strVar = "" Then
            strVar = "NULL"
        Else
            strVar = "'" & strVar.Replace("'", "`") & "'"
        End If
    End Sub

    ''' <summary>
    ''' Turns a possibly dotted column reference into bracketed identifiers, one pair of brackets
    ''' per dot-separated part. For example, dbo.ShortName becomes [dbo].[ShortName]. A Nothing or
    ''' empty input becomes [].
    ''' </summary>
    Private Function FormatSortColumn(ByVal column As String) As String
        Dim parts() As String = If(column, "").Trim().Split("."c)
        For i As Integer = 0 To parts.Length - 1
            ' Existing outer brackets are trimmed first so that [Name] is not wrapped twice. Any ]
            ' left inside is doubled, so a]b becomes [a]]b].
            parts(i) = "[" & parts(i).Trim().Trim("["c, "]"c).Replace("]", "]]") & "]"
        Next
        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' Only a case-insensitive "DESC", after trimming, yields DESC. Nothing, "", "desc " and every
    ''' other word yield ASC, so the value placed in SQL is always one of two keywords.
    ''' </summary>
    Private Function FormatSortMode(ByVal mode As String) As String
        If String.Equals(If(mode, "").Trim(), "DESC", StringComparison.OrdinalIgnoreCase) Then Return "DESC"
        Return "ASC"
    End Function

    ''' <summary>
    ''' Splits a comma-separated sort list and rebuilds it item by item. For example, "ShortName
    ''' DESC, Name" becomes "[ShortName] DESC, [Name]". Blank items are dropped, so
    ''' "Name,,ShortName" gives "[Name], [ShortName]".
    ''' </summary>
    Private Function FormatOrderBy(ByVal orderBy As String) As String
        Dim items As New System.Collections.Generic.List(Of String)
        For Each item As String In If(orderBy, "").Split(","c)
            ' Items split on spaces with empty entries removed, so several spaces between a column
            ' and its direction count as one. Words after the second one are ignored.
            Dim words() As String = item.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then Continue For
            Dim column As String = FormatSortColumn(words(0))
            ' The second word never reaches SQL directly. It passes through FormatSortMode, so
            ' "Name down" becomes "[Name] ASC".
            If words.Length > 1 Then column = column & " " & FormatSortMode(words(1))
            items.Add(column)
        Next
        Return String.Join(", ", items.ToArray())
    End Function

    ''' <summary>
    '''   Gets the Carriers
    ''' </summary>
    ''' <returns> Return One DataTable</returns>
    Public Function GetCarriers(ByVal CompanyId As Int32) As DataTable
        ' Returns three columns for one company, ordered by ShortName. CompanyId is an Int32, so
        ' its text can only be digits with an optional sign.
        Dim SQL As String
        SQL = "SELECT CarrierId, ShortName, Name FROM tblCarriers "
        SQL = SQL & "WHERE CompanyId = " & CompanyId.ToString()
        SQL = SQL & " ORDER BY ShortName"
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    '''   Gets the carriers
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="SortBy"></param>
    ''' <param name="SortMode"></param>
    ''' <returns> Return One DataTable</returns>
    Public Function GetCarriers(ByVal CompanyId As Int32, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' Both sort arguments are normalised before they reach the ORDER BY clause.
        Dim SQL As String

        ' SortMode is appended after the whole formatted list, so it applies to the last column
        ' only. For example, SortBy "ShortName, Name" with SortMode "desc" gives ORDER BY
        ' [ShortName], [Name] DESC.
        SQL = "SELECT * FROM tblCarriers WHERE CompanyId = " & CompanyId.ToString & _
                " ORDER BY " & FormatOrderBy(SortBy) & " " & FormatSortMode(SortMode)
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    '''   Gets the carriers
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="Name"></param>
    ''' <param name="SortBy"></param>
    ''' <param name="SortMode"></param>
    ''' <returns> Return One DataTable</returns>
    Public Function GetCarriers(ByVal CompanyId As Int32, ByVal Name As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' Adds a contains-match on Name to the company filter when a name is given, and sorts in
        ' the same way as the three-argument overload.
        Dim SQL As String
        SQL = " SELECT * FROM tblCarriers WHERE CompanyId = " & CompanyId.ToString
        ' Nothing counts as "" here, so no name filter is added. A given name has its apostrophes
        ' doubled; characters such as % and _ keep their LIKE meaning inside the pattern.
        If Not Name = "" Then
            SQL = SQL & " AND Name LIKE '%" & Name.Replace("'", "''") & "%' "
        End If
        SQL = SQL & " ORDER BY " & FormatOrderBy(SortBy) & " " & FormatSortMode(SortMode)
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Adds a carrier, its transport-service links and its codes in one transaction. The new id
    ''' comes back through the ByRef Id on success, and Id is -1 on failure. Exceptions inside the
    ''' Try are swallowed and reported as False. Each text argument is rewritten in place into an
    ''' SQL literal before the Try starts, so the INSERT below can concatenate them directly.
    ''' </summary>
    Public Function InsertCarrier(ByRef Id As Int32, ByVal CompanyId As Int32, ByVal ShortName As String, ByVal Name As String, _
        ByVal Address As String, ByVal City As String, ByVal StateId As String, ByVal ZipCode As String, ByVal Phone As String, _
        ByVal Fax As String, ByVal OpenTime As String, ByVal CloseTime As String, ByVal Comments As String, _
        ByVal ContactName1 As String, ByVal ContactJobTitle1 As String, ByVal ContactPhone1 As String, ByVal ContactMobile1 As String, _
        ByVal ContactFax1 As String, ByVal ContactHomePhone1 As String, ByVal ContactEmail1 As String, ByVal ContactComments1 As String, _
        ByVal ContactName2 As String, ByVal ContactJobTitle2 As String, ByVal ContactPhone2 As String, ByVal ContactMobile2 As String, _
        ByVal ContactFax2 As String, ByVal ContactHomePhone2 As String, ByVal ContactEmail2 As String, ByVal ContactComments2 As String, _
        ByVal TransportServices() As String, ByVal GlobalEntity As Boolean, ByVal dtCarrierCodes As DataTable, ByVal URLEndpoint As String, ByVal IntegrationStrategyId As String) As Boolean
        Dim cnn As New SqlClient.SqlConnection(_connectionString)
        Dim cmn As New System.Data.SqlClient.SqlCommand
        Dim Items As Int32
        Dim SQL As String
        Dim GLobalID As String

        ' The id is taken before the transaction opens. If the insert later fails, Id is reset to
        ' -1 and the taken number is not reused by this call.
        Id = GetNextID("tblCarriers", "CarrierId")

        ' Name and ShortName are always quoted, so an empty value is stored as '' rather than
        ' NULL. An apostrophe is stored as a backtick.
        Name = Name.Replace("'", "`")
        Name = "'" & Name & "'"

        ShortName = ShortName.Replace("'", "`")
        ShortName = "'" & ShortName & "'"

        ' Times double their apostrophes instead of using backticks, and Nothing or "" becomes ''
        ' rather than NULL.
        OpenTime = "'" & If(OpenTime, "").Replace("'", "''") & "'"
        CloseTime = "'" & If(CloseTime, "").Replace("'", "''") & "'"

        ' Every optional text column from here on follows the same rule: "" or Nothing becomes
        ' NULL, and anything else becomes a quoted literal with apostrophes turned into backticks.
        If Address = "" Then
            Address = "NULL"
        Else
            Address = "'" & Address.Replace("'", "`") & "'"
        End If

        ' "-1" is the only value mapped to NULL here; an empty StateId becomes ''.
        If StateId = "-1" Then
            StateId = "NULL"
        Else
            StateId = "'" & StateId.Replace("'", "''") & "'"
        End If


        ' NEWID() is written unquoted, so SQL Server generates a new uniqueidentifier for the row.
        ' When GlobalEntity is False the column gets NULL.
        If GlobalEntity Then
            GLobalID = "NEWID()"
        Else
            GLobalID = "NULL"
        End If

        If City = "" Then
            City = "NULL"
        Else
            City = "'" & City.Replace("'", "`") & "'"
        End If
        If ZipCode = "" Then
            ZipCode = "NULL"
        Else
            ZipCode = "'" & ZipCode.Replace("'", "`") & "'"
        End If

        If Phone = "" Then
            Phone = "NULL"
        Else
            Phone = "'" & Phone.Replace("'", "`") & "'"
        End If
        If Fax = "" Then
            Fax = "NULL"
        Else
            Fax = "'" & Fax.Replace("'", "`") & "'"
        End If
        If Comments = "" Then
            Comments = "NULL"
        Else
            Comments = "'" & Comments.Replace("'", "`") & "'"
        End If

        If ContactName1 = "" Then
            ContactName1 = "NULL"
        Else
            ContactName1 = "'" & ContactName1.Replace("'", "`") & "'"
        End If
        If ContactJobTitle1 = "" Then
            ContactJobTitle1 = "NULL"
        Else
            ContactJobTitle1 = "'" & ContactJobTitle1.Replace("'", "`") & "'"
        End If
        If ContactPhone1 = "" Then
            ContactPhone1 = "NULL"
        Else
            ContactPhone1 = "'" & ContactPhone1.Replace("'", "`") & "'"
        End If
        If ContactMobile1 = "" Then
            ContactMobile1 = "NULL"
        Else
            ContactMobile1 = "'" & ContactMobile1.Replace("'", "`") & "'"
        End If
        If ContactFax1 = "" Then
            ContactFax1 = "NULL"
        Else
            ContactFax1 = "'" & ContactFax1.Replace("'", "`") & "'"
        End If
        If ContactHomePhone1 = "" Then
            ContactHomePhone1 = "NULL"
        Else
            ContactHomePhone1 = "'" & ContactHomePhone1.Replace("'", "`") & "'"
        End If
        If ContactEmail1 = "" Then
            ContactEmail1 = "NULL"
        Else
            ContactEmail1 = "'" & ContactEmail1.Replace("'", "`") & "'"
        End If
        If ContactComments1 = "" Then
            ContactComments1 = "NULL"
        Else
            ContactComments1 = "'" & ContactComments1.Replace("'", "`") & "'"
        End If

        If ContactName2 = "" Then
            ContactName2 = "NULL"
        Else
            ContactName2 = "'" & ContactName2.Replace("'", "`") & "'"
        End If
        If ContactJobTitle2 = "" Then
            ContactJobTitle2 = "NULL"
        Else
            ContactJobTitle2 = "'" & ContactJobTitle2.Replace("'", "`") & "'"
        End If
        If ContactPhone2 = "" Then
            ContactPhone2 = "NULL"
        Else
            ContactPhone2 = "'" & ContactPhone2.Replace("'", "`") & "'"
        End If
        If ContactMobile2 = "" Then
            ContactMobile2 = "NULL"
        Else
            ContactMobile2 = "'" & ContactMobile2.Replace("'", "`") & "'"
        End If
        If ContactFax2 = "" Then
            ContactFax2 = "NULL"
        Else
            ContactFax2 = "'" & ContactFax2.Replace("'", "`") & "'"
        End If
        If ContactHomePhone2 = "" Then
            ContactHomePhone2 = "NULL"
        Else
            ContactHomePhone2 = "'" & ContactHomePhone2.Replace("'", "`") & "'"
        End If
        If ContactEmail2 = "" Then
            ContactEmail2 = "NULL"
        Else
            ContactEmail2 = "'" & ContactEmail2.Replace("'", "`") & "'"
        End If
        If ContactComments2 = "" Then
            ContactComments2 = "NULL"
        Else
            ContactComments2 = "'" & ContactComments2.Replace("'", "`") & "'"
        End If

        ' URLEndpoint keeps its apostrophes by doubling them. Both "" and Nothing compare as empty
        ' and become NULL.
        If String.IsNullOrEmpty(URLEndpoint.ToString) Then
            URLEndpoint = "NULL"
        Else
            URLEndpoint = "'" & URLEndpoint.Replace("'", "''") & "'"
        End If

        ' The integration strategy is written to the IntegrationStrategyTypeId column, quoted,
        ' with apostrophes doubled.
        If String.IsNullOrEmpty(IntegrationStrategyId.ToString) Or IntegrationStrategyId.ToString = "-1" Then
            IntegrationStrategyId = "NULL"
        Else
            IntegrationStrategyId = "'" & IntegrationStrategyId.Replace("'", "''") & "'"
        End If

        Dim Tra As SqlClient.SqlTransaction
        Dim Save As Boolean
        ' Items is the last index, so an empty array gives -1 and the link loop runs zero times. A
        ' Nothing array throws here, before the Try, so the caller gets the exception instead of
        ' False.
        Items = TransportServices.Length - 1
        Try
            cnn.Open()
            ' The carrier row, its transport links and its codes all run on cmn, which is bound to
            ' Tra. They are committed together or not at all.
            Tra = cnn.BeginTransaction
            cmn.Connection = cnn
            cmn.Transaction = Tra
            cmn.CommandType = CommandType.Text

            SQL = "INSERT INTO tblCarriers (CompanyId, CarrierId, ShortName, Name, Address, City"
            SQL = SQL & ", StateId, ZipCode, Phone, Fax, OpenTime, CloseTime, Comments"
            SQL = SQL & ", ContactName1, ContactJobTitle1, ContactPhone1, ContactMobile1, ContactFax1"
            SQL = SQL & ", ContactHomePhone1, ContactEmail1, ContactComments1"
            SQL = SQL & ", ContactName2, ContactJobTitle2, ContactPhone2, ContactMobile2, ContactFax2"
            SQL = SQL & ", ContactHomePhone2, ContactEmail2, ContactComments2, GlobalID, URLEndpoint, IntegrationStrategyTypeId) VALUES"
            SQL = SQL & "(" & CompanyId.ToString & "," & Id.ToString & "," & ShortName & "," & Name & "," & Address & "," & City & "," & StateId & "," & ZipCode & "," & Phone
            SQL = SQL & "," & Fax & "," & OpenTime & "," & CloseTime & "," & Comments
            SQL = SQL & "," & ContactName1 & "," & ContactJobTitle1 & "," & ContactPhone1 & "," & ContactMobile1 & "," & ContactFax1
            SQL = SQL & "," & ContactHomePhone1 & "," & ContactEmail1 & "," & ContactComments1
            SQL = SQL & "," & ContactName2 & "," & ContactJobTitle2 & "," & ContactPhone2 & "," & ContactMobile2 & "," & ContactFax2
            SQL = SQL & "," & ContactHomePhone2 & "," & ContactEmail2 & "," & ContactComments2 & "," & GLobalID & "," & URLEndpoint & "," & IntegrationStrategyId & ")"

            cmn.CommandText = SQL
            cmn.ExecuteNonQuery()

            For i As Integer = 0 To Items
                SQL = "INSERT INTO tblCarriersAndTransportServices (CarrierId, TransportServiceId "
                SQL = SQL & ") VALUES "
                ' Each service id must parse as an Int32. A value such as "x" raises
                ' FormatException, which rolls back the carrier row already inserted and makes the
                ' method return False.
                SQL = SQL & "(" & Id.ToString & "," & Int32.Parse(TransportServices(i)).ToString()
                SQL = SQL & ")"
                cmn.CommandText = SQL
                cmn.ExecuteNonQuery()
            Next
            'Save Carrier Codes
            SaveCarrierCodes(Id, dtCarrierCodes, cmn)

            ' SaveCarrierCodes rethrows its exceptions, so a failure while saving codes
            ' skips this Commit and the whole insert is rolled back.
            Tra.Commit()
            Save = True
        Catch ex As Exception
            ' A failed insert reports -1 through the ByRef Id, so callers must check both the
            ' return value and Id.
            Id = -1
            ' Tra is still Nothing when Open or BeginTransaction threw, so Rollback is attempted
            ' only when a transaction exists.
            If Tra IsNot Nothing Then Tra.Rollback()
            Save = False
        Finally
            ' Runs on both success and failure: the connection is closed, then the transaction,
            ' command and connection are disposed.
            cnn.Close()
            If Tra IsNot Nothing Then Tra.Dispose()
            cmn.Dispose()
            cnn.Dispose()
        End Try
        Return Save
    End Function
    ''' <summary>
    '''  Update a carrier
    ''' </summary>
    ''' <param name="Id"></param>
    ''' <param name="ShortName"></param>
    ''' <param name="Name"></param>
    ''' <param name="Address"></param>
    ''' <param name="City"></param>
    ''' <param name="StateId"></param>
    ''' <param name="ZipCode"></param>
    ''' <param name="Phone"></param>
    ''' <param name="Fax"></param>
    ''' <param name="OpenTime"></param>
    ''' <param name="CloseTime"></param>
    ''' <param name="Comments"></param>
    ''' <param name="ModifiedBy"></param>
    ''' <returns></returns>
    Public Function UpdateCarrier(ByVal Id As Int32, ByVal ShortName As String, ByVal Name As String, _
        ByVal Address As String, ByVal City As String, ByVal StateId As String, ByVal ZipCode As String, ByVal Phone As String, _
        ByVal Fax As String, ByVal OpenTime As String, ByVal CloseTime As String, ByVal Comments As String, _
        ByVal ContactName1 As String, ByVal ContactJobTitle1 As String, ByVal ContactPhone1 As String, ByVal ContactMobile1 As String, _
        ByVal ContactFax1 As String, ByVal ContactHomePhone1 As String, ByVal ContactEmail1 As String, ByVal ContactComments1 As String, _
        ByVal ContactName2 As String, ByVal ContactJobTitle2 As String, ByVal ContactPhone2 As String, ByVal ContactMobile2 As String, _
        ByVal ContactFax2 As String, ByVal ContactHomePhone2 As String, ByVal ContactEmail2 As String, ByVal ContactComments2 As String, _
        ByVal ModifiedBy As String, ByVal TransportServices() As String, ByVal GlobalEntity As Boolean, ByVal GlobalID As String, ByVal dtCarrierCodes As DataTable, ByVal URLEndpoint As String,
        ByVal IntegrationStrategyId As String) As Boolean

        ' Overwrites every editable carrier column, then replaces the carrier's transport links
        ' and codes, all inside one transaction. It returns True after the commit, and returns
        ' False after a rollback when any statement fails; the exception is not passed on. Text
        ' arguments are turned into SQL literals in the same way as in InsertCarrier, and
        ' ModifiedBy follows the empty-becomes-NULL rule. The UPDATE does not set GlobalID.
        Dim cnn As New SqlClient.SqlConnection(_connectionString)
        Dim cmn As New System.Data.SqlClient.SqlCommand
        Dim Save As Boolean
        Dim Items As Int32
        Dim SQL As String
        ' Name and ShortName are always quoted here too, so clearing them stores '' rather than
        ' NULL.
        Name = Name.Replace("'", "`")
        Name = "'" & Name & "'"

        ShortName = ShortName.Replace("'", "`")
        ShortName = "'" & ShortName & "'"

        OpenTime = "'" & If(OpenTime, "").Replace("'", "''") & "'"
        CloseTime = "'" & If(CloseTime, "").Replace("'", "''") & "'"

        If Address = "" Then
            Address = "NULL"
        Else
            Address = "'" & Address.Replace("'", "`") & "'"
        End If

        ' "-1" becomes NULL. Unlike InsertCarrier, which doubles an apostrophe in StateId, this
        ' method turns it into a backtick.
        If StateId = "-1" Then
            StateId = "NULL"
        Else
            StateId = "'" & StateId.Replace("'", "`") & "'"
        End If

        If City = "" Then
            City = "NULL"
        Else
            City = "'" & City.Replace("'", "`") & "'"
        End If
        If ZipCode = "" Then
            ZipCode = "NULL"
        Else
            ZipCode = "'" & ZipCode.Replace("'", "`") & "'"
        End If

        If Phone = "" Then
            Phone = "NULL"
        Else
            Phone = "'" & Phone.Replace("'", "`") & "'"
        End If
        If Fax = "" Then
            Fax = "NULL"
        Else
            Fax = "'" & Fax.Replace("'", "`") & "'"
        End If
        If Comments = "" Then
            Comments = "NULL"
        Else
            Comments = "'" & Comments.Replace("'", "`") & "'"
        End If

        If ContactName1 = "" Then
            ContactName1 = "NULL"
        Else
            ContactName1 = "'" & ContactName1.Replace("'", "`") & "'"
        End If
        If ContactJobTitle1 = "" Then
            ContactJobTitle1 = "NULL"
        Else
            ContactJobTitle1 = "'" & ContactJobTitle1.Replace("'", "`") & "'"
        End If
        If ContactPhone1 = "" Then
            ContactPhone1 = "NULL"
        Else
            ContactPhone1 = "'" & ContactPhone1.Replace("'", "`") & "'"
        End If
        If ContactMobile1 = "" Then
            ContactMobile1 = "NULL"
        Else
            ContactMobile1 = "'" & ContactMobile1.Replace("'", "`") & "'"
        End If
        If ContactFax1 = "" Then
            ContactFax1 = "NULL"
        Else
            ContactFax1 = "'" & ContactFax1.Replace("'", "`") & "'"
        End If
        If ContactHomePhone1 = "" Then
            ContactHomePhone1 = "NULL"
        Else
            ContactHomePhone1 = "'" & ContactHomePhone1.Replace("'", "`") & "'"
        End If
        If ContactEmail1 = "" Then
            ContactEmail1 = "NULL"
        Else
            ContactEmail1 = "'" & ContactEmail1.Replace("'", "`") & "'"
        End If
        If ContactComments1 = "" Then
            ContactComments1 = "NULL"
        Else
            ContactComments1 = "'" & ContactComments1.Replace("'", "`") & "'"
        End If

        If ContactName2 = "" Then
            ContactName2 = "NULL"
        Else
            ContactName2 = "'" & ContactName2.Replace("'", "`") & "'"
        End If
        If ContactJobTitle2 = "" Then
            ContactJobTitle2 = "NULL"
        Else
            ContactJobTitle2 = "'" & ContactJobTitle2.Replace("'", "`") & "'"
        End If
        If ContactPhone2 = "" Then
            ContactPhone2 = "NULL"
        Else
            ContactPhone2 = "'" & ContactPhone2.Replace("'", "`") & "'"
        End If
        If ContactMobile2 = "" Then
            ContactMobile2 = "NULL"
        Else
            ContactMobile2 = "'" & ContactMobile2.Replace("'", "`") & "'"
        End If
        If ContactFax2 = "" Then
            ContactFax2 = "NULL"
        Else
            ContactFax2 = "'" & ContactFax2.Replace("'", "`") & "'"
        End If
        If ContactHomePhone2 = "" Then
            ContactHomePhone2 = "NULL"
        Else
            ContactHomePhone2 = "'" & ContactHomePhone2.Replace("'", "`") & "'"
        End If
        If ContactEmail2 = "" Then
            ContactEmail2 = "NULL"
        Else
            ContactEmail2 = "'" & ContactEmail2.Replace("'", "`") & "'"
        End If
        If ContactComments2 = "" Then
            ContactComments2 = "NULL"
        Else
            ContactComments2 = "'" & ContactComments2.Replace("'", "`") & "'"
        End If
        ' An empty ModifiedBy stores NULL in the ModifiedBy column, while DateModified is still
        ' set to the server time below.
        If ModifiedBy = "" Then
            ModifiedBy = "NULL"
        Else
            ModifiedBy = "'" & ModifiedBy.Replace("'", "`") & "'"
        End If
        If String.IsNullOrEmpty(URLEndpoint.ToString) Then
            URLEndpoint = "NULL"
        Else
            URLEndpoint = "'" & URLEndpoint.Replace("'", "''") & "'"
        End If
        ' Both "" and "-1" mean no integration strategy and are stored as NULL, as in
        ' InsertCarrier.
        If String.IsNullOrEmpty(IntegrationStrategyId.ToString) Or IntegrationStrategyId.ToString = "-1" Then
            IntegrationStrategyId = "NULL"
        Else
            IntegrationStrategyId = "'" & IntegrationStrategyId.Replace("'", "''") & "'"
        End If

        Dim Tra As SqlClient.SqlTransaction
        Items = TransportServices.Length - 1
        Try
            cnn.Open()
            ' Every statement below shares cmn and Tra, so a failure in the link or code steps
            ' also undoes the column update.
            Tra = cnn.BeginTransaction
            cmn.Connection = cnn
            cmn.Transaction = Tra
            cmn.CommandType = CommandType.Text

            SQL = "UPDATE tblCarriers SET "
            SQL = SQL & "Name = " & Name
            SQL = SQL & ", ShortName = " & ShortName
            SQL = SQL & ", Address = " & Address
            SQL = SQL & ", City = " & City
            SQL = SQL & ", StateId = " & StateId
            SQL = SQL & ", ZipCode = " & ZipCode
            SQL = SQL & ", Phone = " & Phone
            SQL = SQL & ", Fax = " & Fax
            SQL = SQL & ", OpenTime = " & OpenTime
            SQL = SQL & ", CloseTime = " & CloseTime
            SQL = SQL & ", Comments = " & Comments
            SQL = SQL & ", ContactName1 = " & ContactName1
            SQL = SQL & ", ContactJobTitle1 = " & ContactJobTitle1
            SQL = SQL & ", ContactPhone1 = " & ContactPhone1
            SQL = SQL & ", ContactMobile1 = " & ContactMobile1
            SQL = SQL & ", ContactFax1 = " & ContactFax1
            SQL = SQL & ", ContactHomePhone1 = " & ContactHomePhone1
            SQL = SQL & ", ContactEmail1 = " & ContactEmail1
            SQL = SQL & ", ContactComments1 = " & ContactComments1
            SQL = SQL & ", ContactName2 = " & ContactName2
            SQL = SQL & ", ContactJobTitle2 = " & ContactJobTitle2
            SQL = SQL & ", ContactPhone2 = " & ContactPhone2
            SQL = SQL & ", ContactMobile2 = " & ContactMobile2
            SQL = SQL & ", ContactFax2 = " & ContactFax2
            SQL = SQL & ", ContactHomePhone2 = " & ContactHomePhone2
            SQL = SQL & ", ContactEmail2 = " & ContactEmail2
            SQL = SQL & ", ContactComments2 = " & ContactComments2
            ' GETDATE() is evaluated by SQL Server, so the timestamp is the database server's
            ' clock, not the caller's.
            SQL = SQL & ", DateModified = GETDATE()"
            SQL = SQL & ", ModifiedBy = " & ModifiedBy
            SQL = SQL & ", URLEndpoint = " & URLEndpoint
            SQL = SQL & ", IntegrationStrategyTypeId = " & IntegrationStrategyId


            ' The affected row count is not read, so the link and code steps run for this Id
            ' whether or not a carrier row matched.
            SQL = SQL & " WHERE CarrierId = " & Id.ToString

            cmn.CommandText = SQL
            cmn.ExecuteNonQuery()

            ' Links are replaced, not merged: all existing rows for the carrier are deleted and
            ' the array is inserted again. An empty TransportServices array therefore leaves the
            ' carrier with no transport services.
            SQL = " DELETE FROM tblCarriersAndTransportServices WHERE CarrierId = " & Id.ToString
            cmn.CommandText = SQL
            cmn.ExecuteNonQuery()

            For i As Integer = 0 To Items
                SQL = "INSERT INTO tblCarriersAndTransportServices (CarrierId, TransportServiceId "
                SQL = SQL & ") VALUES "
                SQL = SQL & "(" & Id.ToString & "," & Int32.Parse(TransportServices(i)).ToString()
                SQL = SQL & ")"
                cmn.CommandText = SQL
                cmn.ExecuteNonQuery()
            Next
            'Save Carrier Codes
            SaveCarrierCodes(Id, dtCarrierCodes, cmn)
            Tra.Commit()
            Save = True
        Catch ex As Exception
            ' Rollback undoes the column update and the link deletion together, so the carrier
            ' keeps its previous data when the method returns False.
            If Tra IsNot Nothing Then Tra.Rollback()
            Save = False
        Finally
            cnn.Close()
            If Tra IsNot Nothing Then Tra.Dispose()
            cmn.Dispose()
            cnn.Dispose()
        End Try
        Return Save
    End Function

    ''' <summary>
    '''   Delete a Carrier
    ''' </summary>
    ''' <param name="Id"></param>
    ''' <returns></returns>
    Public Function DeleteCarrier(ByVal Id As Int32) As Boolean
        ' Deletes a carrier and its transport links and codes, but only when no shipment, customer
        ' link or customer shipping day refers to it. It returns True after the commit. Every
        ' failure, including a blocked delete, is thrown to the caller with a readable message, so
        ' the method never returns False.
        Dim cnn As New SqlClient.SqlConnection(_connectionString)
        Dim cmn As New System.Data.SqlClient.SqlCommand
        Dim SQL As String
        Dim Save As Boolean
        Dim Dt As DataTable
        Dim Dr As DataRow
        Dim Customers As String = ""

        Dim Tra As SqlClient.SqlTransaction
        Try
            cnn.Open()
            Tra = cnn.BeginTransaction
            cmn.Connection = cnn
            cmn.Transaction = Tra
            cmn.CommandType = CommandType.Text

            ' The links are deleted before the checks run. When a check throws, Commit is never
            ' reached and disposing the uncommitted transaction in Finally rolls this deletion
            ' back.
            SQL = "DELETE FROM tblCarriersAndTransportServices WHERE CarrierId = " & Id.ToString()
            cmn.CommandText = SQL
            cmn.ExecuteNonQuery()

            'If carriers is related to a shipmet order then prevent the delete
            SQL = "SELECT COUNT(*) FROM tblFlowerOrderShipments WHERE CarrierId = " & Id.ToString()
            ' The checks run through GetScalar and GetDataTable rather than cmn, in a fixed order:
            ' shipments, then customer links, then shipping days. The first one that finds rows
            ' decides the message.
            If CType(GetScalar(SQL), Integer) > 0 Then
                Throw New Exception("Error. The carrier cannot be removed as it is related to shipment orders.")
            End If
            'If carriers is related to a client then prevent the delete
            SQL = "SELECT COUNT(*) FROM tblCustomersAndCarriers WHERE CarrierId = " & Id.ToString()
            ' For customer links, the message lists the names of every customer tied to the
            ' carrier, so the user knows which customers to change.
            If CType(GetScalar(SQL), Integer) > 0 Then
                SQL = " SELECT Name from tblCustomers WHERE customerid IN (SELECT CustomerId FROM tblCustomersAndCarriers WHERE CarrierId = " & Id.ToString() & " )"
                Dt = GetDataTable(SQL)
                For Each Dr In Dt.Rows
                    ' Each name is trimmed and ends with a line break, so three customers produce
                    ' three lines between the two parts of the message.
                    Customers = Customers & Dr("Name").ToString.Trim & vbCrLf
                Next
                Throw New Exception("Error. The carrier is associated to the following clients: " & vbCrLf & Customers & vbCrLf & "It should be removed from these clients first.")
            End If

            ' This is only reached when no customer link exists, so Customers is still empty and
            ' the message lists only customers that have shipping days with this carrier.
            SQL = "SELECT COUNT(*) FROM tblCustomersAndShippingDays WHERE CarrierId = " & Id.ToString()
            If CType(GetScalar(SQL), Integer) > 0 Then
                SQL = " SELECT Name from tblCustomers WHERE customerid IN (SELECT CustomerId FROM tblCustomersAndShippingDays WHERE CarrierId = " & Id.ToString() & " )"
                Dt = GetDataTable(SQL)
                For Each Dr In Dt.Rows
                    Customers = Customers & Dr("Name").ToString.Trim & vbCrLf
                Next
                Throw New Exception("Error. This carrier is associated to the following customers: " & vbCrLf & Customers)
            End If

            ' Codes are deleted before the carrier row, and both deletes run on the transaction's
            ' command, so they commit together with the link deletion above.
            SQL = "DELETE FROM tblCarrierCodes WHERE CarrierId = " & Id.ToString
            cmn.CommandText = SQL
            cmn.ExecuteNonQuery()

            SQL = "DELETE FROM tblCarriers WHERE CarrierId = " & Id.ToString
            cmn.CommandText = SQL
            cmn.ExecuteNonQuery()

            Tra.Commit()

            Save = True
        Catch ex As Exception
            ' Rethrows after Finally has disposed the transaction, which rolls back any deletes
            ' already run.
            Throw ex
        Finally
            cnn.Close()
            If Tra IsNot Nothing Then Tra.Dispose()
            cmn.Dispose()
            cnn.Dispose()
        End Try
        Return Save
    End Function

    ''' <summary>
    ''' Get the code of an ArmelliniBox Given the Width, Height and Length of the carrier and the PackageBox
    ''' </summary>
    ''' <param name="ServerPath"></param>
    ''' <param name="BoxCode"></param>
    ''' <returns></returns>
    Public Function GetArmelliniBoxCode(ByVal CompanyId As Int32, ByVal ServerPath As String, ByVal BoxCode As String) As String
        ' Finds a box code by matching the stored dimensions of product box BoxCode against a
        ' fixed-width list in Boxes.txt, which is read from a folder under ServerPath. It returns
        ' the five-character code of the first line whose length, width and height all match, or
        ' "" when no line matches.
        Dim DM As New DataManagerProducts(_connectionString)
        Dim Length, Width, Height As Int32
        Dim Dt As DataTable
        Dim Path As String = ServerPath & "\Carriers\Armellini\Boxes.txt"
        ' The reader is opened before the Try, so a missing file throws straight away without
        ' reaching Finally.
        Dim sr As New System.IO.StreamReader(Path)
        Dim Code As String = ""
        Dim Box As String = ""
        Try
        Dt = DM.GetBox(CompanyId, BoxCode)
        ' A BoxCode with no row makes Rows(0) throw; Finally closes the reader and the exception
        ' propagates. CInt rounds half to even, so a length of 40.5 compares as 40 and 41.5 as 42.
        Length = CInt(Dt.Rows(0)("Length"))
        Width = CInt(Dt.Rows(0)("Width"))
        Height = CInt(Dt.Rows(0)("Height"))
        Dt.Dispose()

        ' Box starts as "" so the loop is entered. At end of file ReadLine returns Nothing, which
        ' equals "" in Visual Basic, so the body is skipped and the loop ends.
        While (Not Box Is Nothing)
            Box = sr.ReadLine
            If Not Box = "" Then
                ' Mid is 1-based. Characters 1-5 hold the code, 6-11 the length, 12-17 the width
                ' and 18-23 the height. For example, the line "B01  " followed by "    40", "
                ' 30" and "    20" yields code B01 for a 40 x 30 x 20 box.
                Dim LenBox As Int32 = CInt(Mid(Box, 6, 6).Trim())
                Dim WidthBox As Int32 = CInt(Mid(Box, 12, 6).Trim())
                Dim HeightBox As Int32 = CInt(Mid(Box, 18, 6).Trim())
                If LenBox = Length And WidthBox = Width And HeightBox = Height Then
                    ' Exit While stops at the first match, so if several lines have the same
                    ' dimensions, the earlier line wins.
                    Code = Mid(Box, 1, 5).Trim()
                    Exit While
                End If
            End If
        End While

        Finally
            ' Closing happens whether the search matched, found nothing or threw.
            sr.Close() 'Close the StreamReader
        End Try
        Return Code
    End Function
    ''' <summary>
    ''' Get the customer account
    ''' </summary>
    ''' <param name="CustomerId"></param>
    ''' <returns></returns>
    Public Function GetCustomerAccount(ByVal CustomerId As Int32, ByVal CarrierId As Integer) As String
        ' Returns the trimmed account number stored for one customer-carrier pair. Without an
        ' ORDER BY, TOP 1 picks an arbitrary row when several exist.
        Dim SQL As Object
        Dim Dt As New DataTable

        SQL = "SELECT TOP 1 AccountNumber FROM tblCustomersAndCarriers"
        SQL = SQL + " WHERE CustomerId = " & CustomerId.ToString
        SQL = SQL + " AND CarrierId = " & CarrierId.ToString
        Dt = GetDataTable(SQL)
        Dim Account As String
        Try
            ' The Catch turns both a missing row (Rows(0) out of range) and a DBNull account
            ' (failed cast) into "", so callers cannot tell those cases apart.
            Account = CType(Dt.Rows(0)("AccountNumber"), String).Trim
        Catch
            Account = ""
        End Try
        Dt.Dispose()

        Return Account
    End Function
    ''' <summary>
    ''' Returns the carrier's trimmed Name. A missing carrier or a NULL Name gives "" through the
    ''' Catch below.
    ''' </summary>
    Public Function GetCarrierName(ByVal CarrierId As Integer) As String
        Dim SQL As Object
        Dim Dt As New DataTable

        SQL = "SELECT TOP 1 Name FROM tblCarriers"
        SQL = SQL + " WHERE CarrierId = " & CarrierId.ToString

        Dt = GetDataTable(SQL)
        Dim Name As String
        Try
            Name = CType(Dt.Rows(0)("Name"), String).Trim
        Catch
            Name = ""
        End Try
        Dt.Dispose()

        Return Name
    End Function

    ''' <summary>
    ''' Takes the customer and the carrier from the order itself and returns that pair's account
    ''' number in a single query. A NULL AccountNumber comes back as Nothing rather than "", unlike
    ''' the two-argument overload.
    ''' </summary>
    Public Function GetCustomerAccount(ByVal OrderId As Int32) As String
        Dim SQL As String

        SQL = "SELECT TOP 1 AccountNumber FROM tblCustomersAndCarriers " & _
              " WHERE CustomerId = (SELECT TOP 1 CustomerId FROm tblOrders WHERE OrderId = " & OrderId.ToString() & ") " & _
              " AND CarrierId = (SELECT TOP 1 CarrierId FROm tblOrders WHERE OrderId = " & OrderId.ToString() & ") "

        Dim result As Object = GetScalar(SQL)
        If result Is DBNull.Value Then result = Nothing
        Return result
    End Function

    ''' <summary>
    '''   Gets the Carriers added
    ''' </summary>
    ''' <returns> Return One DataTable</returns>
    Public Function GetCarriersAdded(ByVal CarrierGroupId As Int32) As DataTable
        Dim SQL As String
        ' The value -4 selects carriers that belong to any group. Any other value selects only the
        ' members of that group.
        If CarrierGroupId = -4 Then
            SQL = "SELECT * FROM tblCarriers WHERE CarrierGroupId IS NOT NULL "
        Else
            SQL = "SELECT * FROM tblCarriers WHERE CarrierGroupId = " & CarrierGroupId.ToString
        End If

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    '''   Gets the Carriers not added
    ''' </summary>
    ''' <returns> Return One DataTable</returns>
    Public Function GetCarriersNotAdded() As DataTable
        Dim SQL As String
        ' Lists carriers not in any group, leaving out rows with negative CarrierId.
        SQL = "SELECT * FROM tblCarriers WHERE CarrierGroupId IS NULL AND CarrierId >= 0"

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    '''   Insert A CarrierGroup
    ''' </summary>
    ''' <param name="CarrierGroupName"></param>
    ''' <returns>The id of the CarrierGroup Inserted</returns>
    Public Function InsertCarrierGroup(ByVal CarrierGroupName As String) As Int32
        ' Creates a group row without a transaction and returns its new id. The id comes from
        ' GetNextID before the insert, and the name has its apostrophes doubled, with Nothing
        ' stored as ''.
        Dim Id As Int32
        Dim SQL As String
        Dim cnn As New SqlClient.SqlConnection(_connectionString)
        Dim cmn As New System.Data.SqlClient.SqlCommand
        Id = GetNextID("tblCarrierGroups", "CarrierGroupId")

        SQL = "INSERT INTO tblCarrierGroups (CarrierGroupId, Name) VALUES "
        ' The name is the only text in the statement and is quoted; the id is numeric text.
        SQL = SQL & "(" & Id.ToString & ",'" & If(CarrierGroupName, "").Replace("'", "''") & "')"

        cnn.Open()
        cmn.Connection = cnn
        cmn.CommandType = CommandType.Text
        cmn.CommandText = SQL

        Try
            cmn.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
            cmn.Dispose()
        End Try

        Return Id
    End Function

    ''' <summary>
    ''' Insert carriers in a Group
    ''' </summary>
    ''' <param name="CarrierGroupId"></param>
    ''' <param name="CarrierIds"></param>
    Public Sub InsertCarriersInGroups(ByVal CarrierGroupId As Int32, ByVal CarrierIds() As Int32)
        ' Assigns every listed carrier to CarrierGroupId in one transaction, moving each one out
        ' of any group it belonged to. The first failure rolls back all updates and rethrows.
        Dim SQL As String
        Dim cnn As New SqlClient.SqlConnection(_connectionString)
        Dim cmn As New System.Data.SqlClient.SqlCommand
        Dim Carrier As Int32
        Dim Trans As SqlClient.SqlTransaction

        Try
            cnn.Open()
            Trans = cnn.BeginTransaction

            cmn.Connection = cnn
            cmn.Transaction = Trans
            cmn.CommandType = CommandType.Text
            ' One UPDATE per id. An id that matches no carrier changes no rows and raises no
            ' error, and an empty array commits an empty transaction.
            For Each Carrier In CarrierIds
                SQL = "UPDATE tblCarriers SET "
                SQL = SQL & " CarrierGroupId = " & CarrierGroupId.ToString
                SQL = SQL & " WHERE CarrierId = " & Carrier.ToString
                cmn.CommandText = SQL
                cmn.ExecuteNonQuery()
            Next
            Trans.Commit()
        Catch ex As Exception
            If Trans IsNot Nothing Then Trans.Rollback()
            Throw ex
        Finally
            cnn.Close()
            If Trans IsNot Nothing Then Trans.Dispose()
            cmn.Dispose()
            cnn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sets CarrierGroupId to NULL for every listed carrier, whatever group each belonged to, all
    ''' or none under one transaction.
    ''' </summary>
    Public Sub DeleteCarriersInGroups(ByVal CarrierIds() As Int32)
        Dim SQL As String
        Dim cnn As New SqlClient.SqlConnection(_connectionString)
        Dim cmn As New System.Data.SqlClient.SqlCommand
        Dim Carrier As Int32
        Dim Trans As SqlClient.SqlTransaction

        Try
            cnn.Open()
            Trans = cnn.BeginTransaction

            cmn.Connection = cnn
            cmn.Transaction = Trans
            cmn.CommandType = CommandType.Text
            For Each Carrier In CarrierIds
                SQL = "UPDATE tblCarriers SET "
                SQL = SQL & " CarrierGroupId = NULL"
                SQL = SQL & " WHERE CarrierId = " & Carrier.ToString
                cmn.CommandText = SQL
                cmn.ExecuteNonQuery()
            Next
            Trans.Commit()
        Catch ex As Exception
            If Trans IsNot Nothing Then Trans.Rollback()
            Throw ex
        Finally
            cnn.Close()
            If Trans IsNot Nothing Then Trans.Dispose()
            cmn.Dispose()
            cnn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Delete a carrier group
    ''' </summary>
    ''' <param name="Id"></param>
    Public Sub DeleteCarrierGroup(ByVal Id As Int32)
        ' Deletes an empty carrier group. The member count and the delete run on the same command
        ' inside one transaction, so a group that still has carriers makes the method throw and
        ' nothing is deleted.
        Dim SQL As String
        Dim cnn As New SqlClient.SqlConnection(_connectionString)
        Dim Tra As SqlClient.SqlTransaction
        Dim cmn As New System.Data.SqlClient.SqlCommand
        Dim Item As Int32
        Try
            cnn.Open()
            Tra = cnn.BeginTransaction
            cmn.Connection = cnn
            cmn.Transaction = Tra
            cmn.CommandType = CommandType.Text

            ' ExecuteScalar returns COUNT(*), which is never NULL, so the cast always yields a
            ' number.
            SQL = "SELECT COUNT(*) FROM tblCarriers WHERE CarrierGroupId = " & Id.ToString
            cmn.CommandText = SQL
            Item = CType(cmn.ExecuteScalar(), Integer)
            If Item = 0 Then
                SQL = "DELETE FROM tblCarrierGroups WHERE CarrierGroupId = " & Id.ToString
                cmn.CommandText = SQL
                cmn.ExecuteNonQuery()
            Else
                ' The rollback and rethrow below pass this message to the caller.
                Throw New Exception("CarrierGroup have a carrier associated")
            End If
            Tra.Commit()
        Catch ex As Exception
            If Tra IsNot Nothing Then Tra.Rollback()
            Throw ex
        Finally
            cnn.Close()
            If Tra IsNot Nothing Then Tra.Dispose()
            cmn.Dispose()
            cnn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Gets the carrier groups and the carriers associated to each carrier group
    ''' </summary>
    ''' <param name="SortBy"></param>
    ''' <param name="SortMode"></param>
    ''' <returns>Return One DataTable</returns>
    Public Function GetGroupsAndCarriers(ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' Lists every group with its carriers, one row per carrier, plus one row for each group
        ' that has none.
        Dim SQL As String
        SQL = " SELECT tblCarriers.*,tblCarriers.Name AS CarrierName, tblCarrierGroups.Name AS CarrierGroup, tblCarrierGroups.CarrierGroupId  AS GroupId"
        ' The RIGHT JOIN keeps groups without carriers. Their carrier columns are NULL, which is
        ' why the group id is also returned as GroupId instead of relying on
        ' tblCarriers.CarrierGroupId.
        SQL = SQL & " FROM tblCarriers RIGHT JOIN"
        SQL = SQL & " tblCarrierGroups ON tblCarriers.CarrierGroupId = tblCarrierGroups.CarrierGroupId"
        ' Rows are grouped by group name and id before the chosen carrier column. For example,
        ' SortBy "ShortName" with SortMode "desc" ends with tblCarriers.[ShortName] DESC.
        SQL = SQL & " ORDER BY tblCarrierGroups.Name, tblCarrierGroups.CarrierGroupId, tblCarriers." & FormatSortColumn(SortBy) & " " & FormatSortMode(SortMode)
        Return GetDataTable(SQL)
    End Function

    Public Function GetCarrierGroup(ByVal Id As Int32) As DataTable
        Dim SQL As String
        SQL = "SELECT * FROM tblCarrierGroups WHERE CarrierGroupId = " & Id.ToString
        Return GetDataTable(SQL)
    End Function
    Public Function GetCarrierGroups() As DataTable
        Dim SQL As String
        SQL = "SELECT * FROM tblCarrierGroups "
        Return GetDataTable(SQL)
    End Function
    ''' <summary>
    '''   Gets the carriers extended
    ''' </summary>
    ''' <param name="Id"></param>
    ''' <returns> Return One DataTable</returns>
    Public Function GetCarrier(ByVal Id As Int32) As DataTable

        Dim SQL As String

        ' Reads from qryCarriers rather than tblCarriers, so the columns returned are those of
        ' qryCarriers.
        SQL = "SELECT * FROM qryCarriers WHERE CarrierId = " & Id.ToString
        Return GetDataTable(SQL)
    End Function

    Public Function GetCustomersAndCarriers() As DataTable
        Dim SQL As String
        SQL = "SELECT * FROM tblCustomersAndCarriers"
        Return GetDataTable(SQL)
    End Function


    ''' <summary>
    '''   Gets the Carriers ('ShortName, Name')
    ''' </summary>
    ''' <returns> Return One DataTable</returns>
    Public Function GetCarriers(Optional ByVal orderBy As String = "ShortName") As DataTable
        ' A call with no arguments resolves to this overload and sorts by [ShortName]. orderBy may
        ' list several columns with directions, such as "Name DESC, ShortName". Unlike the Int32
        ' overload, it does not filter by company.
        Dim SQL As String
        SQL = "SELECT CarrierId, ShortName, Name FROM tblCarriers "
        SQL = SQL & " ORDER BY " & FormatOrderBy(orderBy)
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    '''   Get All carriers except Any
    ''' </summary>
    ''' <param name="SortBy"></param>
    ''' <param name="SortMode"></param>
    ''' <returns>A datatable</returns>
    Public Function GetOnlyCarriers(ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim SQL As String
        SQL = "SELECT CarrierId, ShortName, Name FROM tblCarriers "
        ' Rows with negative CarrierId are left out here as well, unlike the parameterless
        ' GetCarriers.
        SQL = SQL & " WHERE CarrierId >= 0 "
        SQL = SQL & " ORDER BY " & FormatOrderBy(SortBy) & " " & FormatSortMode(SortMode)
        Return GetDataTable(SQL)
    End Function
    ''' <summary>
    '''   Gets only the carrier groups not in a customer group
    ''' </summary>
    ''' <returns> Return One DataTable</returns>
    Public Function GetCarrierGroupsNotInCustomerGroup(ByVal CustomerGroupId As Int32) As DataTable
        Dim SQL As String
        ' If the subquery returns any NULL CarrierGroupId, NOT IN matches nothing and the result
        ' is empty.
        SQL = " SELECT * FROM tblCarrierGroups WHERE CarrierGroupId NOT IN "
        SQL = SQL & "(SELECT CarrierGroupId FROM tblCustomerGroupsAndCarrierGroups WHERE CustomerGroupId = " & _
            CustomerGroupId.ToString & ")"

        Return GetDataTable(SQL)
    End Function
    ''' <summary>
    ''' Get the carrier groups extended associated with a customer group
    ''' </summary>
    ''' <param name="CustomerGroupId"></param>
    ''' <returns></returns>
    Public Function GetCarriesGroups(ByVal CustomerGroupId As Int32) As DataTable
        Dim SQL As String

        ' Rows come back in ascending PreferenceOrder, so the first row holds the lowest
        ' preference number.
        SQL = "SELECT * FROM qryCustomerGroupsAndCarrierGroups WHERE CustomerGroupId = " & CustomerGroupId.ToString
        SQL = SQL & " ORDER BY PreferenceOrder ASC"

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Creates a group tied to CarrierId together with its weekly pickup times, in one transaction.
    ''' If the insert or SaveSchedule fails, both are rolled back and the exception is rethrown. The
    ''' id is returned only after the commit.
    ''' </summary>
    Public Function InsertCarrierGroup(ByVal CarrierGroupName As String, ByVal CarrierId As Int32, ByVal Times() As String, ByVal Days() As String) As Int32
        Dim Id As Int32
        Dim SQL As String
        Dim cnn As New SqlClient.SqlConnection(_connectionString)
        Dim cmn As New System.Data.SqlClient.SqlCommand
        Dim Tra As SqlClient.SqlTransaction
        Try
            ' The id is obtained inside the Try but before the connection opens, so a GetNextID
            ' failure reaches the Catch with Tra still Nothing.
            Id = GetNextID("tblCarrierGroups", "CarrierGroupId")

            SQL = "INSERT INTO tblCarrierGroups (CarrierGroupId, Name,CarrierId) VALUES "
            SQL = SQL & "(" & Id.ToString & ",'" & If(CarrierGroupName, "").Replace("'", "''") & "'," & CarrierId.ToString & ")"

            cnn.Open()
            Tra = cnn.BeginTransaction
            ' The new command replaces cmn and is bound to both the connection and the
            ' transaction, so the group insert is part of Tra.
            cmn = New SqlCommand(SQL, cnn, Tra)
            cmn.ExecuteNonQuery()
            ' SaveSchedule receives the open transaction, so its pickup rows commit or roll back
            ' with the group row.
            SaveSchedule(Id, Times, Days, Tra)
            Tra.Commit()
        Catch ex As Exception
            If Tra IsNot Nothing Then Tra.Rollback()
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
            cmn.Dispose()
            If Tra IsNot Nothing Then Tra.Dispose()
        End Try

        Return Id
    End Function
    ''' <summary>
    ''' Inserts one pickup row per time and weekday on the caller's transaction, without committing.
    ''' Times and Days are parallel arrays: Days(i) lists comma-separated weekday numbers for
    ''' Times(i). For example, Times {"08:00", "14:30"} with Days {"1,3,5", "2"} inserts four rows.
    ''' </summary>
    Public Sub SaveSchedule(ByVal CarrierGroupId As Int32, ByVal Times() As String, ByVal Days() As String, ByVal Transaction As SqlTransaction)
        Dim SQL As String
        Dim cmn As New System.Data.SqlClient.SqlCommand
        Dim day As String
        Dim time As String
        Dim days2() As String
        Dim iTime As Int32
        Try
            For Each time In Times
                ' iTime starts at 0 and moves with Times, so a Days array shorter than Times
                ' raises IndexOutOfRangeException, which is rethrown.
                days2 = Days(iTime).Split(","c)

                For Each day In days2
                    SQL = "INSERT INTO tblCarrierGroupPickups (CarrierGroupId, Time, DayOfWeek)"
                    ' The time is parsed onto the fixed date 01/01/1900, which reads the same
                    ' whether day or month comes first, and is then formatted in the current
                    ' culture. Each day must parse as an Int32; " 3" passes, while an empty entry
                    ' such as the one in "1,,3" throws.
                    SQL = SQL & " VALUES (" & CarrierGroupId.ToString & ",'" & CDate("01/01/1900 " & time).ToString & "'," & Int32.Parse(day).ToString() & ")"
                    ' Each insert gets a new command bound to the transaction's own connection, so
                    ' the caller's command is not needed.
                    cmn = New SqlCommand(SQL, Transaction.Connection, Transaction)
                    cmn.ExecuteNonQuery()

                Next
                iTime = iTime + 1
            Next
        Catch ex As Exception
            Throw ex
        Finally
            cmn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Updates a group's name and carrier, then brings its pickups in line with the given times and
    ''' days, all in one transaction that rolls back and rethrows on any failure. Pickup times left
    ''' out of Times are removed at the end.
    ''' </summary>
    Public Sub UpdateCarrierGroup(ByVal CarrierGroupId As Int32, ByVal CarrierId As Integer, ByVal Name As String, ByVal Times() As String, ByVal Days() As String)
        Dim SQL As String
        Dim cnn As New SqlClient.SqlConnection(_connectionString)
        Dim cmn As New System.Data.SqlClient.SqlCommand
        ' FormatToSQL makes an empty name NULL and turns apostrophes into backticks, so Name is
        ' already a literal when it is concatenated below.
        FormatToSQL(Name)
        Dim Tra As SqlClient.SqlTransaction


        Dim day As String
        Dim time As String
        Dim dayList() As String

        Try
            cnn.Open()
            Tra = cnn.BeginTransaction
            cmn.Connection = cnn
            cmn.Transaction = Tra
            cmn.CommandType = CommandType.Text

            SQL = "UPDATE tblCarrierGroups SET "
            SQL = SQL & " Name = " & Name.ToString
            SQL = SQL & ", CarrierId = " & CarrierId.ToString
            SQL = SQL & " WHERE CarrierGroupId = " & CarrierGroupId.ToString
            cmn.CommandText = SQL
            cmn.ExecuteNonQuery()

            Dim Times2 As String = ""
            Dim time2 As String = ""
            Dim iTime As Int32
            For Each time In Times
                time2 = CDate("01/01/1900 " & time).ToString
                FormatToSQL(time2)
                ' Times2 collects each formatted time as a quoted literal followed by a comma; the
                ' final DELETE uses it as a NOT IN list.
                Times2 = Times2 + time2 & ","
                'Delete all days of carrier group
                SQL = "DELETE FROM tblCarrierGroupPickups WHERE  Time = '" & CDate("01/01/1900 " & time).ToString & "'"
                ' Rows for this time are deleted before the days are inserted again, so the days
                ' sent replace the previous days for that time instead of being added to them.
                SQL = SQL & " AND CarrierGroupId = " & CarrierGroupId.ToString
                cmn.CommandText = SQL
                cmn.ExecuteNonQuery()

                ' Days(iTime) is the comma-separated weekday list for the current time, as in
                ' SaveSchedule.
                dayList = Days(iTime).Split(","c)

                For Each day In dayList
                    SQL = "INSERT INTO tblCarrierGroupPickups (CarrierGroupId, Time, DayOfWeek)"
                    SQL = SQL & " VALUES (" & CarrierGroupId.ToString & ",'" & CDate("01/01/1900 " & time).ToString & "'," & Int32.Parse(day).ToString() & ")"
                    cmn.CommandText = SQL
                    cmn.ExecuteNonQuery()

                Next
                iTime = iTime + 1
            Next
            'Delete all times pickup not sent
            If Times2.Length > 0 Then
                ' Drops the trailing comma. For two times the list becomes 'first','second', and
                ' pickups at any other time for the group are deleted.
                Times2 = Times2.Substring(0, Times2.Length - 1)
                SQL = "DELETE FROM tblCarrierGroupPickups WHERE Time NOT IN (" & Times2 & ") AND"
            Else
                ' With an empty Times array, every pickup of the group is deleted.
                SQL = "DELETE FROM tblCarrierGroupPickups WHERE "
            End If

            ' Both branches end with the CarrierGroupId condition, so the delete never touches
            ' other groups.
            SQL = SQL & " CarrierGroupId = " & CarrierGroupId.ToString
            cmn.CommandText = SQL
            cmn.ExecuteNonQuery()

            Tra.Commit()
        Catch ex As Exception
            If Tra IsNot Nothing Then Tra.Rollback()

            Throw ex
        Finally
            cnn.Close()
            If Tra IsNot Nothing Then Tra.Dispose()
            cmn.Dispose()
            cnn.Dispose()
        End Try

    End Sub

    Public Function GetCarriesGroupPickups(ByVal CarrierGroupId As Int32) As DataTable
        Dim SQL As String

        ' Sorted by Time, which the insert methods store on the date 01/01/1900, so the order
        ' follows the time of day.
        SQL = " SELECT * FROM tblCarrierGroupPickups WHERE CarrierGroupId = " & CarrierGroupId.ToString
        SQL = SQL & " ORDER BY Time ASC"

        Return GetDataTable(SQL)

    End Function
    ''' <summary>
    ''' Get the ZipCodes and Services associated to a carrier and zipcode
    ''' </summary>
    ''' <param name="CarrierGroupId"></param>
    ''' <param name="ZipCode"></param>
    ''' <returns>a datatable</returns>
    Public Function GetCarrierGroupZipCodeServices(ByVal CarrierGroupId As Integer, ByVal ZipCode As String, ByVal WeekDay As Integer) As DataTable
        ' Returns the service rows for one group, ZIP code and weekday, ordered by ServiceType.
        Dim Sql As String
        Sql = "SELECT * FROM tblCarrierGroupsAndZipCodeServices WHERE CarrierGroupId = " & CarrierGroupId.ToString & " "
        ' RTRIM is applied to the stored ZipCode only. The argument is used as given, with Nothing
        ' treated as "" and apostrophes doubled.
        Sql = Sql & " AND RTRIM(ZipCode) = '" & If(ZipCode, "").Replace("'", "''") & "' "
        Sql = Sql & " AND WeekDay = " & WeekDay.ToString & " "
        Sql = Sql & " ORDER BY ServiceType"

        Return GetDataTable(Sql)
    End Function


    ''' <summary>
    ''' Maps a carrier row onto a DataManagerCompanies.Address and returns Nothing when the carrier
    ''' does not exist. Mobile and TollFree are always "", and a NULL column becomes "" rather than
    ''' Nothing.
    ''' </summary>
    Public Function GetCarrierAddress(ByVal CarrierId As Integer) As DataManagerCompanies.Address
        Dim sql As String
        Dim DT As New DataTable
        Dim DR, Address As DataRow
        Dim AD As New DataManagerCompanies.Address

        sql = "SELECT * FROM tblCarriers WHERE CarrierId = " & CarrierId.ToString
        DT = GetDataTable(sql)

        ' Returning early here prevents Rows(0) from throwing for an unknown id.
        If DT.Rows.Count = 0 Then
            Return Nothing
        End If
        DR = DT.Rows(0)

        Address = DR
        With AD
            .Name = CType(Address("Name"), String).Trim
            .Mobile = ""
            .TollFree = ""
            If Not Address("Address") Is DBNull.Value Then
                .Street = CType(Address("Address"), String).Trim
            Else
                .Street = ""
            End If
            If Not Address("City") Is DBNull.Value Then
                .City = CType(Address("City"), String).Trim
            Else
                .City = ""
            End If
            If Not Address("State") Is DBNull.Value Then
                .State = CType(Address("State"), String).Trim
            Else
                .State = ""
            End If
            If Not Address("ZipCode") Is DBNull.Value Then
                .ZipCode = CType(Address("ZipCode"), String).Trim
            Else
                .ZipCode = ""
            End If
            If Not Address("Phone") Is DBNull.Value Then
                .Phone = CType(Address("Phone"), String).Trim
            Else
                .Phone = ""
            End If
            If Not Address("Fax") Is DBNull.Value Then
                .Fax = CType(Address("Fax"), String).Trim
            Else
                .Fax = ""
            End If

            'Complete the State Code
            Dim StateCode As String = GetScalar("SELECT Code FROM tblStates WHERE Name LIKE '" & .State.Replace("'", "''") & "'")
            ' StateCode comes from matching the state name with LIKE. When the lookup yields
            ' Nothing, StateCode is set to "".
            If Not StateCode Is Nothing Then
                .StateCode = StateCode.ToString()
            Else
                .StateCode = ""
            End If
        End With

        Return AD
    End Function

    ''' <summary>
    ''' Id is ByRef but is not changed. The rows returned are the same link rows that InsertCarrier
    ''' and UpdateCarrier write.
    ''' </summary>
    Public Function GetCarriersAndTransportService(ByRef Id As Int32) As DataTable
        Dim SQL As String
        SQL = "SELECT * FROM tblCarriersAndTransportServices WHERE CarrierId = " & Id.ToString
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns the carriers linked to one transport service through
    ''' tblCarriersAndTransportServices.
    ''' </summary>
    Public Function GetCarriersByTransportService(ByVal TransportServiceId As Int32) As DataTable
        Dim SQL As String
        SQL = "SELECT CarrierId, ShortName, Name FROM tblCarriers WHERE CarrierId IN (SELECT CarrierId FROM tblCarriersAndTransportServices WHERE TransportServiceId = " & TransportServiceId.ToString & ")"
        Return GetDataTable(SQL)
    End Function

    Public Function GetTransportServices() As DataTable
        Dim SQL As String
        SQL = "SELECT * FROM tblTransportServices "
        SQL = SQL & " ORDER BY TransportserviceId"
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns only the rows of tblIntegratorTypes whose CategoryCode is CarriersIntegration.
    ''' </summary>
    Public Function GetntegrationStrategy() As DataTable
        Dim SQL As String
        SQL = "SELECT * FROM tblIntegratorTypes WHERE CategoryCode = 'CarriersIntegration'"
        Return GetDataTable(SQL)
    End Function

    Public Function GetCarrierGroupShippinLabelTypeId(ByVal OrderId As Integer) As Integer


        ' Follows order, then carrier, then group, and returns that group's AccountNumber as an
        ' integer.
        Dim SQL As String = " SELECT TOP 1 AccountNumber FROM tblCarrierGroups  WHERE CarrierGroupId = " & _
            "      (SELECT CarrierGroupId FROM tblCarriers WHERE CarrierId = " & _
            "               (SELECT TOP 1 CarrierId FROM tblOrders WHERE OrderId = " & OrderId.ToString & ") " & _
            "        )"

        Dim _result As Object = GetScalar(SQL)

        ' Return Nothing from an Integer function gives 0, so a missing order, carrier or group,
        ' or a NULL AccountNumber, all return 0.
        If _result Is DBNull.Value OrElse _result Is Nothing Then Return Nothing

        ' The value is converted to text and parsed, so a non-numeric AccountNumber raises
        ' FormatException to the caller.
        Return Int32.Parse(_result)
    End Function

    ''' <summary>
    ''' Finds a carrier by exact ShortName after trimming the argument. It returns the first row, or
    ''' Nothing when no row matches or the query fails, because the Catch takes every exception.
    ''' </summary>
    Public Function GetCarrierByShortName(ByVal ShortName As String) As DataRow
        Dim SQL As String


        SQL = "SELECT *  FROM tblCarriers  WHERE ShortName = '" & ShortName.Trim.Replace("'", "''") & "'"
        Dim Dr As DataRow
        Try
            Dr = GetDataTable(SQL).Rows(0)

        Catch ex As Exception
            Dr = Nothing
        End Try

        Return Dr

    End Function
#Region "Carrier Codes"
    ''' <summary>
    ''' Returns one row per code type for the carrier. Types that already have a code come first,
    ''' ordered by code type name, followed by the remaining types with a NULL Code and
    ''' CarrierCodeId.
    ''' </summary>
    Public Function GetCarrierColorCodes(ByVal CarrierId As Int32) As DataTable
        Dim SQL As String
        SQL = " SELECT tblStandards.StandardId, tblStandards.Code AS StandardCode, tblStandards.Name AS StandardName, tblCodeTypes.CodeTypeId,"
        SQL = SQL & " tblCodeTypes.Code AS CodeTypeCode, tblCodeTypes.Name AS CodeTypeName, tblCarrierCodes.CarrierCodeId, "
        SQL = SQL & " tblCarrierCodes.CarrierId, tblCarrierCodes.Code "
        SQL = SQL & " FROM tblStandards INNER JOIN "
        SQL = SQL & " tblCodeTypes ON tblStandards.StandardId = tblCodeTypes.StandardId LEFT OUTER JOIN "
        SQL = SQL & " tblCarrierCodes ON tblCodeTypes.CodeTypeId = tblCarrierCodes.CodeTypeId "
        ' Because of this WHERE on tblCarrierCodes, the first query keeps only code types that
        ' have a code for this carrier.
        SQL = SQL & " WHERE tblCarrierCodes.CarrierId = " & CarrierId.ToString
        SQL = SQL & " ORDER BY tblCodeTypes.Name ASC"

        Dim dtExisting As DataTable = GetDataTable(SQL)

        'Get All codes
        SQL = " SELECT tblStandards.StandardId, tblStandards.Code AS StandardCode, tblStandards.Name AS StandardName, tblCodeTypes.CodeTypeId, "
        ' The second query lists every code type with the same columns and the carrier id filled
        ' in, so its rows can be imported into the first table.
        SQL = SQL & " tblCodeTypes.Code AS CodeTypeCode, tblCodeTypes.Name AS CodeTypeName, NULL AS CarrierCodeId, " & CarrierId.ToString & " AS CarrierId, CAST(NULL "
        SQL = SQL & " AS Varchar) AS Code "
        SQL = SQL & " FROM tblStandards INNER JOIN "
        SQL = SQL & " tblCodeTypes ON tblStandards.StandardId = tblCodeTypes.StandardId "

        Dim dtAllCodes As DataTable = GetDataTable(SQL)

        ' For example, with code types 1, 2 and 3 and a code stored only for type 2, the result
        ' holds type 2 with its code, then types 1 and 3 with NULL codes.
        For Each drAllCodes As DataRow In dtAllCodes.Rows
            If dtExisting.Select("CodeTypeId = " & drAllCodes("CodeTypeId").ToString).Length = 0 Then
                ' ImportRow copies the row's values into dtExisting, matching columns by name.
                dtExisting.ImportRow(drAllCodes)
            End If
        Next

        Return dtExisting

    End Function

    ''' <summary>
    ''' Lists every code type with empty Code, CarrierCodeId and CarrierId. It has the CodeTypeId
    ''' and Code columns that SaveCarrierCodes reads, so a carrier that does not exist yet can start
    ''' from this table.
    ''' </summary>
    Public Function GetStandardColorCodes() As DataTable
        Dim SQL As String
        SQL = " SELECT tblStandards.StandardId, tblStandards.Code AS StandardCode, tblStandards.Name AS StandardName, tblCodeTypes.CodeTypeId, "
        SQL = SQL & " tblCodeTypes.Code AS CodeTypeCode, tblCodeTypes.Name AS CodeTypeName, NULL AS CarrierCodeId, Null AS CarrierId, CAST(NULL "
        SQL = SQL & " AS Varchar) AS Code "
        SQL = SQL & " FROM tblStandards INNER JOIN "
        SQL = SQL & " tblCodeTypes ON tblStandards.StandardId = tblCodeTypes.StandardId "

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Save the carrier codes
    ''' </summary>
    ''' <param name="CarrierId"></param>
    ''' <returns></returns>
    Public Function SaveCarrierCodes(ByVal CarrierId As Int32, ByVal dtCarrierCodes As DataTable, ByRef Command As SqlCommand) As Object
        ' Replaces every code of the carrier: it deletes them all, then inserts one row per
        ' entry whose Code is not DBNull. It runs on the caller's command, so it is inside the
        ' caller's transaction and never commits. Exceptions are rethrown so the caller can
        ' roll back, and the function always returns Nothing.
        Dim SQL As String

        ' The delete and inserts reuse the caller's command and therefore its connection and
        ' transaction.
        Try
            SQL = "DELETE FROM tblCarrierCodes WHERE CarrierId = " & CarrierId.ToString
            Command.CommandText = SQL
            Command.ExecuteNonQuery()

            ' A Nothing dtCarrierCodes fails here after the delete has already run. The
            ' exception is rethrown, so the caller's transaction undoes the delete.
            For Each dr As DataRow In dtCarrierCodes.Rows
                ' Rows whose Code is DBNull are skipped, so a code type left blank is removed and
                ' not inserted again. An empty string is not DBNull and is stored.
                If Not dr("Code") Is DBNull.Value Then
                    ' CodeTypeId must convert to an Int32; a DBNull value throws
                    ' InvalidCastException.
                    SQL = "INSERT INTO tblCarrierCodes (CarrierId,CodeTypeId, Code) VALUES (" & CarrierId.ToString & "," & Convert.ToInt32(dr("CodeTypeId")).ToString() & "," & FormatSQLString(dr("Code")) & ")"
                    Command.CommandText = SQL
                    Command.ExecuteNonQuery()
                End If
            Next
        Catch ex As Exception
            ' Throw without an operand keeps the original stack trace for the caller.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Looks up the carrier box code whose stored length, width and height equal those of product
    ''' box BoxCode, and returns the trimmed Code or "" when none matches.
    ''' </summary>
    Public Function GetCarrierBoxCode(ByVal CompanyId As Int32, ByVal BoxCode As String) As String
        Dim SQL As String
        Dim Length, Width, Height As Double
        Dim Dt As DataTable
        Dim DM As New DataManagerProducts(_connectionString)

        Try


            ' A BoxCode with no row makes Rows(0) throw, and the exception is rethrown to the
            ' caller.
            Dt = DM.GetBox(CompanyId, BoxCode)
            Length = CDbl(Dt.Rows(0)("Length"))
            Width = CDbl(Dt.Rows(0)("Width"))
            Height = CDbl(Dt.Rows(0)("Height"))

            'Search for the code in the CarrierBoxCodes table by Width, Height and Length
            SQL = "SELECT * FROM tblCarrierBoxCodes " & _
                  " WHERE Length = " & Length.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND " & _
                  "Width = " & Width.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND" & vbTab & _
                   "Height= " & Height.ToString(System.Globalization.CultureInfo.InvariantCulture)


            ' The dimensions were written into the SQL with the invariant culture, so the
            ' decimal separator is always a point.
            Dt = GetDataTable(SQL)
            ' Equality on Double values needs an exact match: a box of 40.5 x 30 x 20 matches only
            ' a row stored as 40.5, 30 and 20. When several rows match, the first one returned is
            ' used.
            If Not Dt Is Nothing AndAlso Dt.Rows.Count > 0 Then
                Return Dt.Rows(0)("Code").ToString.Trim
            End If

            ' Reached when no carrier box has all three dimensions equal, so an empty string means
            ' not found.
            Return ""
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function
#End Region

End Class

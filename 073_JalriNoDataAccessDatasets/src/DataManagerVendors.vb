Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess
Imports System.Web.Script.Serialization
''' <summary>
''' Reads and writes vendor records in tblVendors and their linked tables (codes, recipe
''' identifiers, certifications, boxes, business units, users and vendor types), building SQL text
''' and running it through the inherited GetDataTable, GetScalar and GetNextID helpers. The full
''' InsertVendor and UpdateVendor overloads drive one shared SqlCommand through a fixed sequence:
''' main row, CityId, user links, business unit and global user sync, then the Save* helpers. They
''' commit only when they opened the transaction themselves. The Save* helpers take that command and
''' run inside whatever transaction it carries. Text values pass through FormatToSQL, sort input
''' through OrderByClause and id lists through ToIdList before reaching SQL.
''' </summary>
Public Class DataManagerVendors
    Inherits DataManagerCommon
    ''' <summary>
    ''' Specifies the vendors type
    ''' </summary>
    Enum VendorTypes
        ''' <summary>
        ''' These numbers are written straight into VendorTypeId filters by GetVendors and
        ''' WriteXMLVendors, and GetMaterialVendors hard-codes the first two, 0 and 1, in its IN
        ''' list, so renumbering a member changes which rows those queries return.
        ''' </summary>
        flowers = 0
        hardgoods = 1
        others = 2
    End Enum
    ''' <summary>
    ''' All (-1) is never sent to SQL: the GetProductsAndServicesProviders overloads drop the
    ''' VendorTypeId filter when they receive it, and every other member is sent as its number.
    ''' Carrier's 100 is the same value that GetVendorAndCarriersOnlyAirwayAndOther excludes in the
    ''' second half of its union.
    ''' </summary>
    Enum ProductsAndServicesProviderType
        All = -1
        Flowers = 0
        Hardgoods = 1
        Insurances = 2
        JobAgency = 3
        Others = 4
        CargoAgency = 5
        Carrier = 100
    End Enum

    ''' <summary>
    ''' Both connection strings go to the base class. ConnString serves every local query, while the
    ''' global one is read only where DBManagerUsers or DBManagerVendors are created, so callers
    ''' that reach the business-unit user sync or SynchornizeVendorAndUsersForAzure must supply it.
    ''' </summary>
    Sub New(ByVal ConnectionString As String, Optional ByVal GlobalConnectionString As String = "")
        MyBase.New(ConnectionString, GlobalConnectionString)
    End Sub
    ''' <summary>
    ''' Turns a raw text value into a SQL literal in place, so callers can splice it into statement
    ''' text without adding quotes. An empty string, or Nothing, which VB's = treats as equal to "",
    ''' becomes the keyword NULL. Anything else is wrapped in single quotes with each apostrophe
    ''' changed to a backtick, e.g. O'Brien becomes 'O`Brien'. Because it rewrites the ByRef
    ''' argument, calling it twice on the same variable would quote the already quoted text a second
    ''' time.
    ''' </summary>
    Private Sub FormatToSQL(ByRef strVar As String)
        If strVar = "" Then
            strVar = "NULL"
        Else
            strVar = "'" + strVar.Replace("'", "`") + "'"
        End If
    End Sub
    ''' <summary>
    ''' Builds an ORDER BY clause from a possibly dotted column name. Each dot-separated part is
    ''' trimmed, stripped of surrounding brackets, has any remaining ] doubled and is bracketed
    ''' again, so "tblVendors.Name" with "desc" yields " ORDER BY [tblVendors].[Name] DESC". Any
    ''' direction other than ASC or DESC, compared without regard to case, is dropped, which leaves
    ''' the server's default ascending order.
    ''' </summary>
    Private Shared Function OrderByClause(ByVal SortBy As String, ByVal SortMode As String) As String
        Dim parts() As String = If(SortBy, "").Split("."c)
        For i As Integer = 0 To parts.Length - 1
            parts(i) = "[" & parts(i).Trim().TrimStart("["c).TrimEnd("]"c).Replace("]", "]]") & "]"
        Next
        Dim direction As String = If(SortMode, "").Trim().ToUpperInvariant()
        If direction <> "ASC" AndAlso direction <> "DESC" Then
            direction = ""
        End If
        Return " ORDER BY " & String.Join(".", parts) & " " & direction
    End Function
    ''' <summary>
    ''' Normalises a comma-separated id list by parsing every non-blank item as an Integer and
    ''' joining the results again, e.g. " 3, 7,,12" gives "3,7,12". Nothing or "" gives "". Any item
    ''' that is not a whole number makes Integer.Parse throw FormatException, which propagates to
    ''' the calling method before its SQL runs.
    ''' </summary>
    Private Shared Function ToIdList(ByVal Ids As String) As String
        If String.IsNullOrEmpty(Ids) Then
            Return ""
        End If
        Dim values As New List(Of String)
        For Each part As String In Ids.Split(","c)
            If part.Trim() <> "" Then
                values.Add(Integer.Parse(part).ToString())
            End If
        Next
        Return String.Join(",", values)
    End Function
    ''' <summary>
    ''' Get all vendors and intermediate companies
    ''' </summary>
    ''' <param name="CompanyId">Actual company identifier</param>
    ''' <returns>Vendor with all intermediate vendors</returns>
    Public Function GetMaterialVendors(ByVal CompanyId As Integer) As DataTable
        ' VendorTypeId 0 and 1 are the flowers and hardgoods members of VendorTypes. All
        ' tblVendors columns are returned for the company, sorted by name.
        Dim strSQL As String = "SELECT * FROM tblVendors "
        strSQL = strSQL & " WHERE CompanyId = " & CompanyId.ToString
        strSQL = strSQL & " AND VendorTypeId IN (0,1)"
        strSQL = strSQL & " ORDER BY Name ASC "
        Return (Me.GetDataTable(strSQL))
    End Function

    ''' <summary>
    ''' Inserts one vendor and all of its dependent rows as a unit and returns True, handing the new
    ''' VendorId back through the ByRef Id. When command is Nothing the method opens its own
    ''' connection and transaction, commits at the end and disposes them. When a command is passed,
    ''' every statement runs on it and the caller owns commit, rollback and disposal. Any failure
    ''' rolls back an owned transaction and is rethrown, so the caller sees the exception rather
    ''' than a False result.
    ''' </summary>
    Public Function InsertVendor(ByRef Id As Integer, _
                                 ByVal CompanyId As Integer, _
                                 ByVal Code As String, _
                                 ByVal Name As String, _
                                 ByVal UserId As Integer, _
                                 ByVal Address As String, _
                                 ByVal City As String, _
                                 ByVal StateId As String, _
                                 ByVal ZipCode As String, _
                                 ByVal Phone As String, _
                                 ByVal Fax As String, _
                                 ByVal CreatedBy As String, _
                                 ByVal DateCreated As String, _
                                 ByVal TermsId As Integer, _
                                 ByVal CreditLimit As Single, _
                                 ByVal TaxId As String, _
                                 ByVal VendorTypeId As Integer, _
                                 ByVal Comments As String, _
                                 ByVal ContactName1 As String, _
                                 ByVal ContactJobTitle1 As String, _
                                 ByVal ContactPhone1 As String, _
                                 ByVal ContactMobile1 As String, _
                                 ByVal ContactFax1 As String, _
                                 ByVal ContactHomePhone1 As String, _
                                 ByVal ContactEmail1 As String, _
                                 ByVal ContactComments1 As String, _
                                 ByVal ContactName2 As String, _
                                 ByVal ContactJobTitle2 As String, _
                                 ByVal ContactPhone2 As String, _
                                 ByVal ContactMobile2 As String, _
                                 ByVal ContactFax2 As String, _
                                 ByVal ContactHomePhone2 As String, _
                                 ByVal ContactEmail2 As String, _
                                 ByVal ContactComments2 As String, _
                                 ByVal FarmProductsProvider As Integer, _
                                 ByVal GlobalEntity As Boolean, _
                                 ByVal IsPartner As Integer, _
                                 ByVal dtVendorCodes As DataTable, _
                                 ByVal dtBusinessUnits As DataTable, _
                                 ByVal Users() As String, _
                                 ByVal PDFBoxLabelType As String, _
                                 ByVal dtVendorRecipeIdentifiers As DataTable, _
                                 ByVal InventoryLabelMode As Integer, _
                                 ByVal BusinessUnitId As String, _
                                 ByVal PrinterModelId As Integer?, _
                                 ByVal TransitDays As Integer, _
                                 ByVal dtVendorCertifications As DataTable, _
                                 ByVal PODocumentFormatId As Integer?, _
                                 ByVal dtVendorsAndBoxes As DataTable, _
                                 ByVal Freight As Decimal, _
                                 ByVal FOBLocationType As Integer, _
                                 ByVal CarrierId As String, _
                                 ByVal FreightIsRequired As Integer, ByVal IsDirectImport As Boolean, _
                                 Optional ByVal IsAzureEnvironment As Boolean = False, _
                                 Optional command As SqlClient.SqlCommand = Nothing) As Boolean
        Dim UserIDField, GlobalIDField As String
        Dim conTrans As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.ConnString)
        Dim CommandTrans As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim tran As SqlClient.SqlTransaction
        Dim dm As New DataManagerUsers(Me.ConnString)
        Dim DMBGlobalUsers As DBManagerUsers = New DBManagerUsers(Me.GlobalConnString, "")
        Dim DMBGlobalVendor As DBManagerVendors = New DBManagerVendors(Me.GlobalConnString)
        Dim DBManagerCommon As JalriNo.Common.DataAccess.DBManagerCommon = New JalriNo.Common.DataAccess.DBManagerCommon(Me.ConnString)
        Dim DMBCompany As DataManagerCompanies = New DataManagerCompanies(Me.ConnString)
        Dim dr As DataRow
        Dim digitalKey As String
        Dim success As Boolean
        Dim NewSystemClient As New SystemClient()
        '*** global memberes
        Dim NewSystemUser As New List(Of SystemUsers)
        Dim GlobalUserId As SystemUsers
        '*****
        Dim state As String

        Dim sb As New System.Text.StringBuilder
        ' The text written to the City column comes from DMBCompany.GetCity, looked up with the
        ' City argument. That same argument is later written to CityId, so it carries the city's
        ' id rather than its name.
        If Not City Is DBNull.Value Then
            state = DMBCompany.GetCity(City)
        Else
            state = ""
        End If

        ' -1 means no user and becomes SQL NULL. Any other id is written as a bare number.
        If UserId = -1 Then
            UserIDField = "NULL"
        Else
            UserIDField = UserId.ToString
        End If
        ' StateId is quoted by hand rather than through FormatToSQL because "-1", not an empty
        ' string, marks a missing state. Apostrophes become backticks, matching what FormatToSQL
        ' does.
        If StateId = "-1" Then
            StateId = "NULL"
        Else
            StateId = "'" + StateId.Replace("'", "`") + "'"
        End If
        ' Global vendors get a fresh uniqueidentifier from SQL Server's NEWID() at insert time.
        ' Other vendors store NULL.
        If GlobalEntity Then
            GlobalIDField = "NEWID()"
        Else
            GlobalIDField = "NULL"
        End If

        ' The id is fetched through the base helper without the command, before this method opens
        ' any connection or transaction. It is assigned to the ByRef Id immediately, so the
        ' caller's variable holds it even if a later step throws.
        Id = Me.GetNextID("tblVendors", "VendorId")
        'Comillas
        Me.FormatToSQL(Code)
        ' These calls, together with the one for Code above, rewrite each variable in place into a
        ' quoted literal or NULL, so from here on they must be spliced into SQL without extra
        ' quotes. CreatedBy in particular is reused unquoted in the tblVendorsUsers INSERT further
        ' down.
        Me.FormatToSQL(Name)
        Me.FormatToSQL(CreatedBy)
        Me.FormatToSQL(DateCreated)
        Me.FormatToSQL(TaxId)
        Me.FormatToSQL(Address)
        Me.FormatToSQL(state)
        Me.FormatToSQL(ZipCode)
        Me.FormatToSQL(Phone)
        Me.FormatToSQL(Fax)
        Me.FormatToSQL(Comments)
        ' PDFBoxLabelType is formatted as well, so its later .ToString in the VALUES list is
        ' already a literal or NULL.
        Me.FormatToSQL(PDFBoxLabelType)

        Me.FormatToSQL(ContactName1)
        Me.FormatToSQL(ContactJobTitle1)
        Me.FormatToSQL(ContactPhone1)
        Me.FormatToSQL(ContactMobile1)
        Me.FormatToSQL(ContactFax1)
        Me.FormatToSQL(ContactHomePhone1)
        Me.FormatToSQL(ContactEmail1)
        Me.FormatToSQL(ContactComments1)

        Me.FormatToSQL(ContactName2)
        Me.FormatToSQL(ContactJobTitle2)
        Me.FormatToSQL(ContactPhone2)
        Me.FormatToSQL(ContactMobile2)
        Me.FormatToSQL(ContactFax2)
        Me.FormatToSQL(ContactHomePhone2)
        Me.FormatToSQL(ContactEmail2)
        Me.FormatToSQL(ContactComments2)
        ' The 47 names in this column list must match the 47 values appended below in the same
        ' order. Each AppendFormat fills only its own numbered placeholders, so adding a column
        ' means adding it here and in the VALUES part at the matching position.
        sb.Append("INSERT INTO tblVendors (CompanyId, VendorId, Code, Name, Address, City")
        sb.Append(", StateId, ZipCode, Phone, Fax, CreatedBy, DateCreated, TermsId, CreditLimit, TaxId, VendorTypeId, Comments")
        sb.Append(", ContactName1, ContactJobTitle1, ContactPhone1, ContactMobile1, ContactFax1")
        sb.Append(", ContactHomePhone1, ContactEmail1, ContactComments1")
        sb.Append(", ContactName2, ContactJobTitle2, ContactPhone2, ContactMobile2, ContactFax2")
        sb.Append(", ContactHomePhone2, ContactEmail2, ContactComments2, FarmProductsProvider, UserId, GlobalID, IsPartner, PDFBoxLabelType, InventoryLabelMode")
        sb.Append(", PrinterModelId, TransitDays, PODocumentFormatId,Freight, FOBLocationId, CarrierId, FreightIsRequired, IsDirectImport) VALUES")
        ' Only CompanyId and Id arrive here unformatted. state and StateId were already turned
        ' into literals or NULL above.
        sb.AppendFormat("({0},{1},{2},{3},{4},{5},{6},{7},{8}",
                           CompanyId.ToString,
                           Id.ToString,
                           Code,
                           Name,
                           Address,
                           state,
                           StateId,
                           ZipCode,
                           Phone)
        ' CreditLimit uses the invariant culture so the decimal separator is always a dot. Under a
        ' comma culture, 1500.5 would otherwise print as 1500,5, which SQL would read as two
        ' values, shifting every later column.
        sb.AppendFormat(",{0},{1},{2},{3},{4},{5},{6},{7}",
                        Fax,
                        CreatedBy,
                        DateCreated,
                        TermsId.ToString,
                        CreditLimit.ToString(System.Globalization.CultureInfo.InvariantCulture),
                        TaxId,
                        VendorTypeId.ToString,
                        Comments)
        sb.AppendFormat(",{0},{1},{2},{3},{4}",
                       ContactName1,
                       ContactJobTitle1,
                       ContactPhone1,
                       ContactMobile1,
                       ContactFax1)
        sb.AppendFormat(",{0},{1},{2}",
                        ContactHomePhone1,
                        ContactEmail1,
                        ContactComments1)
        sb.AppendFormat(",{0},{1},{2},{3},{4}",
                       ContactName2,
                       ContactJobTitle2,
                       ContactPhone2,
                       ContactMobile2,
                       ContactFax2)
        sb.AppendFormat(",{0},{1},{2}",
                       ContactHomePhone2,
                       ContactEmail2,
                       ContactComments2)
        ' UserIDField and GlobalIDField already hold ready SQL text (a number, NULL or NEWID()),
        ' so they are inserted without quotes.
        sb.AppendFormat(",{0},{1},{2},{3},{4}",
                      FarmProductsProvider.ToString,
                      UserIDField,
                      GlobalIDField,
                      IsPartner.ToString,
                      PDFBoxLabelType.ToString)
        sb.AppendFormat(",{0}",
                        InventoryLabelMode.ToString)
        ' A missing printer model or document format is written as NULL rather than 0.
        If PrinterModelId.HasValue Then
            sb.AppendFormat(",{0}",
                            PrinterModelId.ToString)
        Else
            sb.Append(",NULL")
        End If
        sb.AppendFormat(",{0}",
                            TransitDays.ToString)
        If PODocumentFormatId.HasValue Then
            sb.AppendFormat(",{0}",
                               PODocumentFormatId.ToString)
        Else
            sb.Append(",NULL")
        End If
        ' A freight of exactly zero is stored as NULL, so the column never receives a real 0.
        ' Likewise, a FOBLocationType of 0 or less becomes NULL.
        If Not Freight = 0 Then
            sb.AppendFormat(",{0}",
                              Freight.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Else
            sb.Append(",NULL")
        End If
        sb.AppendFormat(",{0}",
                        IIf(FOBLocationType > 0, FOBLocationType.ToString, "NULL"))
        ' CarrierId is the one value sent as a parameter. The text gets only the @CarrierId
        ' placeholder, and the matching SqlParameter is added after the command text is set.
        sb.AppendFormat(",{0}",
                        IIf(String.IsNullOrEmpty(CarrierId), "NULL", "@CarrierId"))
        sb.AppendFormat(",{0}",
                        FreightIsRequired.ToString)
        ' IsDirectImport is written as a 1 or 0 bit literal.
        sb.AppendFormat(",{0}",
                        IIf(IsDirectImport = True, "1", "0"))
        sb.Append(")")
        Try

            ' With no command supplied, this method opens conTrans, begins tran and configures
            ' CommandTrans itself. With a command, it uses that command's connection, transaction
            ' and CommandType exactly as given, so the caller must pass it open and ready for text
            ' statements.
            If command Is Nothing Then
                conTrans.Open()
                tran = conTrans.BeginTransaction
                CommandTrans.Transaction = tran
                CommandTrans.Connection = conTrans
                CommandTrans.CommandType = CommandType.Text
            Else
                CommandTrans = command
            End If
            CommandTrans.CommandText = sb.ToString()
            ' The parameter is added only when the text references @CarrierId, and it is removed
            ' right after execution because CommandTrans is reused for every later statement. A
            ' leftover parameter would otherwise be sent along with the stored procedure calls
            ' made later by SaveVendorsAndBoxes and SaveVendorBusinessUnit.
            Dim carrierParameter As SqlParameter = Nothing
            If Not String.IsNullOrEmpty(CarrierId) Then
                carrierParameter = CommandTrans.Parameters.AddWithValue("@CarrierId", CarrierId)
            End If
            CommandTrans.ExecuteNonQuery()
            If carrierParameter IsNot Nothing Then
                CommandTrans.Parameters.Remove(carrierParameter)
            End If

            'Inserts cities
            If Not City = "-1" Then
                ' Reached when City is not "-1". The id is bound as @CityId and that parameter is
                ' removed again, for the same reason as @CarrierId. The "-1" marker instead sets
                ' CityId to NULL in the Else branch.
                sb.Clear()
                sb.Append("UPDATE tblVendors SET CityId = @CityId")
                sb.AppendFormat(" WHERE VendorId = {0}", Id.ToString)
                CommandTrans.CommandText = sb.ToString()
                Dim cityParameter As SqlParameter = CommandTrans.Parameters.AddWithValue("@CityId", City)
                CommandTrans.ExecuteNonQuery()
                CommandTrans.Parameters.Remove(cityParameter)
            Else
                sb.Clear()
                sb.Append(" UPDATE tblVendors SET CityId = NULL")
                sb.AppendFormat(" WHERE VendorId = {0}", Id.ToString)
                CommandTrans.CommandText = sb.ToString()
                CommandTrans.ExecuteNonQuery()
            End If

            'inserts vendors users
            If Not IsAzureEnvironment Then
                ' Outside the Azure environment, this method manages user links and the global
                ' user sync itself. In the Azure environment both steps are skipped here, and so
                ' is the business unit step.
                If Not Users Is Nothing Then
                    ' The link set is replaced, not merged. Every existing tblVendorsUsers row for
                    ' the vendor is deleted first. Then one row is inserted per listed id, but
                    ' only for ids present in tblUsers, because the INSERT selects from that
                    ' table; unknown ids are silently left out.
                    Dim sUsers As String = ToIdList(DataManagerGeneral.ArrayToString(Users, ","))
                    'Delete old connections between vendors and users
                    sb.Clear()
                    sb.AppendFormat("DELETE tblVendorsUsers WHERE VendorId = {0}", Id.ToString)
                    CommandTrans.CommandText = sb.ToString()
                    CommandTrans.ExecuteNonQuery()

                    If sUsers <> "" Then
                        'Create the new connections between vendors and users
                        sb.Clear()
                        sb.Append("INSERT INTO tblVendorsUsers ")
                        ' CreatedBy is already a quoted literal or NULL from FormatToSQL, so it
                        ' goes in without quotes. GETDATE() supplies the link date.
                        sb.AppendFormat(" SELECT {0} AS VendorId, UserId, GETDATE(),{1} FROM tblUsers WHERE UserId IN ({2})", Id.ToString, CreatedBy, sUsers)
                        CommandTrans.CommandText = sb.ToString()
                        CommandTrans.ExecuteNonQuery()
                    End If

                End If
                ' A non-empty business unit must not belong to any other vendor. If
                ' ValidateUniqueBusinessUnit finds one, the exception below aborts the insert, and
                ' an owned transaction is rolled back together with the rows already written.
                If Not BusinessUnitId = "" Then
                    success = ValidateUniqueBusinessUnit(BusinessUnitId, Id, CommandTrans)
                    If success Then
                        sb.Clear()
                        sb.AppendFormat(" UPDATE tblVendors SET BusinessUnitId = {0}", FormatSQLString(BusinessUnitId))
                        sb.AppendFormat(" WHERE VendorId = {0}", Id.ToString)
                        CommandTrans.CommandText = sb.ToString()
                        CommandTrans.ExecuteNonQuery()
                        ' The global sync needs the listed users' details from this database. They
                        ' are read through CommandTrans, so the query runs on this method's
                        ' connection and transaction.
                        If Not Users Is Nothing Then
                            Dim MyUsers As String = ToIdList(DataManagerGeneral.ArrayToString(Users, ","))
                            Dim dtUsers As DataTable = New DataTable
                            Dim dtUserIds As DataTable = New DataTable
                            If MyUsers <> "" Then
                                dtUsers = dm.GetUsers(MyUsers, CommandTrans)
                                Dim key As String = "Security"
                                ' Passwords are decrypted with a fixed key into the in-memory
                                ' table only. This method does not save the DataTable back to
                                ' tblUsers.
                                For Each dr In dtUsers.Rows
                                    digitalKey = DBManagerCommon.DecryptPassword(dr("Password").ToString.Trim, key)
                                    dr("Password") = digitalKey
                                Next
                                ' The global client is looked up by business unit, and the users
                                ' are then synchronised against it through DBManagerUsers. Both
                                ' objects were built with the global connection string and are not
                                ' given CommandTrans, so their work is not part of tran.
                                NewSystemClient = DMBGlobalVendor.GetGlobalSystemClientByBusinessUnitId(BusinessUnitId)
                                ''begin the save of users in global in the classic controller is necesary to comment this line
                                ''************************************************************************************************
                                NewSystemUser = DMBGlobalUsers.SynchornizeVendorAndUsers(dtUsers, NewSystemClient, "")
                                ''end the save of users in global
                                ''************************************************************************************************
                                If Not NewSystemUser Is Nothing Then
                                    ' Each returned global user is matched back to a local row by
                                    ' UserName. Apostrophes are doubled because DataTable.Select
                                    ' uses SQL-like string literals. Only the first match is used,
                                    ' and a name with no local row is skipped.
                                    If NewSystemUser.Count > 0 Then
                                        For Each GlobalUserId In NewSystemUser
                                            Dim DrAux() As DataRow = dtUsers.Select("UserName = '" & GlobalUserId.UserName.ToString.Replace("'", "''") & "'")
                                            If DrAux.Count > 0 Then
                                                sb.Clear()
                                                ' The global user's id is stored as
                                                ' tblUsers.GlobalId for the matching local UserId,
                                                ' linking the local account to its global record.
                                                sb.AppendFormat(" UPDATE tblUsers SET GlobalId = {0}", FormatSQLString(GlobalUserId.UserId))
                                                sb.AppendFormat(" WHERE UserId = {0}", FormatSQLString(DrAux(0).Item("UserId")))
                                                CommandTrans.CommandText = sb.ToString()
                                                CommandTrans.ExecuteNonQuery()
                                            End If

                                        Next
                                    End If
                                End If

                            End If
                        End If
                    Else
                        ' Raised when the business unit is already taken by another vendor. The
                        ' Catch below rolls back an owned transaction and rethrows this message to
                        ' the caller.
                        Throw New Exception("Error BusinessUnit:" + BusinessUnitId.ToString + " Is defined in other vendor(s)")
                    End If
                End If

            End If
            ' The dependent-table helpers run in this order for a reason. The first three issue
            ' plain text statements, while SaveVendorsAndBoxes and SaveVendorBusinessUnit switch
            ' CommandTrans to StoredProcedure and leave it that way, so any text statement added
            ' after them must reset CommandType first. The first four tables must not be Nothing,
            ' or their For Each loops throw.
            Me.SaveVendorCodes(Id, dtVendorCodes, CommandTrans)

            Me.SaveVendorRecipeIdentifiers(Id, dtVendorRecipeIdentifiers, CreatedBy, CommandTrans)
            Me.SaveVendorCertifications(Id, dtVendorCertifications, CommandTrans)
            Me.SaveVendorsAndBoxes(Id, dtVendorsAndBoxes, CreatedBy, CommandTrans)
            ' Business units are sent only when rows are supplied; a missing or empty table skips
            ' the procedure call entirely.
            If Not dtBusinessUnits Is Nothing Then
                If dtBusinessUnits.Rows.Count > 0 Then
                    Me.SaveVendorBusinessUnit(Id, dtBusinessUnits, CreatedBy, CommandTrans)
                End If
            End If
            ' Commits only a transaction this method began. With a supplied command, the caller
            ' decides whether to commit.
            If command Is Nothing Then
                tran.Commit()
            End If

            Return True
        Catch ex As Exception
            InsertVendor = False
            ' tran is still Nothing if opening the connection failed, which is why it is checked
            ' before rolling back.
            If command Is Nothing AndAlso tran IsNot Nothing Then
                tran.Rollback()
            End If
            Throw ex

        Finally
            ' Only the objects created for an owned transaction are released. A supplied command
            ' and its connection are left open for the caller.
            If command Is Nothing Then
                conTrans.Close()
                If tran IsNot Nothing Then tran.Dispose()
                conTrans.Dispose()
                CommandTrans.Dispose()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Save vendor certifications 
    ''' </summary>
    ''' <param name="VendorId">VendorId</param>
    ''' <param name="VendorCertifications">VendorCertifications list</param>
    ''' <param name="Command">Command</param>
    Protected Sub SaveVendorCertifications(ByVal VendorId As Integer, _
                                            ByVal dtVendorCertifications As DataTable, _
                                            ByRef Command As SqlClient.SqlCommand)
        ' Replaces the vendor's certifications wholesale: all existing rows are deleted, then each
        ' row of the table is inserted with its CertificationId. An empty table leaves the vendor
        ' with none, and a Nothing table throws after the delete has run.
        Dim strSQL As String
        'inserts vendor certifications 
        strSQL = " DELETE FROM tblVendorsCertifications WHERE VendorId = " & VendorId.ToString
        Command.CommandText = strSQL
        Command.ExecuteNonQuery()
        Dim VendorCertificationId As Integer
        ' Ids are read once from GetNextID through the same command and then incremented locally.
        ' For example, a next id of 40 with three rows gives 40, 41 and 42. This depends on no
        ' other writer taking those ids while the loop runs.
        VendorCertificationId = Me.GetNextID("tblVendorsCertifications", "VendorCertificationId", Command)
            For Each dr As DataRow In dtVendorCertifications.Rows
                strSQL = " INSERT INTO tblVendorsCertifications(VendorCertificationId,VendorId,CertificationId) VALUES( "
                strSQL &= DataManagerCommon.FormatSQLString(VendorCertificationId) & ","
                strSQL &= DataManagerCommon.FormatSQLString(VendorId) & ","
                strSQL &= DataManagerCommon.FormatSQLString(dr("CertificationId")) & ")"
                Command.CommandText = strSQL
                Command.ExecuteNonQuery()
                VendorCertificationId = VendorCertificationId + 1
            Next
    End Sub


    ''' <summary>
    ''' Get a city byName
    ''' </summary>
    ''' <param name="City">City name</param>
    ''' <returns>Datatable</returns>
    Public Function GetCityByName(ByVal City As String, ByRef Command As SqlClient.SqlCommand) As DataTable
        ' City is spliced into the statement as is, so it must already be a SQL string literal,
        ' such as FormatToSQL's output. SQL Server's DIFFERENCE scores the SOUNDEX similarity of
        ' two strings from 0 to 4. Sorting by it in descending order and taking TOP 1 returns the
        ' single closest-sounding city, with ties resolved arbitrarily. An empty tblCities gives
        ' an empty table.
        Dim dt As New DataTable
        Dim strSQL As String
        strSQL = " SELECT TOP 1 CityId, Name, DIFFERENCE(Name, " & City & ") As Difference from tblCities "
        strSQL &= " ORDER BY DIFFERENCE(name, " & City & ") DESC"
        dt = Me.GetDataTable(strSQL, Command)
        Return (dt)
    End Function


    ''' <summary>
    ''' Save vendor codes
    ''' </summary>
    ''' <param name="VendorId">VendorId</param>
    ''' <param name="dtVendorCodes">DataTable of VendorCodes</param>
    ''' <param name="Command">SqlClient.SqlCommand object</param>
    ''' <returns>Nothing</returns>
    Public Function SaveVendorCodes(ByVal VendorId As Integer, ByVal dtVendorCodes As DataTable, ByRef Command As SqlClient.SqlCommand)
        ' Replaces the vendor's codes. Every tblVendorCodes row for the vendor is deleted, then
        ' one row is inserted per input row whose Code is not DBNull, so a row with a null code
        ' simply drops that code type. CodeTypeId is written as the row's text value and must be
        ' numeric. No return type is declared, so the function returns Nothing, and the Catch only
        ' rethrows.
        Try
            Dim sqlCom As String = "DELETE FROM tblVendorCodes WHERE VendorId = " & VendorId.ToString()
            Command.CommandText = sqlCom
            Command.ExecuteNonQuery()
            For Each dr As DataRow In dtVendorCodes.Rows
                If Not dr("Code") Is DBNull.Value Then
                    sqlCom = "INSERT INTO dbo.tblVendorCodes(VendorId,CodeTypeId,Code) VALUES(" & VendorId.ToString() & "," & dr("CodeTypeId").ToString() & "," & DataManagerCommon.FormatSQLString(dr("Code")) & ")"
                    Command.CommandText = sqlCom
                    Command.ExecuteNonQuery()
                End If
            Next
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Save vendor and business units
    ''' </summary>
    ''' <param name="VendorId">VendorId</param>
    ''' <param name="dtBusinessUnits">DataTable of BusinessUnits</param>
    ''' <param name="CreatedBy">User Id of the user who saves the vendor</param>
    ''' <param name="Command">SqlClient.SqlCommand object</param>
    ''' <returns>Nothing</returns>
    Public Function SaveVendorBusinessUnit(ByVal VendorId As Integer, ByVal dtBusinessUnits As DataTable, ByVal CreatedBy As String, ByRef Command As SqlClient.SqlCommand)
        ' Sends the whole table to the SaveVendorAndBusinessUnit procedure as one JSON string.
        ' Each row becomes an object keyed by column name, so a table with columns A and B and two
        ' rows serialises to [{"A":..,"B":..},{"A":..,"B":..}]. The table's column names are
        ' therefore the keys the procedure receives.
        Try
            Dim strSQL As String

            Dim sb As Object = New System.Text.StringBuilder
            Dim serializerMaterial As New JavaScriptSerializer
            Dim Rows As New List(Of Dictionary(Of String, Object))
            Dim Row As Dictionary(Of String, Object)
            For Each dr As DataRow In dtBusinessUnits.Rows
                Row = New Dictionary(Of String, Object)
                For Each col As DataColumn In dtBusinessUnits.Columns
                    Row.Add(col.ColumnName, dr(col))
                Next
                Rows.Add(Row)
            Next
            sb = serializerMaterial.Serialize(Rows)
            Using con As New SqlClient.SqlConnection(Me.ConnString)
                Using da As New SqlClient.SqlDataAdapter()

                    ' The shared command is switched to StoredProcedure and gets three parameters
                    ' that are not removed afterwards. A caller that reuses its command after this
                    ' call must reset CommandType and clear Parameters first. Command keeps its
                    ' transaction, so the procedure runs inside the caller's transaction, and its
                    ' connection is opened only if it is closed.
                    Command.CommandText = "SaveVendorAndBusinessUnit"
                    Command.CommandType = CommandType.StoredProcedure
                    Command.Parameters.AddWithValue("@BusinessUnits", sb)
                    Command.Parameters.AddWithValue("@vendorId", VendorId)
                    Command.Parameters.AddWithValue("@CreatedBy", CreatedBy)

                    If Command.Connection.State = ConnectionState.Closed Then
                        Command.Connection.Open()
                    End If
                    da.SelectCommand = Command
                    Command.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses the same JSON hand-off as SaveVendorBusinessUnit, here to the SaveVendorsAndBoxes
    ''' procedure. Parameters is cleared both after success and on failure, so the next procedure
    ''' call on the shared command starts with an empty collection. CommandType stays
    ''' StoredProcedure.
    ''' </summary>
    Public Function SaveVendorsAndBoxes(ByVal VendorId As Integer, ByVal dtVendorsAndBoxes As DataTable, ByVal CreatedBy As String, ByRef Command As SqlClient.SqlCommand)
        Try
            Dim sb As Object = New System.Text.StringBuilder
            Dim serializerMaterial As New JavaScriptSerializer
            Dim Rows As New List(Of Dictionary(Of String, Object))
            Dim Row As Dictionary(Of String, Object)
            For Each dr As DataRow In dtVendorsAndBoxes.Rows
                Row = New Dictionary(Of String, Object)
                For Each col As DataColumn In dtVendorsAndBoxes.Columns
                    Row.Add(col.ColumnName, dr(col))
                Next
                Rows.Add(Row)
            Next
            sb = serializerMaterial.Serialize(Rows)
            Using con As New SqlClient.SqlConnection(Me.ConnString)
                Using da As New SqlClient.SqlDataAdapter()

                    Command.CommandText = "SaveVendorsAndBoxes"
                    Command.CommandType = CommandType.StoredProcedure
                    Command.Parameters.AddWithValue("@VendorsAndBoxes", sb)
                    Command.Parameters.AddWithValue("@vendorId", VendorId)
                    Command.Parameters.AddWithValue("@CreatedBy", CreatedBy)

                    If Command.Connection.State = ConnectionState.Closed Then
                        Command.Connection.Open()
                    End If
                    da.SelectCommand = Command
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()
                End Using
            End Using
        Catch ex As Exception
            Command.Parameters.Clear()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Save vendors recipe identifiers
    ''' </summary>
    ''' <param name="VendorId">VendorId</param>
    ''' <param name="dtVendorRecipeIdentifiers">DataTable of VendorRecipeIdentifiers</param>
    ''' <param name="CreatedBy">User Id of the user who saves the vendor</param>
    ''' <param name="Command">SqlClient.SqlCommand object</param>
    ''' <returns>Nothing</returns>
    Public Function SaveVendorRecipeIdentifiers(ByVal VendorId As Integer, ByVal dtVendorRecipeIdentifiers As DataTable, ByVal CreatedBy As String, ByRef Command As SqlClient.SqlCommand)
        ' Upserts the vendor's recipe identifiers and then prunes the rest. A row whose VendorId
        ' column is "-1" is new and is inserted under the VendorId argument. Any other row updates
        ' Code where that row's own VendorId and CustomerRecipeIdentifierId match. Every row's
        ' CustomerRecipeIdentifierId is collected so that the final DELETE removes the vendor's
        ' identifiers missing from the input; for example, rows 3 and 5 build "3,5," and then
        ' "3,5".
        Dim sqlCom As String
        Dim str As String
        Try
            For Each dr As DataRow In dtVendorRecipeIdentifiers.Rows
                If dr("VendorId").ToString() = "-1" Then
                    sqlCom = " INSERT INTO tblVendorRecipeIdentifiers(VendorId,CustomerRecipeIdentifierId,Code,DateCreated,CreatedBy) VALUES("
                    sqlCom = sqlCom & DataManagerCommon.FormatSQLString(VendorId) & ","
                    sqlCom = sqlCom & DataManagerCommon.FormatSQLString(dr("CustomerRecipeIdentifierId")) & ","
                    sqlCom = sqlCom & DataManagerCommon.FormatSQLString(dr("Code")) & ",GETDATE(),"
                    sqlCom = sqlCom & DataManagerCommon.FormatSQLString(CreatedBy) & ")"
                Else
                    sqlCom = " UPDATE tblVendorRecipeIdentifiers"
                    sqlCom = sqlCom & " SET  Code = '" & Replace(dr("Code").ToString(), "'", "''") & "'"
                    sqlCom = sqlCom & " WHERE VendorId = " & dr("VendorId").ToString()
                    sqlCom = sqlCom & " AND CustomerRecipeIdentifierId = " & dr("CustomerRecipeIdentifierId").ToString()
                End If
                Command.CommandText = sqlCom
                Command.ExecuteNonQuery()
                str = str & dr("CustomerRecipeIdentifierId").ToString() & ","
            Next
            ' With an empty table no DELETE runs, so existing identifiers are kept rather than
            ' cleared. The Count guard also keeps Left and Length from being applied to str while
            ' it is still Nothing.
            If dtVendorRecipeIdentifiers.Rows.Count > 0 Then
                str = Left(str, str.Length - 1)
                sqlCom = "DELETE tblVendorRecipeIdentifiers" + " WHERE VendorId = " & VendorId.ToString()
                sqlCom = sqlCom + " AND  CustomerRecipeIdentifierId NOT IN (" + str + ")"
                Command.CommandText = sqlCom
                Command.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A narrower insert that always runs in its own transaction. It writes only the core and
    ''' contact columns (City as text, with no CityId, codes or users), then adds one
    ''' tblVendorAndVendorTypes row per entry of VendorTypes. The connection is opened and the
    ''' transaction begun before the Try, so a failure there reaches the caller without passing
    ''' through the rollback code. It returns True on success.
    ''' </summary>
    Public Function InsertVendor(ByRef Id As Integer, _
                                 ByVal CompanyId As Integer, _
                                 ByVal Code As String, _
                                 ByVal Name As String, _
                                 ByVal UserId As Integer, _
                                 ByVal Address As String, _
                                 ByVal City As String, _
                                 ByVal StateId As String, _
                                 ByVal ZipCode As String, _
                                 ByVal Phone As String, _
                                 ByVal Fax As String, _
                                 ByVal CreatedBy As String, _
                                 ByVal DateCreated As String, _
                                 ByVal TermsId As Integer, _
                                 ByVal CreditLimit As Single, _
                                 ByVal TaxId As String, _
                                 ByVal VendorTypeId As Integer, _
                                 ByVal Comments As String, _
                                 ByVal ContactName1 As String, _
                                 ByVal ContactJobTitle1 As String, _
                                 ByVal ContactPhone1 As String, _
                                 ByVal ContactMobile1 As String, _
                                 ByVal ContactFax1 As String, _
                                 ByVal ContactHomePhone1 As String, _
                                 ByVal ContactEmail1 As String, _
                                 ByVal ContactComments1 As String, _
                                 ByVal ContactName2 As String, _
                                 ByVal ContactJobTitle2 As String, _
                                 ByVal ContactPhone2 As String, _
                                 ByVal ContactMobile2 As String, _
                                 ByVal ContactFax2 As String, _
                                 ByVal ContactHomePhone2 As String, _
                                 ByVal ContactEmail2 As String, _
                                 ByVal ContactComments2 As String, _
                                 ByVal FarmProductsProvider As Integer, _
                                 ByVal GlobalEntity As Boolean, _
                                 ByVal VendorTypes As List(Of Integer), _
                                 ByVal IsPartner As Integer) As Boolean
        Dim strSQL As String
        Dim UserIDField, GlobalIDField As String
        Dim conTrans As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.ConnString)
        Dim CommandTrans As SqlClient.SqlCommand = New SqlClient.SqlCommand
        If UserId = -1 Then
            UserIDField = "NULL"
        Else
            UserIDField = UserId.ToString
        End If
        If StateId = "-1" Then
            StateId = "NULL"
        Else
            StateId = "'" + StateId.Replace("'", "`") + "'"
        End If
        If GlobalEntity Then
            GlobalIDField = "NEWID()"
        Else
            GlobalIDField = "NULL"
        End If

        ' The new id comes from GetNextID before the connection below is opened, and it is
        ' returned through the ByRef Id.
        Id = Me.GetNextID("tblVendors", "VendorId")
        'Comillas
        Me.FormatToSQL(Code)
        ' As in the full overload, these calls, starting with Code above, turn each text into a
        ' literal or NULL. City is formatted too, because this overload writes it directly to the
        ' City column as text.
        Me.FormatToSQL(Name)
        Me.FormatToSQL(CreatedBy)
        Me.FormatToSQL(DateCreated)
        Me.FormatToSQL(TaxId)
        Me.FormatToSQL(Address)
        Me.FormatToSQL(City)
        Me.FormatToSQL(ZipCode)
        Me.FormatToSQL(Phone)
        Me.FormatToSQL(Fax)
        Me.FormatToSQL(Comments)

        Me.FormatToSQL(ContactName1)
        Me.FormatToSQL(ContactJobTitle1)
        Me.FormatToSQL(ContactPhone1)
        Me.FormatToSQL(ContactMobile1)
        Me.FormatToSQL(ContactFax1)
        Me.FormatToSQL(ContactHomePhone1)
        Me.FormatToSQL(ContactEmail1)
        Me.FormatToSQL(ContactComments1)

        Me.FormatToSQL(ContactName2)
        Me.FormatToSQL(ContactJobTitle2)
        Me.FormatToSQL(ContactPhone2)
        Me.FormatToSQL(ContactMobile2)
        Me.FormatToSQL(ContactFax2)
        Me.FormatToSQL(ContactHomePhone2)
        Me.FormatToSQL(ContactEmail2)
        Me.FormatToSQL(ContactComments2)

        conTrans.Open()
        Dim tran As SqlClient.SqlTransaction = conTrans.BeginTransaction
        CommandTrans.Connection = conTrans
        CommandTrans.Transaction = tran
        CommandTrans.CommandType = CommandType.Text
        'Inserts vendor
        Try


            strSQL = "INSERT INTO tblVendors (CompanyId, VendorId, Code, Name, Address, City"
            strSQL += ", StateId, ZipCode, Phone, Fax, CreatedBy, DateCreated, TermsId, CreditLimit, TaxId, VendorTypeId, Comments"
            strSQL += ", ContactName1, ContactJobTitle1, ContactPhone1, ContactMobile1, ContactFax1"
            strSQL += ", ContactHomePhone1, ContactEmail1, ContactComments1"
            strSQL += ", ContactName2, ContactJobTitle2, ContactPhone2, ContactMobile2, ContactFax2"
            strSQL += ", ContactHomePhone2, ContactEmail2, ContactComments2, FarmProductsProvider, UserId, GlobalID, IsPartner) VALUES"
            ' Only CompanyId, Id and the numeric fields are unquoted here, since every string was
            ' already made into a literal or NULL. The 37 values must line up with the 37 columns
            ' listed above.
            strSQL = strSQL & "(" & CompanyId.ToString & "," &
                                     Id.ToString & "," &
                                     Code & "," &
                                     Name & "," &
                                     Address & "," &
                                     City & "," &
                                     StateId & "," &
                                     ZipCode & "," &
                                     Phone
            strSQL = strSQL & "," & Fax & "," &
                         CreatedBy & "," &
                         DateCreated & "," &
                         TermsId.ToString & "," &
                         CreditLimit.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," &
                         TaxId & "," &
                         VendorTypeId.ToString & "," &
                         Comments
            strSQL = strSQL & "," & ContactName1 & "," &
                                    ContactJobTitle1 & "," &
                                    ContactPhone1 & "," &
                                    ContactMobile1 & "," &
                                    ContactFax1
            strSQL = strSQL & "," & ContactHomePhone1 & "," &
                                    ContactEmail1 & "," &
                                    ContactComments1
            strSQL = strSQL & "," & ContactName2 & "," &
                                    ContactJobTitle2 & "," &
                                    ContactPhone2 & "," &
                                    ContactMobile2 & "," &
                                    ContactFax2
            strSQL = strSQL & "," & ContactHomePhone2 & "," &
                                    ContactEmail2 & "," &
                                    ContactComments2
            strSQL = strSQL & "," & FarmProductsProvider.ToString & "," &
                                    UserIDField & "," &
                                    GlobalIDField & "," & IsPartner.ToString
            strSQL += ")"

            CommandTrans.CommandText = strSQL
            CommandTrans.ExecuteNonQuery()
            'Inserts vendor type

            For Each VendorTypeId In VendorTypes
                ' The loop above reuses the VendorTypeId parameter as its control variable. It was
                ' already written into the tblVendors row, so the row is unaffected, but any code
                ' placed after the loop would see the last list entry. Duplicate entries give
                ' duplicate inserts, and an empty list leaves the vendor with no type rows.
                strSQL = " INSERT INTO  tblVendorAndVendorTypes (VendorId,VendorTypeId) VALUES ("
                strSQL = strSQL & Id.ToString & ","
                strSQL = strSQL & VendorTypeId.ToString & ")"
                CommandTrans.CommandText = strSQL
                CommandTrans.ExecuteNonQuery()
            Next

            ' Commit happens only after every type row is written, so a failure on any of them
            ' also rolls back the vendor row.
            tran.Commit()
            Return (True)
        Catch ex As Exception
            tran.Rollback()
            Throw ex

        Finally
            conTrans.Close()
            tran.Dispose()
            CommandTrans.Dispose()
            conTrans.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every column of the vendor matched by Id and rebuilds its dependent rows.
    ''' Transaction ownership works as in the full InsertVendor: the method uses its own connection
    ''' and transaction when command is Nothing, and otherwise works on the caller's command without
    ''' committing or disposing it. CreatedBy is used only for new link and child rows.
    ''' SystemUsersList and dtUserIds are read only on the Azure path.
    ''' </summary>
    Public Function UpdateVendor(ByRef Id As Integer, _
                                 ByVal Code As String, _
                                 ByVal Name As String, _
                                 ByVal UserId As Integer, _
                                 ByVal Address As String, _
                                 ByVal City As String, _
                                 ByVal StateId As String, _
                                 ByVal ZipCode As String, _
                                 ByVal Phone As String, _
                                 ByVal Fax As String, _
                                 ByVal DateCreated As String, _
                                 ByVal TermsId As Integer, _
                                 ByVal CreditLimit As Single, _
                                 ByVal TaxId As String, _
                                 ByVal VendorTypeId As Integer, _
                                 ByVal Comments As String, _
                                 ByVal ContactName1 As String, _
                                 ByVal ContactJobTitle1 As String, _
                                 ByVal ContactPhone1 As String, _
                                 ByVal ContactMobile1 As String, _
                                 ByVal ContactFax1 As String, _
                                 ByVal ContactHomePhone1 As String, _
                                 ByVal ContactEmail1 As String, _
                                 ByVal ContactComments1 As String, _
                                 ByVal ContactName2 As String, _
                                 ByVal ContactJobTitle2 As String, _
                                 ByVal ContactPhone2 As String, _
                                 ByVal ContactMobile2 As String, _
                                 ByVal ContactFax2 As String, _
                                 ByVal ContactHomePhone2 As String, _
                                 ByVal ContactEmail2 As String, _
                                 ByVal ContactComments2 As String, _
                                 ByVal ModifiedBy As String, _
                                 ByVal FarmProductsProvider As Integer, _
                                 ByVal GlobalEntity As Boolean, _
                                 ByVal GlobalID As String, _
                                 ByVal IsPartner As Integer, _
                                 ByRef dtVendorCodes As DataTable, _
                                 ByVal dtBusinessUnits As DataTable, _
                                 ByVal Users() As String, _
                                 ByVal CreatedBy As String, _
                                 ByVal PDFBoxLabelType As String, _
                                 ByVal dtVendorRecipeIdentifiers As DataTable, _
                                 ByVal InventoryLabelMode As Integer, _
                                 ByVal BusinessUnitId As String, _
                                 ByVal PrinterModelId As Integer?, _
                                 ByVal TransitDays As Integer, _
                                 ByVal dtVendorCertifications As DataTable, _
                                 ByVal PODocumentFormatId As Integer?, _
                                 ByVal dtVendorsAndBoxes As DataTable, _
                                 ByVal Freight As Decimal, _
                                 ByVal FOBLocationType As Integer, _
                                 ByVal CarrierId As String, _
                                 ByVal FreightIsRequired As Integer, ByVal IsDirectImport As Boolean, _
                                 Optional ByVal IsAzureEnvironment As Boolean = False, _
                                 Optional command As SqlClient.SqlCommand = Nothing, _
                                 Optional ByVal SystemUsersList As List(Of SystemUsers) = Nothing, _
                                 Optional dtUserIds As DataTable = Nothing) As Boolean
        Dim dm As New DataManagerUsers(Me.ConnString)
        Dim DMBGlobalUsers As DBManagerUsers = New DBManagerUsers(Me.GlobalConnString, "")
        Dim DMBGlobalVendor As DBManagerVendors = New DBManagerVendors(Me.GlobalConnString)
        Dim DBManagerCommon As JalriNo.Common.DataAccess.DBManagerCommon = New JalriNo.Common.DataAccess.DBManagerCommon(Me.ConnString)
        Dim DMBCompany As DataManagerCompanies = New DataManagerCompanies(Me.ConnString)
        Dim success As Boolean
        Dim strUsersDeleteId As String
        Dim UserIDField As String
        Dim conTrans As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.ConnString)
        Dim CommandTrans As SqlClient.SqlCommand
        Dim tran As SqlClient.SqlTransaction
        Dim state As String
        Dim dr As DataRow
        Dim digitalKey As String
        Dim NewSystemClient As New BusinessEntities.SystemClient
        Dim BusinessUnit As New JalriNo.Integration.BusinessEntities.BusinessUnit
        Dim NewSystemUser As New List(Of SystemUsers)
        Dim GlobalUserId As SystemUsers
        Dim sb As New System.Text.StringBuilder

        ' As in InsertVendor, the City column text comes from DMBCompany.GetCity for the City
        ' argument, which is also written to CityId below.
        If Not City Is DBNull.Value Then
            state = DMBCompany.GetCity(City)
        Else
            state = ""
        End If


        If UserId = -1 Then
            UserIDField = "NULL"
        Else
            UserIDField = UserId.ToString
        End If
        If StateId = "-1" Then
            StateId = "NULL"
        Else
            StateId = "'" + StateId.Replace("'", "`") + "'"
        End If

        'comillas
        Me.FormatToSQL(Code)
        ' These calls, including the one for Code above, rewrite each variable into a SQL literal
        ' or NULL. ModifiedBy and CreatedBy are included because both are later spliced into SQL
        ' without quotes.
        Me.FormatToSQL(Name)
        Me.FormatToSQL(DateCreated)
        Me.FormatToSQL(TaxId)
        Me.FormatToSQL(Address)
        Me.FormatToSQL(state)
        Me.FormatToSQL(ZipCode)
        Me.FormatToSQL(Phone)
        Me.FormatToSQL(Fax)
        Me.FormatToSQL(Comments)
        Me.FormatToSQL(PDFBoxLabelType)

        Me.FormatToSQL(ContactName1)
        Me.FormatToSQL(ContactJobTitle1)
        Me.FormatToSQL(ContactPhone1)
        Me.FormatToSQL(ContactMobile1)
        Me.FormatToSQL(ContactFax1)
        Me.FormatToSQL(ContactHomePhone1)
        Me.FormatToSQL(ContactEmail1)
        Me.FormatToSQL(ContactComments1)

        Me.FormatToSQL(ContactName2)
        Me.FormatToSQL(ContactJobTitle2)
        Me.FormatToSQL(ContactPhone2)
        Me.FormatToSQL(ContactMobile2)
        Me.FormatToSQL(ContactFax2)
        Me.FormatToSQL(ContactHomePhone2)
        Me.FormatToSQL(ContactEmail2)
        Me.FormatToSQL(ContactComments2)

        Me.FormatToSQL(ModifiedBy)

        Me.FormatToSQL(CreatedBy)

        ' Every column is assigned on each update, so a field passed as empty becomes NULL instead
        ' of keeping its old value. DateModified always takes the server's current time.
        sb.Append("UPDATE tblVendors SET ")
        sb.AppendFormat("Code = {0}", Code)
        sb.AppendFormat(", Name = {0}", Name)
        sb.AppendFormat(", TaxId = {0}", TaxId)
        sb.AppendFormat(", UserId = {0}", UserIDField)
        sb.AppendFormat(", Address = {0}", Address)
        sb.AppendFormat(", City = {0}", state)
        sb.AppendFormat(", StateId = {0}", StateId)
        sb.AppendFormat(", ZipCode = {0}", ZipCode)
        sb.AppendFormat(", Phone = {0}", Phone)
        sb.AppendFormat(", Fax = {0}", Fax)
        ' The invariant culture keeps the decimal separator a dot here, as in InsertVendor.
        sb.AppendFormat(", CreditLimit = {0}", CreditLimit.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sb.AppendFormat(", TermsId = {0}", TermsId.ToString)
        sb.AppendFormat(", Comments = {0}", Comments)
        sb.AppendFormat(", VendorTypeId = {0}", VendorTypeId.ToString)
        sb.AppendFormat(", FarmProductsProvider = {0}", FarmProductsProvider.ToString)
        sb.AppendFormat(", IsPartner= {0}", IsPartner.ToString)
        sb.AppendFormat(", ContactName1 = {0}", ContactName1)
        sb.AppendFormat(", ContactJobTitle1 = {0}", ContactJobTitle1)
        sb.AppendFormat(", ContactPhone1 = {0}", ContactPhone1)
        sb.AppendFormat(", ContactMobile1 = {0}", ContactMobile1)
        sb.AppendFormat(", ContactFax1 = {0}", ContactFax1)

        sb.AppendFormat(", ContactHomePhone1 = {0}", ContactHomePhone1)
        sb.AppendFormat(", ContactEmail1 = {0}", ContactEmail1)
        sb.AppendFormat(", ContactComments1 = {0}", ContactComments1)

        sb.AppendFormat(", ContactName2 = {0}", ContactName2)
        sb.AppendFormat(", ContactJobTitle2 = {0}", ContactJobTitle2)
        sb.AppendFormat(", ContactPhone2 = {0}", ContactPhone2)
        sb.AppendFormat(", ContactMobile2 = {0}", ContactMobile2)
        sb.AppendFormat(", ContactFax2 = {0}", ContactFax2)

        sb.AppendFormat(", ContactHomePhone2 = {0}", ContactHomePhone2)
        sb.AppendFormat(", ContactEmail2 = {0}", ContactEmail2)
        sb.AppendFormat(", ContactComments2 = {0}", ContactComments2)
        sb.Append(", DateModified = GETDATE()")
        sb.AppendFormat(", ModifiedBy = {0}", ModifiedBy)
        sb.AppendFormat(", PDFBoxLabelType = {0}", PDFBoxLabelType)
        sb.AppendFormat(", InventoryLabelMode = {0}", InventoryLabelMode.ToString)
        If PrinterModelId.HasValue Then
            sb.AppendFormat(", PrinterModelId = {0}", PrinterModelId.ToString)
        Else
            sb.Append(", PrinterModelId = NULL")
        End If

        sb.AppendFormat(", TransitDays = {0}", TransitDays.ToString)
        If PODocumentFormatId.HasValue Then
            sb.AppendFormat(", PODocumentFormatId = {0}", PODocumentFormatId.ToString)
        Else
            sb.Append(", PODocumentFormatId = NULL")
        End If
        ' As in the insert, a zero freight and a non-positive FOBLocationType are stored as NULL.
        If Not Freight = 0 Then
            sb.AppendFormat(", Freight = {0}", Freight.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Else
            sb.Append(", Freight = NULL")
        End If
        sb.AppendFormat(", FOBLocationId = {0}", IIf(FOBLocationType > 0, FOBLocationType.ToString, "NULL"))
        ' CarrierId again goes through the @CarrierId parameter, which is added just before
        ' execution and removed right after.
        sb.AppendFormat(", CarrierId = {0}", IIf(String.IsNullOrEmpty(CarrierId), "NULL", "@CarrierId"))
        sb.AppendFormat(", FreightIsRequired = {0}", FreightIsRequired.ToString)
        sb.AppendFormat(", IsDirectImport = {0}", IIf(IsDirectImport = True, "1", "0"))
        ' The WHERE selects one vendor by Id. If none matches, this statement changes nothing and
        ' raises no error.
        sb.AppendFormat(" WHERE VendorId = {0}", Id.ToString)
        Try
            ' Same ownership split as InsertVendor. Here CommandTrans is created only when the
            ' method owns the transaction.
            If command Is Nothing Then
                CommandTrans = New SqlClient.SqlCommand
                conTrans.Open()
                tran = conTrans.BeginTransaction
                CommandTrans.Transaction = tran
                CommandTrans.Connection = conTrans
                CommandTrans.CommandType = CommandType.Text
            Else
                CommandTrans = command
            End If
            CommandTrans.CommandText = sb.ToString()
            ' The temporary parameter is removed right after use so it does not follow
            ' CommandTrans into the later statements and procedure calls.
            Dim carrierParameter As SqlParameter = Nothing
            If Not String.IsNullOrEmpty(CarrierId) Then
                carrierParameter = CommandTrans.Parameters.AddWithValue("@CarrierId", CarrierId)
            End If
            CommandTrans.ExecuteNonQuery()
            If carrierParameter IsNot Nothing Then
                CommandTrans.Parameters.Remove(carrierParameter)
            End If
            sb.Clear()
            'Inserts cities
            If Not City = "-1" Then
                ' A City other than "-1" is bound through @CityId, and the parameter is removed
                ' afterwards. "-1" sets CityId to NULL in the Else branch.
                sb.Append(" UPDATE tblVendors SET CityId = @CityId")
                sb.AppendFormat(" WHERE VendorId = {0}", Id.ToString)
                CommandTrans.CommandText = sb.ToString()
                Dim cityParameter As SqlParameter = CommandTrans.Parameters.AddWithValue("@CityId", City)
                CommandTrans.ExecuteNonQuery()
                CommandTrans.Parameters.Remove(cityParameter)
            Else
                sb.Append(" UPDATE tblVendors SET CityId = NULL")
                sb.AppendFormat(" WHERE VendorId = {0}", Id.ToString)
                CommandTrans.CommandText = sb.ToString()
                CommandTrans.ExecuteNonQuery()
            End If
            ' Outside the Azure environment, user links are rebuilt here and users are
            ' synchronised with the global database. The Azure branch below leaves links untouched
            ' and only writes GlobalIds supplied by the caller.
            If Not IsAzureEnvironment Then
                strUsersDeleteId = ""
                ' When no valid ids remain, a placeholder id stands in so the NOT IN and IN lists
                ' below are never empty and the SQL stays valid. UsersId is therefore never empty
                ' after this point, and the INSERT further down always runs, picking only tblUsers
                ' rows whose ids are in the list.
                Dim UsersId As String = ToIdList(DataManagerGeneral.ArrayToString(Users, ","))
                If UsersId = "" Then
                    UsersId = "-20"
                End If
                sb.Clear()
                ' Before the links are deleted, the GlobalIds of users who are linked now but
                ' absent from the new list are collected as a quoted list; for example, two such
                ' users give 'g1','g2'. The list is passed to the global sync below, so this query
                ' must run before the DELETE that removes those links.
                sb.Append(" SELECT GlobalId FROM tblVendorsUsers  INNER JOIN qryUsers ON  tblVendorsUsers.UserId= qryUsers.UserId ")
                sb.AppendFormat(" WHERE  tblVendorsUsers.UserId  Not in ({0}) And tblVendorsUsers.VendorId = {1}", UsersId, Id.ToString)
                CommandTrans.CommandText = sb.ToString()
                Dim dtrUsersDelete As SqlClient.SqlDataReader = CommandTrans.ExecuteReader
                While dtrUsersDelete.Read
                    strUsersDeleteId = strUsersDeleteId & "'" & dtrUsersDelete("GlobalId").ToString & "',"
                End While
                ' The reader must be closed before CommandTrans runs another statement, because a
                ' connection without multiple active result sets allows only one open reader.
                dtrUsersDelete.Close()
                If strUsersDeleteId.Length > 0 Then
                    strUsersDeleteId = strUsersDeleteId.Substring(0, strUsersDeleteId.Length - 1)
                End If
                'Delete old connections between vendors and users
                sb.Clear()
                ' As in InsertVendor, the links are replaced rather than merged.
                sb.AppendFormat("DELETE tblVendorsUsers WHERE VendorId = {0}", Id.ToString)
                CommandTrans.CommandText = sb.ToString()
                CommandTrans.ExecuteNonQuery()
                If Not UsersId = "" Then
                    'Create the new connections between vendors and users
                    sb.Clear()
                    sb.Append("INSERT INTO tblVendorsUsers ")
                    sb.AppendFormat(" SELECT {0} AS VendorId, UserId, GETDATE(),{1} FROM tblUsers WHERE UserId IN ({2})", Id.ToString, CreatedBy, UsersId)
                    CommandTrans.CommandText = sb.ToString()
                    CommandTrans.ExecuteNonQuery()

                End If

                ' Validation and the global sync follow InsertVendor. Unlike InsertVendor, though,
                ' an empty business unit here actively clears BusinessUnitId to NULL in the Else
                ' branch.
                If Not BusinessUnitId = "" Then
                    'update the business 
                    success = ValidateUniqueBusinessUnit(BusinessUnitId, Id, CommandTrans)
                    If success Then
                        sb.Clear()
                        sb.AppendFormat(" UPDATE tblVendors SET BusinessUnitId = {0}", FormatSQLString(BusinessUnitId))
                        sb.AppendFormat(" WHERE VendorId = {0}", Id.ToString)
                        CommandTrans.CommandText = sb.ToString()
                        CommandTrans.ExecuteNonQuery()


                        ' Same global sync as InsertVendor, except that the GlobalIds of the
                        ' removed users collected above are passed along instead of an empty list.
                        If Not Users Is Nothing Then
                            Dim MyUsers As String = ToIdList(DataManagerGeneral.ArrayToString(Users, ","))
                            Dim dtUsers As DataTable = New DataTable
                            Dim dtUserIds2 As DataTable = New DataTable
                            If MyUsers <> "" Then
                                dtUsers = dm.GetUsers(MyUsers, CommandTrans)
                                Dim key As String = "Security"
                                For Each dr In dtUsers.Rows
                                    digitalKey = DBManagerCommon.DecryptPassword(dr("Password").ToString.Trim, key)
                                    dr("Password") = digitalKey
                                Next
                                NewSystemClient = DMBGlobalVendor.GetGlobalSystemClientByBusinessUnitId(BusinessUnitId)
                                ''begin the save of users in global in the classic controller is necesary to comment this line
                                ''************************************************************************************************
                                NewSystemUser = DMBGlobalUsers.SynchornizeVendorAndUsers(dtUsers, NewSystemClient, strUsersDeleteId)
                                ''end the save of users in global
                                ''************************************************************************************************
                                If Not NewSystemUser Is Nothing Then
                                    If NewSystemUser.Count > 0 Then
                                        For Each GlobalUserId In NewSystemUser
                                            Dim DrAux() As DataRow = dtUsers.Select("UserName = '" & GlobalUserId.UserName.ToString.Replace("'", "''") & "'")
                                            If DrAux.Count > 0 Then
                                                sb.Clear()
                                                sb.AppendFormat(" UPDATE tblUsers SET GlobalId = {0}", FormatSQLString(GlobalUserId.UserId))
                                                sb.AppendFormat(" WHERE UserId = {0}", FormatSQLString(DrAux(0).Item("UserId")))
                                                CommandTrans.CommandText = sb.ToString()
                                                CommandTrans.ExecuteNonQuery()
                                            End If

                                        Next
                                    End If
                                End If
                            End If

                        End If
                    Else
                        ' Raised when another vendor already holds the business unit. The Catch
                        ' rolls back an owned transaction before rethrowing.
                        Throw New Exception("Error BusinessUnit:" + BusinessUnitId.ToString + " Is defined in other vendor(s)")
                    End If
                Else
                    sb.Clear()
                    sb.Append(" UPDATE tblVendors SET BusinessUnitId = NULL")
                    sb.AppendFormat(" WHERE VendorId = {0}", Id.ToString)
                    CommandTrans.CommandText = sb.ToString()
                    CommandTrans.ExecuteNonQuery()
                End If
            Else
                ' Azure path. The business unit is validated and written the same way, but nothing
                ' is read from the global database. GlobalIds come from SystemUsersList, matched
                ' by UserName against the caller's dtUserIds, which must not be Nothing whenever
                ' SystemUsersList has entries. Users here serves only as a non-empty check and is
                ' not run through ToIdList.
                If Not BusinessUnitId = "" Then
                    'update the business 
                    success = ValidateUniqueBusinessUnit(BusinessUnitId, Id, CommandTrans)
                    If success Then
                        sb.Clear()
                        sb.AppendFormat(" UPDATE tblVendors SET BusinessUnitId = {0}", FormatSQLString(BusinessUnitId))
                        sb.AppendFormat(" WHERE VendorId = {0}", Id.ToString)
                        CommandTrans.CommandText = sb.ToString()
                        CommandTrans.ExecuteNonQuery()

                        If Not Users Is Nothing Then
                            Dim MyUsers As String = DataManagerGeneral.ArrayToString(Users, ",")
                            If MyUsers <> "" Then
                                If Not SystemUsersList Is Nothing Then
                                    If SystemUsersList.Count > 0 Then
                                        For Each GlobalUserId In SystemUsersList
                                            Dim DrAux() As DataRow = dtUserIds.Select("UserName = '" & GlobalUserId.UserName.ToString.Replace("'", "''") & "'")
                                            If DrAux.Count > 0 Then
                                                sb.Clear()
                                                sb.AppendFormat(" UPDATE tblUsers SET GlobalId = {0}", FormatSQLString(GlobalUserId.UserId))
                                                sb.AppendFormat(" WHERE UserId = {0}", FormatSQLString(DrAux(0).Item("UserId")))
                                                CommandTrans.CommandText = sb.ToString()
                                                CommandTrans.ExecuteNonQuery()
                                            End If

                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Else
                        Throw New Exception("Error BusinessUnit:" + BusinessUnitId.ToString + " Is defined in other vendor(s)")
                    End If
                Else
                    sb.Clear()
                    sb.Append(" UPDATE tblVendors SET BusinessUnitId = NULL")
                    sb.AppendFormat(" WHERE VendorId = {0}", Id.ToString)
                    CommandTrans.CommandText = sb.ToString()
                    CommandTrans.ExecuteNonQuery()
                End If
            End If

            ' Same helper order and null rules as in InsertVendor: the text-statement helpers run
            ' first, then the two stored-procedure helpers that leave CommandTrans set to
            ' StoredProcedure.
            Me.SaveVendorCodes(Id, dtVendorCodes, CommandTrans)
            Me.SaveVendorRecipeIdentifiers(Id, dtVendorRecipeIdentifiers, CreatedBy, CommandTrans)
            Me.SaveVendorCertifications(Id, dtVendorCertifications, CommandTrans)
            Me.SaveVendorsAndBoxes(Id, dtVendorsAndBoxes, CreatedBy, CommandTrans)
            If Not dtBusinessUnits Is Nothing Then
                If dtBusinessUnits.Rows.Count > 0 Then
                    Me.SaveVendorBusinessUnit(Id, dtBusinessUnits, CreatedBy, CommandTrans)
                End If
            End If
            ' Commits only a transaction opened by this method. With a supplied command, the
            ' caller decides whether to commit.
            If command Is Nothing Then
                tran.Commit()
            End If

            Return (True)
        Catch ex As Exception
            UpdateVendor = False
            If command Is Nothing AndAlso tran IsNot Nothing Then
                tran.Rollback()
            End If
            Throw ex

        Finally
            If command Is Nothing Then
                conTrans.Close()
                If tran IsNot Nothing Then tran.Dispose()
                conTrans.Dispose()
                CommandTrans.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Removes the given users' links to one vendor, using the caller's command and therefore
    ''' whatever transaction it carries. An empty array does nothing. Ids go through ToIdList, so a
    ''' non-numeric id throws before any SQL runs. The method returns True whenever it does not
    ''' throw.
    ''' </summary>
    Public Function DeleteVendorsUsers(ByVal VendorId As Integer, ByVal UsersId() As String, command As SqlClient.SqlCommand) As Boolean
        Dim sqlCom As String
        If UsersId.Length > 0 Then

            ' sqlCom starts as Nothing, and += on Nothing simply yields the new text.
            sqlCom += "Delete tblVendorsUsers WHERE VendorId = " & VendorId.ToString & " AND UserId IN ( " & ToIdList(String.Join(",", UsersId)) & ")"
            command.CommandText = sqlCom
            command.ExecuteNonQuery()
        End If
        Return True
    End Function
    ''' <summary>
    ''' A narrower update that always runs in its own transaction. It rewrites the core and contact
    ''' columns, sets GlobalID only in one case, and then replaces every tblVendorAndVendorTypes row
    ''' for the vendor with the given list. It returns True on success, and failures are rolled back
    ''' and rethrown.
    ''' </summary>
    Public Function UpdateVendor(ByRef Id As Integer, _
                             ByVal Code As String, _
                             ByVal Name As String, _
                             ByVal UserId As Integer, _
                             ByVal Address As String, _
                             ByVal City As String, _
                             ByVal StateId As String, _
                             ByVal ZipCode As String, _
                             ByVal Phone As String, _
                             ByVal Fax As String, _
                             ByVal DateCreated As String, _
                             ByVal TermsId As Integer, _
                             ByVal CreditLimit As Single, _
                             ByVal TaxId As String, _
                             ByVal VendorTypeId As Integer, _
                             ByVal Comments As String, _
                             ByVal ContactName1 As String, _
                             ByVal ContactJobTitle1 As String, _
                             ByVal ContactPhone1 As String, _
                             ByVal ContactMobile1 As String, _
                             ByVal ContactFax1 As String, _
                             ByVal ContactHomePhone1 As String, _
                             ByVal ContactEmail1 As String, _
                             ByVal ContactComments1 As String, _
                             ByVal ContactName2 As String, _
                             ByVal ContactJobTitle2 As String, _
                             ByVal ContactPhone2 As String, _
                             ByVal ContactMobile2 As String, _
                             ByVal ContactFax2 As String, _
                             ByVal ContactHomePhone2 As String, _
                             ByVal ContactEmail2 As String, _
                             ByVal ContactComments2 As String, _
                             ByVal ModifiedBy As String, _
                             ByVal FarmProductsProvider As Integer, _
                             ByVal GlobalEntity As Boolean, _
                             ByVal GlobalID As String, _
                             ByVal VendorTypes As List(Of Integer), _
                             ByVal IsPartner As Integer) As Boolean

        Dim strSQL As String
        Dim UserIDField As String
        Dim conTrans As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.ConnString)
        Dim CommandTrans As SqlClient.SqlCommand = New SqlClient.SqlCommand
        If UserId = -1 Then
            UserIDField = "NULL"
        Else
            UserIDField = UserId.ToString
        End If
        If StateId = "-1" Then
            StateId = "NULL"
        Else
            StateId = "'" + StateId.Replace("'", "`") + "'"
        End If

        'comillas
        Me.FormatToSQL(Code)
        ' As in the list-based insert, these calls, including the one for Code above, produce
        ' literals or NULL. City is written as text and ModifiedBy is spliced in without quotes.
        Me.FormatToSQL(Name)
        Me.FormatToSQL(DateCreated)
        Me.FormatToSQL(TaxId)
        Me.FormatToSQL(Address)
        Me.FormatToSQL(City)
        Me.FormatToSQL(ZipCode)
        Me.FormatToSQL(Phone)
        Me.FormatToSQL(Fax)
        Me.FormatToSQL(Comments)

        Me.FormatToSQL(ContactName1)
        Me.FormatToSQL(ContactJobTitle1)
        Me.FormatToSQL(ContactPhone1)
        Me.FormatToSQL(ContactMobile1)
        Me.FormatToSQL(ContactFax1)
        Me.FormatToSQL(ContactHomePhone1)
        Me.FormatToSQL(ContactEmail1)
        Me.FormatToSQL(ContactComments1)

        Me.FormatToSQL(ContactName2)
        Me.FormatToSQL(ContactJobTitle2)
        Me.FormatToSQL(ContactPhone2)
        Me.FormatToSQL(ContactMobile2)
        Me.FormatToSQL(ContactFax2)
        Me.FormatToSQL(ContactHomePhone2)
        Me.FormatToSQL(ContactEmail2)
        Me.FormatToSQL(ContactComments2)

        Me.FormatToSQL(ModifiedBy)

        ' The connection and transaction are opened before the Try, so a failure to connect
        ' reaches the caller without passing through the rollback code.
        conTrans.Open()
        Dim tran As SqlClient.SqlTransaction = conTrans.BeginTransaction
        CommandTrans.Connection = conTrans
        CommandTrans.Transaction = tran
        CommandTrans.CommandType = CommandType.Text

        Try


            strSQL = "UPDATE tblVendors SET "
            strSQL = strSQL & "Code = " & Code
            strSQL = strSQL & ", Name = " & Name
            strSQL = strSQL & ", TaxId = " & TaxId
            strSQL = strSQL & ", UserId = " & UserIDField
            strSQL = strSQL & ", Address = " & Address
            strSQL = strSQL & ", City = " & City
            strSQL = strSQL & ", StateId = " & StateId
            strSQL = strSQL & ", ZipCode = " & ZipCode
            strSQL = strSQL & ", Phone = " & Phone
            strSQL = strSQL & ", Fax = " & Fax
            strSQL = strSQL & ", CreditLimit = " & CreditLimit.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL = strSQL & ", TermsId = " & TermsId.ToString
            strSQL = strSQL & ", Comments = " & Comments
            strSQL = strSQL & ", VendorTypeId = " & VendorTypeId.ToString
            strSQL = strSQL & ", FarmProductsProvider = " & FarmProductsProvider.ToString
            strSQL = strSQL & ", IsPartner= " & IsPartner.ToString

            ' GlobalID is touched only when the caller passes an empty GlobalID. In that case
            ' GlobalEntity decides between a new NEWID() value and NULL. When a GlobalID is
            ' passed, the column is left out of the SET list, so an existing global id is never
            ' regenerated or cleared by this method.
            If GlobalID = "" Then
                'Changes the globalID only if the previuos value in the table was null and now there is change
                If GlobalEntity Then
                    strSQL = strSQL & ", GlobalID = NEWID()"
                Else
                    strSQL = strSQL & ", GlobalID = NULL"
                End If
            End If

            strSQL = strSQL & ", ContactName1 = " & ContactName1
            strSQL = strSQL & ", ContactJobTitle1 = " & ContactJobTitle1
            strSQL = strSQL & ", ContactPhone1 = " & ContactPhone1
            strSQL = strSQL & ", ContactMobile1 = " & ContactMobile1
            strSQL = strSQL & ", ContactFax1 = " & ContactFax1

            strSQL = strSQL & ", ContactHomePhone1 = " & ContactHomePhone1
            strSQL = strSQL & ", ContactEmail1 = " & ContactEmail1
            strSQL = strSQL & ", ContactComments1 = " & ContactComments1

            strSQL = strSQL & ", ContactName2 = " & ContactName2
            strSQL = strSQL & ", ContactJobTitle2 = " & ContactJobTitle2
            strSQL = strSQL & ", ContactPhone2 = " & ContactPhone2
            strSQL = strSQL & ", ContactMobile2 = " & ContactMobile2
            strSQL = strSQL & ", ContactFax2 = " & ContactFax2

            strSQL = strSQL & ", ContactHomePhone2 = " & ContactHomePhone2
            strSQL = strSQL & ", ContactEmail2 = " & ContactEmail2
            strSQL = strSQL & ", ContactComments2 = " & ContactComments2

            strSQL = strSQL & ", DateModified = GETDATE()"
            strSQL = strSQL & ", ModifiedBy = " & ModifiedBy

            strSQL = strSQL & " WHERE VendorId = " & Id.ToString

            CommandTrans.CommandText = strSQL
            CommandTrans.ExecuteNonQuery()
            ' Vendor types are replaced wholesale: all existing rows are deleted, then each entry
            ' is inserted. As in the insert overload, the loop reuses VendorTypeId, which has
            ' already been written to the vendor row by this point.
            strSQL = "DELETE FROM tblVendorAndVendorTypes WHERE VendorId = " & Id.ToString
            CommandTrans.CommandText = strSQL
            CommandTrans.ExecuteNonQuery()

            For Each VendorTypeId In VendorTypes
                strSQL = " INSERT INTO  tblVendorAndVendorTypes (VendorId,VendorTypeId) VALUES ("
                strSQL = strSQL & Id.ToString & ","
                strSQL = strSQL & VendorTypeId.ToString & ")"
                CommandTrans.CommandText = strSQL
                CommandTrans.ExecuteNonQuery()
            Next


            tran.Commit()
            Return (True)
        Catch ex As Exception
            tran.Rollback()
            Throw ex

        Finally
            conTrans.Close()
            tran.Dispose()
            CommandTrans.Dispose()
            conTrans.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the vendor through the DeleteVendorById procedure on a fresh connection. Any
    ''' exception, including a failure to connect, is swallowed and reported as False. True means
    ''' only that the procedure ran without raising an error.
    ''' </summary>
    Public Function DeleteVendor(ByVal Id As Integer) As Boolean
        Try
            Using con As New SqlClient.SqlConnection(Me.ConnString)
                Using cmd As New SqlClient.SqlCommand("[DeleteVendorById]", con)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@vendorId", Id)

                    'Open the connection if closed
                    If cmd.Connection.State = ConnectionState.Closed Then
                        cmd.Connection.Open()
                    End If

                    cmd.ExecuteNonQuery()
                    Return True
                End Using

            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when at least one tblFlowerOrders row refers to the vendor, and False when none
    ''' does or when anything fails. The count is read through the inherited GetDataTable.
    ''' </summary>
    Public Function SearchVendorsInOrders(ByVal Id As Integer) As Boolean
        Dim strSQL As String
        Dim conTrans As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.ConnString)
        Dim CommandTrans As SqlClient.SqlCommand = New SqlClient.SqlCommand

        Try
            conTrans.Open()
            CommandTrans.Connection = conTrans
            CommandTrans.CommandType = CommandType.Text
            strSQL = "select count(VendorId) from tblFlowerOrders where VendorId  =" & Id.ToString
            Dim dtAux As DataTable = GetDataTable(strSQL)

            ' ItemArray(0) is an Object, so the >= 1 comparison is resolved at run time. COUNT
            ' always returns a number, so the value is never NULL.
            If dtAux.Rows(0).ItemArray(0) >= 1 Then
                Return (True)
            Else
                Return (False)
            End If
        Catch ex As Exception
            Return (False)
        Finally
            conTrans.Close()
            CommandTrans.Dispose()
            conTrans.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get all purchase providers
    ''' </summary>
    ''' <param name="CompanyId">Actual company identifier</param>
    ''' <returns>Vendor with all intermediate vendors</returns>
    Public Function GetFarmProductsProviders(ByVal CompanyId As Integer) As DataTable
        ' Returns only vendors in the company flagged FarmProductsProvider = 1, together with
        ' their TransitDays, sorted by name.
        Dim strSQL As String = "SELECT VendorId, Name, TransitDays FROM tblVendors "
        strSQL = strSQL & "WHERE CompanyId = " & CompanyId.ToString
        strSQL = strSQL & " AND FarmProductsProvider = 1"
        strSQL = strSQL & " ORDER BY Name"
        Return (Me.GetDataTable(strSQL))
    End Function

    ''' <summary>
    ''' Get all purchase providers
    ''' </summary>
    ''' <param name="CompanyId">Actual company identifier</param>
    ''' <returns>Vendor with all intermediate vendors</returns>
    Public Function GetFarmProductsProvidersByCompany(ByVal CompanyId As Integer) As DataTable
        ' Unlike GetFarmProductsProviders, this ignores the FarmProductsProvider flag and filters
        ' on VendorTypeId 0 (flowers) and IsPartner 0.
        Dim strSQL As String = "SELECT VendorId, Name FROM tblVendors "
        strSQL = strSQL & " WHERE CompanyId = " & CompanyId.ToString
        strSQL = strSQL & " AND IsPartner = 0"
        strSQL = strSQL & " AND VendorTypeId = 0"
        strSQL = strSQL & " ORDER BY Name"
        Return (Me.GetDataTable(strSQL))
    End Function

    ''' <summary>
    ''' Gets the list of vendors of a specific type
    ''' </summary>
    ''' <param name="CompanyId">Actual company to ask for vendors</param>
    ''' <param name="VendorType">Vendor type to filter vendors</param>
    ''' <returns>List of vendors as data table</returns>
    Public Overloads Function GetVendors(ByVal CompanyId As Integer, _
                                         ByVal VendorType As VendorTypes, _
                                         Optional ByVal UserId As Integer = -1) As DataTable
        ' UserId -1, the default, returns every vendor of the type in the company. Any other value
        ' adds an inner join to tblVendorsUsers, so only vendors linked to that user come back.
        ' The LEFT JOIN to qryCities keeps vendors without a CityId, with null city columns.
        Dim strSQL As String = "SELECT tblVendors.VendorId, Name, Code, qryCities.Country, qryCities.City,qryCities.CityId, TransitDays, MarketPlace, FOBLocationId, CarrierId, IsPartner "
        strSQL &= "FROM tblVendors "
        strSQL &= If(UserId <> -1, " INNER JOIN tblVendorsUsers ON tblVendorsUsers.VendorId = tblVendors.VendorId ", String.Empty)
        strSQL &= "LEFT JOIN qryCities ON tblVendors.CityId = qryCities.CityId "
        strSQL = strSQL & "WHERE CompanyId = " & CompanyId.ToString
        strSQL &= If(UserId <> -1, String.Format(" AND tblVendorsUsers.UserId = {0} ", UserId.ToString), String.Empty)
        strSQL = strSQL & " AND VendorTypeId = " & CType(VendorType, Integer).ToString
        strSQL = strSQL & " ORDER BY Name"
        Return (Me.GetDataTable(strSQL))
    End Function
    ''' <summary>
    ''' Same company and type filter over all tblVendors columns, sorted through OrderByClause; for
    ''' example, SortBy "Name" with SortMode "ASC" gives ORDER BY [Name] ASC.
    ''' </summary>
    Public Overloads Function GetVendors(ByVal CompanyId As Integer, _
                                         ByVal VendorType As VendorTypes, _
                                         ByVal SortBy As String, _
                                         ByVal SortMode As String) As DataTable
        Dim dt As DataTable
        Dim strSQL As String = "SELECT * FROM tblVendors WHERE CompanyId = " & CompanyId.ToString
        strSQL = strSQL & " AND VendorTypeId = " & CType(VendorType, Integer).ToString
        strSQL = strSQL & OrderByClause(SortBy, SortMode)
        dt = Me.GetDataTable(strSQL)
        Return (dt)
    End Function

    ''' <summary>
    ''' Adds an optional name filter. A non-empty Name matches anywhere in the vendor name, with
    ''' apostrophes doubled, while % and _ typed by the user still act as LIKE wildcards.
    ''' </summary>
    Public Overloads Function GetVendors(ByVal CompanyId As Integer, _
                                         ByVal Name As String, _
                                         ByVal VendorType As VendorTypes, _
                                         ByVal SortBy As String, _
                                         ByVal SortMode As String) As DataTable
        Dim dt As DataTable
        Dim strSQL As String = "SELECT * FROM tblVendors WHERE CompanyId = " & CompanyId.ToString
        strSQL = strSQL & " AND VendorTypeId = " & CType(VendorType, Integer).ToString
        If Name <> "" Then
            strSQL = strSQL & " AND Name LIKE '%" & Replace(Name, "'", "''") & "%' "
        End If
        strSQL = strSQL & OrderByClause(SortBy, SortMode)
        dt = Me.GetDataTable(strSQL)
        Return (dt)
    End Function
    ''' <summary>
    ''' Returns every vendor of the company regardless of type, sorted by name.
    ''' </summary>
    Public Overloads Function GetVendors(ByVal CompanyId As Integer) As DataTable
        Dim strSQL As String = "SELECT * FROM tblVendors "
        strSQL = strSQL & " WHERE CompanyId = " & CompanyId.ToString
        strSQL = strSQL & " ORDER BY Name"
        Return (Me.GetDataTable(strSQL))
    End Function

    ''' <summary>
    ''' Returns the vendor of the payable whose POId equals PONumber. It returns -1 when there is no
    ''' such row, because Rows(0) fails and the Catch handles it, or when that row's VendorId is
    ''' NULL. If several rows match, whichever the server returns first is used.
    ''' </summary>
    Public Function GetVendorFromAccountPayable(ByVal PONumber As Integer) As Integer
        Dim strSQL As String = ""
        Dim dt As DataTable
        Dim VendorId As Integer = -1
        strSQL = " SELECT VendorId FROM tblAccountsPayables WHERE POId = " & PONumber.ToString
        dt = Me.GetDataTable(strSQL)
        Try
            If Not dt.Rows(0)("VendorId") Is DBNull.Value Then
                VendorId = CType(dt.Rows(0)("VendorId"), Integer)
            End If
        Catch ex As Exception
            VendorId = -1
        End Try
        Return (VendorId)
    End Function

    ''' <summary>
    ''' Gets specific vendor information
    ''' </summary>
    ''' <param name="Id">Specific vendorId</param>
    ''' <returns>Vendor information</returns>
    Public Function GetVendor(ByVal Id As Integer) As DataTable
        Dim dt As DataTable
        ' Reads from qryVendors rather than tblVendors. An unknown id gives an empty table.
        Dim strSQL As String = "SELECT * FROM qryVendors WHERE VendorId = " & Id.ToString
        dt = Me.GetDataTable(strSQL)
        Return (dt)
    End Function

    ''' <summary>
    ''' Get vendors types
    ''' </summary>
    Public Function GetVendorTypes() As DataTable
        Dim dt As DataTable
        Dim strSQL As String = "SELECT * FROM tblVendorTypes "
        dt = Me.GetDataTable(strSQL)
        Return (dt)

    End Function

    ''' <summary>
    ''' Gets specific vendor information
    ''' </summary>
    ''' <param name="VendorId">Specific vendorId</param>
    ''' <returns>Vendor information</returns>
    Public Function GetVendorAndVendorTypes(ByVal VendorId As Integer) As DataTable
        Dim dt As DataTable
        ' Lists the type ids and names linked to the vendor in tblVendorAndVendorTypes, the rows
        ' written by the list-based InsertVendor and UpdateVendor overloads.
        Dim strSQL As String = " SELECT tblVendorTypes.VendorTypeId, tblVendorTypes.Name"
        strSQL &= " FROM tblVendorAndVendorTypes INNER JOIN tblVendorTypes ON"
        strSQL &= " tblVendorAndVendorTypes.VendorTypeId = tblVendorTypes.VendorTypeId "
        strSQL = strSQL & " WHERE tblVendorAndVendorTypes.VendorId = " & VendorId.ToString
        dt = Me.GetDataTable(strSQL)
        Return (dt)
    End Function


    ''' <summary>
    ''' Writes the xml file with the list of vendors
    ''' </summary>
    ''' <param name="CompanyId">Company to filter the list of vendors</param>
    ''' <param name="Path">Path to write the xml file</param>
    ''' <param name="VendorType">Type of vendors</param>
    Public Sub WriteXMLVendors(ByVal CompanyId As Integer, ByVal Path As String, ByVal Type As VendorTypes)
        ' Exports one company's vendors of a single type to an XML file under Path & "/General/",
        ' using a different file name per type. FileMode.Create overwrites any existing file. A
        ' Type outside the three VendorTypes members leaves path2 unset, and the FileStream
        ' constructor then throws.
        Dim stream As System.IO.FileStream
        Dim strSQL As Object, path2 As String
        Dim ds As DataSet
        Dim conng As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.ConnString)
        Dim daENGLISH As SqlClient.SqlDataAdapter
        strSQL = "SELECT VendorId, Name FROM tblVendors"
        strSQL += " WHERE CompanyId = " & CompanyId.ToString
        Select Case Type
            Case VendorTypes.flowers
                path2 = Path & "/General/FlowerVendors.xml"
                strSQL += " AND VendorTypeId = " & CType(VendorTypes.flowers, Integer).ToString
                strSQL += " ORDER BY Name"
            Case VendorTypes.hardgoods
                path2 = Path & "/General/HardgoodVendors.xml"
                strSQL += " AND VendorTypeId = " & CType(VendorTypes.hardgoods, Integer).ToString
                strSQL += " ORDER BY Name"
            Case VendorTypes.others
                path2 = Path & "/General/Vendors.xml"
                strSQL += " AND VendorTypeId = " & CType(VendorTypes.others, Integer).ToString
                strSQL += " ORDER BY Name"
        End Select
        ' SqlDataAdapter.Fill opens and closes conng itself, so no explicit Open is needed. The
        ' DataSet table is named tblVendors, and that name becomes the row element name in the
        ' written XML.
        daENGLISH = New SqlClient.SqlDataAdapter(strSQL, conng)
        ds = New DataSet
        daENGLISH.Fill(ds, "tblVendors")
        stream = New System.IO.FileStream(path2, System.IO.FileMode.Create, System.IO.FileAccess.Write)
        ds.WriteXml(stream)
        stream.Close()
        ds.Dispose()
    End Sub

    ''' <summary>
    ''' Returns every provider row from the view, sorted by Vendor and then VendorTypeId.
    ''' </summary>
    Public Function GetProductsAndServicesProviders() As DataTable
        Dim strSQL As String = ""
        strSQL = "SELECT * FROM qryProductsAndServicesProviders"
        strSQL += " ORDER BY Vendor, VendorTypeId ASC"
        Return (Me.GetDataTable(strSQL))
    End Function

    ''' <summary>
    ''' All skips the type filter. Any other member filters by its numeric value; for example,
    ''' Carrier filters on VendorTypeId = 100.
    ''' </summary>
    Public Function GetProductsAndServicesProviders(ByVal ProductsAndServiceProvidersType As ProductsAndServicesProviderType) As DataTable
        Dim strSQL As String = ""
        strSQL = "SELECT * FROM qryProductsAndServicesProviders"
        If Not ProductsAndServiceProvidersType = ProductsAndServicesProviderType.All Then
            strSQL = strSQL & " WHERE VendorTypeId = " & CInt(ProductsAndServiceProvidersType)
        End If
        strSQL += " ORDER BY Vendor, VendorTypeId ASC"
        Return (Me.GetDataTable(strSQL))
    End Function
    ''' <summary>
    ''' Returns only vendors of type Airway and other
    ''' </summary>
    Public Function GetVendorAndCarriersOnlyAirwayAndOther() As DataTable
        ' Combines two queries with UNION ALL. The first returns providers linked to transport
        ' service 1 whose BusinessType is not 'Vendor'; the second returns every provider whose
        ' type is not 100 (Carrier). UNION ALL keeps duplicates, so a row meeting both conditions
        ' appears twice, and the closing ORDER BY sorts the combined result.
        Dim strSQL As String = ""
        strSQL = " SELECT  qps.* FROM  qryProductsAndServicesProviders qps INNER JOIN"
        strSQL &= " tblCarriersAndTransportServices cs on  cs.carrierid = qps.vendorid "
        strSQL &= " AND cs.TransportServiceId = 1 AND qps.BusinessType <> 'Vendor'"
        strSQL &= " UNION ALL"
        strSQL &= " SELECT qps.* FROM  qryProductsAndServicesProviders qps "
        strSQL &= " WHERE(vendortypeid <> 100)"

        strSQL += " ORDER BY Vendor, VendorTypeId ASC"
        Return (Me.GetDataTable(strSQL))
    End Function
    ''' <summary>
    ''' Same as the type overload but narrowed to one VendorId, with All again meaning no type
    ''' filter.
    ''' </summary>
    Public Function GetProductsAndServicesProviders(ByVal VendorId As Integer, ByVal ProductsAndServiceProvidersType As ProductsAndServicesProviderType) As DataTable
        Dim strSQL As String = ""
        strSQL = "SELECT * FROM qryProductsAndServicesProviders"
        strSQL = strSQL & " WHERE VendorId = " & VendorId.ToString
        If Not ProductsAndServiceProvidersType = ProductsAndServicesProviderType.All Then
            strSQL = strSQL & " AND VendorTypeId = " & ProductsAndServiceProvidersType
        End If
        strSQL += " ORDER BY Vendor, VendorTypeId ASC"
        Return (Me.GetDataTable(strSQL))
    End Function
    ''' <summary>
    ''' Runs the same query as the parameterless GetProductsAndServicesProviders.
    ''' </summary>
    Public Function GetAllProductsAndServicesProviders() As DataTable
        Dim strSQL As String = ""
        strSQL = "SELECT * FROM qryProductsAndServicesProviders"
        strSQL += " ORDER BY Vendor, VendorTypeId ASC"
        Return (Me.GetDataTable(strSQL))
    End Function
    ''' <summary>
    ''' Builds an Address from the vendor's tblVendors row. It returns Nothing when the id does not
    ''' exist. NULL columns become "", Mobile and TollFree are always "", and Name is read without a
    ''' null check.
    ''' </summary>
    Public Function GetVendorAddress(ByVal VendorId As Integer) As DataManagerCompanies.Address
        Dim strSQL As String
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim StateCode As String
        Dim Address As New DataManagerCompanies.Address

        strSQL = "SELECT * FROM tblVendors WHERE VendorId = " & VendorId.ToString
        dt = Me.GetDataTable(strSQL)
        If dt.Rows.Count = 0 Then
            Return Nothing
        End If
        dr = dt.Rows(0)
        With Address
            .Name = CStr(dr("Name")).Trim
            .Mobile = ""
            .TollFree = ""
            If Not dr("Address") Is DBNull.Value Then
                .Street = CStr(dr("Address")).Trim
            Else
                .Street = ""
            End If
            If Not dr("City") Is DBNull.Value Then
                .City = CStr(dr("City")).Trim
            Else
                .City = ""
            End If
            If Not dr("State") Is DBNull.Value Then
                .State = CStr(dr("State")).Trim
            Else
                .State = ""
            End If
            If Not dr("ZipCode") Is DBNull.Value Then
                .ZipCode = CStr(dr("ZipCode")).Trim
            Else
                .ZipCode = ""
            End If

            If Not dr("Phone") Is DBNull.Value Then
                .Phone = CStr(dr("Phone")).Trim
            Else
                .Phone = ""
            End If

            If Not dr("Fax") Is DBNull.Value Then
                .Fax = CStr(dr("Fax")).Trim
            Else
                .Fax = ""

            End If


            ' The state name is passed to LIKE without wildcards, so it acts as an equality match
            ' unless the name itself holds % or _. If GetScalar gives Nothing, StateCode is set to
            ' "".
            StateCode = Me.GetScalar("SELECT Code FROM tblStates WHERE Name LIKE '" & Replace(.State, "'", "''") & "'")
            If Not StateCode Is Nothing Then
                .StateCode = StateCode.ToString
            Else
                .StateCode = ""
            End If
        End With

        Return (Address)
    End Function

    Public Function GetAllVendors(ByVal sortBy As String, ByVal sortMode As String) As DataTable
        ' Lists every vendor/type pair from qryVendorAndVendorTypes across all companies, sorted
        ' through OrderByClause.
        Dim strSQL As String = " SELECT * FROM qryVendorAndVendorTypes"
        strSQL = strSQL & OrderByClause(sortBy, sortMode)
        Return Me.GetDataTable(strSQL)
    End Function

    Public Function GetVendorsPartners(ByVal IsPartner As Integer) As DataTable
        ' Has no company filter, so it returns partners, or non-partners, from every company,
        ' sorted by name.
        Dim strSQL As String = " SELECT * FROM tblVendors"
        strSQL = strSQL & " WHERE IsPartner = " & IsPartner.ToString
        strSQL = strSQL & " ORDER BY Name "
        Return Me.GetDataTable(strSQL)
    End Function

    Public Function GetVendorsBySearchText(ByVal searchText As String, ByVal sortBy As String, ByVal sortMode As String) As DataTable
        ' Matches searchText anywhere in Code or Name, with apostrophes doubled. An empty
        ' searchText becomes LIKE '%%' and matches every row with non-null values.
        Dim strSQL As String = " SELECT * FROM qryVendorAndVendorTypes"
        strSQL += " WHERE "
        strSQL += "("
        strSQL = strSQL & "Code LIKE '%" & Replace(searchText, "'", "''") & "%' OR "
        strSQL = strSQL & "Name LIKE '%" & Replace(searchText, "'", "''") & "%' "
        strSQL += ")"
        strSQL = strSQL & OrderByClause(sortBy, sortMode)
        Return Me.GetDataTable(strSQL)
    End Function

    Public Function GetVendorsByVendorType(ByVal CompanyId As Integer, ByVal VendorTypeId As Integer, ByVal SortBy As String, ByVal SortMode As String)
        ' The type is filtered in the view, and the company is checked through a subquery on
        ' tblVendors. No return type is declared, so the DataTable is returned as Object.
        Dim strSQL As String = " SELECT * FROM qryVendorAndVendorTypes"
        strSQL += " WHERE VendorTypeId = " & VendorTypeId.ToString
        strSQL += " AND VendorId IN (SELECT VendorId FROM tblVendors WHERE CompanyId = " & CompanyId.ToString & ")"
        strSQL = strSQL & OrderByClause(SortBy, SortMode)
        Return (Me.GetDataTable(strSQL))
    End Function
    Public Function GetVendorName(ByVal VendorId As Integer) As String
        ' Returns the vendor's name, or "" on any failure.
        Dim conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.ConnString)
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim strSQL As String
        Dim OutPutValue As String = ""
        Try
            conn.Open()
            command.Connection = conn
            command.CommandType = CommandType.Text
            strSQL = "SELECT Name FROM tblVendors WHERE VendorId = " & VendorId.ToString
            command.CommandText = strSQL
            ' When no row matches, ExecuteScalar returns Nothing and .ToString throws, which the
            ' Catch turns into "". A NULL name comes back as DBNull, whose ToString is also "".
            OutPutValue = command.ExecuteScalar.ToString
        Catch ex As Exception
            OutPutValue = ""
        Finally
            conn.Close()
            command.Dispose()
            conn.Dispose()
        End Try
        Return (OutPutValue)
    End Function

    Public Function GetVendorsCodes(ByVal VendorId As Integer) As DataTable
        Dim strSQL As String
        Dim dt As DataTable
        ' Produces one row per code type, with the vendor's code filled in where it has one. The
        ' WHERE on tblVendorCodes.VendorId after the LEFT JOIN keeps only code types the vendor
        ' has a code for. The second query lists every code type, and any type missing from the
        ' first result is added below. For example, with types 1, 2 and 3 and a code only for 2,
        ' the result is type 2 with its code, followed by types 1 and 3 in name order.
        strSQL = " SELECT dbo.tblCodeTypes.Name AS Type, dbo.tblStandards.Name AS Standard, dbo.tblVendorCodes.Code, dbo.tblCodeTypes.CodeTypeId ," &
            " dbo.tblStandards.Code AS StandardCode,dbo.tblCodeTypes.Code as CodeType " &
            " FROM  dbo.tblCodeTypes INNER JOIN " &
            " dbo.tblStandards ON dbo.tblCodeTypes.StandardId = dbo.tblStandards.StandardId LEFT OUTER JOIN " &
            " dbo.tblVendorCodes ON dbo.tblCodeTypes.CodeTypeId = dbo.tblVendorCodes.CodeTypeId " &
            " WHERE dbo.tblVendorCodes.VendorId  = " & VendorId.ToString & " ORDER BY CodeType asc"


        dt = Me.GetDataTable(strSQL)
        strSQL = " SELECT     dbo.tblCodeTypes.Name AS Type, " &
                " dbo.tblStandards.Name AS Standard, " &
                " dbo.tblCodeTypes.CodeTypeId, " &
                " dbo.tblStandards.Code AS StandardCode, " &
                " dbo.tblCodeTypes.Code as CodeType " &
                " FROM  dbo.tblCodeTypes INNER JOIN" &
                " dbo.tblStandards ON dbo.tblCodeTypes.StandardId = dbo.tblStandards.StandardId " &
                " order by type asc"
        Dim dtAux As DataTable = Me.GetDataTable(strSQL)

        For Each dr As DataRow In dtAux.Rows
            ' DataTable.Select checks by CodeTypeId whether the first result already holds this
            ' type. ImportRow copies columns by name, so an imported row's Code column stays
            ' DBNull.
            If dt.Select("CodeTypeId = " & dr("CodeTypeId").ToString).Length = 0 Then
                dt.ImportRow(dr)
            End If

        Next
        Return (dt)
    End Function

#Region "Vendors & Users"
    ''' <summary>
    ''' Returns users of the given role in the company. When VendorId is not -1, users already
    ''' linked to that vendor are left out, leaving the ones still open for assignment. The ORDER BY
    ''' is appended only when SortBy is non-empty.
    ''' </summary>
    Public Function GetVendorUsersAviable(ByVal Vendor_Role As String, ByVal CompanyId As Integer, ByVal VendorId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String
        Dim dt As New DataTable
        strSQL = "SELECT * FROM qryUsers WHERE UserGroupRole='" & Replace(Vendor_Role, "'", "''") & "' AND CompanyId = " & CompanyId.ToString

        If Not VendorId = -1 Then
            strSQL = strSQL & " AND UserId NOT IN (SELECT UserId FROM tblVendorsUsers WHERE VendorId = " & VendorId.ToString & ")"
        End If

        If SortBy <> "" Then
            strSQL = strSQL & OrderByClause(SortBy, SortMode)
        End If
        dt = Me.GetDataTable(strSQL)
        Return (dt)
    End Function

    ''' <summary>
    ''' Joins the vendor's links to users and their groups. The LEFT JOIN on both UserGroupId and
    ''' CompanyId keeps users whose group has no match, with null group columns.
    ''' </summary>
    Public Function GetVendorUsers(ByVal VendorId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String
        Dim dt As New DataTable
        strSQL = "SELECT tblVendorsUsers.VendorId, tblVendorsUsers.UserId, qryVendors.Name AS Vendor"
        strSQL &= ", tblUsers.Name AS CompleteName, tblUsers.UserGroupId, tblUserGroups.Name AS UserGroup, tblUsers.GlobalId"
        strSQL &= " FROM qryVendors INNER JOIN"
        strSQL &= " tblVendorsUsers ON qryVendors.VendorId = tblVendorsUsers.VendorId INNER JOIN"
        strSQL &= " tblUsers ON tblVendorsUsers.UserId = tblUsers.UserId LEFT OUTER JOIN"
        strSQL &= " tblUserGroups ON tblUsers.UserGroupId = tblUserGroups.UserGroupId AND tblUsers.CompanyId = tblUserGroups.CompanyId"
        strSQL = strSQL & " WHERE tblVendorsUsers.VendorId =" & VendorId.ToString

        If SortBy <> "" Then
            strSQL = strSQL & OrderByClause(SortBy, SortMode)
        End If
        dt = Me.GetDataTable(strSQL)
        Return (dt)
    End Function

    ''' <summary>
    ''' UserId arrives as text and is parsed with Integer.Parse, so a non-numeric value throws
    ''' FormatException. DISTINCT collapses duplicate link rows to one row per vendor.
    ''' </summary>
    Public Function GetVendorsAssignedToUser(ByVal UserId As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String
        strSQL = " SELECT DISTINCT TblVendors.VendorId,TblVendors.Name, tblVendors.cityId FROM TblVendors "
        strSQL &= " INNER JOIN TblVendorsUsers ON TblVendors.Vendorid = TblVendorsUsers.VendorId "
        strSQL = strSQL & " WHERE  TblVendorsUsers.UserId=" & Integer.Parse(UserId).ToString()
        If SortBy <> "" Then
            strSQL = strSQL & OrderByClause(SortBy, SortMode)
        End If
        Return Me.GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Returns the vendor's certifications with their names, aliases and the link ids from
    ''' tblVendorsCertifications.
    ''' </summary>
    Public Function GetVendorCertifications(ByVal VendorId As Integer) As DataTable
        Dim strSQL As String
        strSQL = " SELECT tblVendorsCertifications.VendorCertificationId, tblCertifications.CertificationId, tblCertifications.Name, tblCertifications.Alias "
        strSQL &= " FROM tblVendorsCertifications INNER JOIN"
        strSQL &= " tblCertifications ON tblVendorsCertifications.CertificationId = tblCertifications.CertificationId"
        strSQL = strSQL & " WHERE tblVendorsCertifications.VendorId = " & VendorId.ToString
        Return Me.GetDataTable(strSQL)
    End Function
    ''' <summary>
    ''' Validate the uniqueness of BusinessUnitId in all Vendors
    ''' </summary>
    ''' <returns>boolean</returns>
    Public Function ValidateUniqueBusinessUnit(ByVal BusinessUnitId As String, ByVal VendorId As Integer, ByRef Command As SqlClient.SqlCommand)
        ' Counts vendors other than VendorId that already use BusinessUnitId, on the caller's
        ' command, so it sees that transaction's uncommitted writes; it succeeds only when the
        ' count is 0. For example, a unit held by vendor 7 passes when vendor 7 is saved again but
        ' fails for vendor 9. The result is a Boolean returned as Object. CommandText is
        ' overwritten, and CommandType must already be Text.
        Dim Vendor As Integer
        Dim success As Boolean
        Dim strSQL As String = " SELECT COUNT(*) FROM tblVendors WHERE BusinessUnitId = " & DataManagerCommon.FormatSQLString(BusinessUnitId)
        strSQL &= " AND VendorId <> " & VendorId.ToString
        Command.CommandText = strSQL
        Vendor = Command.ExecuteScalar
        If Vendor = 0 Then
            success = True
        Else
            success = False
        End If
        Return (success)
    End Function

    Public Function GetVendorProductCategories(ByVal productCategoryId As Integer, ByVal searchText As String) As DataTable

        Dim strSQL As String

        ' productCategoryId -1 switches from an id lookup, which returns the category and its
        ' direct children through _Parentid, to a LIKE search on the category code. The LEFT JOINs
        ' keep categories without vendors, with null vendor columns, and otherwise give one row
        ' per vendor link.
        If Not productCategoryId = -1 Then
            strSQL = "SELECT tblProductCategories.ProductCategoryId, tblProductCategories.Code AS CodeProductCategory, tblProductCategories.Name AS ProductCategoryName, tblVendorProductCategories.VendorProductCategoryId, tblVendors.VendorId, tblVendors.Code AS CodeVendor, tblVendorProductCategories.PreferenceOrder "
            strSQL += "FROM tblProductCategories LEFT JOIN tblVendorProductCategories ON tblProductCategories.ProductCategoryId = tblVendorProductCategories.ProductCategoryId "
            strSQL += "LEFT JOIN tblVendors ON tblVendorProductCategories.VendorId = tblVendors.VendorId "
            strSQL += "WHERE tblProductCategories.ProductCategoryId = " & productCategoryId.ToString & " OR tblProductCategories._Parentid = " & productCategoryId.ToString
        Else
            strSQL = "SELECT tblProductCategories.ProductCategoryId, tblProductCategories.Code AS CodeProductCategory, tblProductCategories.Name AS ProductCategoryName, tblVendorProductCategories.VendorProductCategoryId, tblVendors.VendorId, tblVendors.Code AS CodeVendor, tblVendorProductCategories.PreferenceOrder "
            strSQL += "FROM tblProductCategories LEFT JOIN tblVendorProductCategories ON tblProductCategories.ProductCategoryId = tblVendorProductCategories.ProductCategoryId "
            strSQL += "LEFT JOIN tblVendors ON tblVendorProductCategories.VendorId = tblVendors.VendorId "
            strSQL += "WHERE tblProductCategories.Code LIKE '%" & Replace(searchText, "'", "''") & "%'"
        End If


        Return Me.GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Adds links without deleting existing ones, unlike the user handling in InsertVendor and
    ''' UpdateVendor. Ids go through ToIdList, and only ids present in tblUsers are inserted.
    ''' CreatedBy is a raw value quoted here, so it must not be pre-formatted. The command's
    ''' CommandType is set to Text first, which undoes any earlier stored-procedure setting.
    ''' </summary>
    Public Function InsertVendorUsers(ByVal VendorId As Integer, ByVal Users As String, ByVal CreatedBy As String, ByVal objCommand As SqlClient.SqlCommand) As Boolean
        Dim strSQL As String
        objCommand.CommandType = CommandType.Text
        'Inserts relations users for vendor
        If Not Users = "" Then
            strSQL = "INSERT INTO tblVendorsUsers "
            strSQL = strSQL & " SELECT " & VendorId.ToString & " AS VendorId, UserId, GETDATE(),'" & Replace(CreatedBy, "'", "''") & "' FROM tblUsers WHERE UserId IN (" & ToIdList(Users) & ")"
            objCommand.CommandText = strSQL
            objCommand.ExecuteNonQuery()
        End If
        Return (True)
    End Function

    ''' <summary>
    ''' Validate the global id of the business unit to update the new globalId generated in the web Classifeds site
    ''' </summary>
    Public Function SynchornizeVendorAndUsersForAzure(ByVal BusinessUnitId As String, ByVal dtUsersXML As String, ByVal UsersGlobalIdsToDelete As String) As List(Of SystemUsers)
        ' Rebuilds the users table from an XML string and runs the same global sync as the
        ' non-Azure paths of InsertVendor and UpdateVendor. The returned list has the type that
        ' UpdateVendor and ValidateVendorUsersForAzure take as SystemUsersList. DataTable.ReadXml
        ' cannot infer a schema, so the XML must carry one, such as the output of
        ' DataTable.WriteXml with XmlWriteMode.WriteSchema.
        Dim dtUsers As New DataTable
        Dim DMBGlobalUsers As DBManagerUsers = New DBManagerUsers(Me.GlobalConnString, "")
        Dim DMBGlobalVendor As DBManagerVendors = New DBManagerVendors(Me.GlobalConnString)
        Dim NewSystemClient As BusinessEntities.SystemClient
        Dim xmlMStream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(dtUsersXML))
        NewSystemClient = DMBGlobalVendor.GetGlobalSystemClientByBusinessUnitId(BusinessUnitId)
        dtUsers.ReadXml(xmlMStream)

        Return DMBGlobalUsers.SynchornizeVendorAndUsers(dtUsers, NewSystemClient, UsersGlobalIdsToDelete)
    End Function

    ''' <summary>
    ''' Repeats the business unit step of UpdateVendor's Azure branch: it validates and writes
    ''' BusinessUnitId, then copies each global user id in SystemUsersList to the tblUsers row whose
    ''' UserName matches in dtUsers. An empty BusinessUnitId does nothing here, whereas UpdateVendor
    ''' clears the column. Users only has to be non-empty for the loop to run. With no return type
    ''' or Return, the result is always Nothing.
    ''' </summary>
    Public Function ValidateVendorUsersForAzure(ByVal BusinessUnitId As String, ByVal Id As Integer, ByVal dtUsers As DataTable, ByVal Users() As String, ByVal objCommand As SqlClient.SqlCommand, ByVal SystemUsersList As List(Of SystemUsers))
        Dim Success As Boolean
        Dim strSQL As String = ""
        Dim strGlobalUserIdDeleted As String = ""

        If Not BusinessUnitId = "" Then
            'update the business 
            Success = ValidateUniqueBusinessUnit(BusinessUnitId, Id, objCommand)
            If Success Then
                strSQL = " UPDATE tblVendors SET BusinessUnitId = " & DataManagerCommon.FormatSQLString(BusinessUnitId)
                strSQL = strSQL & " WHERE VendorId = " & Id.ToString
                objCommand.CommandText = strSQL
                objCommand.ExecuteNonQuery()
                If Not Users Is Nothing Then
                    Dim MyUsers As String = DataManagerGeneral.ArrayToString(Users, ",")
                    If MyUsers <> "" Then
                        If Not SystemUsersList Is Nothing Then
                            If SystemUsersList.Count > 0 Then
                                For Each GlobalUserId In SystemUsersList
                                    Dim DrAux() As DataRow = dtUsers.Select("UserName = '" & GlobalUserId.UserName.ToString.Replace("'", "''") & "'")
                                    If DrAux.Count > 0 Then
                                        strSQL = " UPDATE tblUsers SET GlobalId = " & DataManagerCommon.FormatSQLString(GlobalUserId.UserId)
                                        strSQL = strSQL & " WHERE UserId = " & DataManagerCommon.FormatSQLString(DrAux(0).Item("UserId"))
                                        objCommand.CommandText = strSQL
                                        objCommand.ExecuteNonQuery()
                                    End If

                                Next
                            End If
                        End If
                    End If
                End If
            Else
                Throw New Exception("Error BusinessUnit:" + BusinessUnitId.ToString + " Is defined in other vendor(s)")
            End If
        End If
    End Function

  ''' <summary>
  ''' Returns the flower farms linked to the vendor through tblVendorsFlowerFarms.
  ''' </summary>
  Public Function GetVendorsFlowerFarms(ByVal VendorId As Integer) As DataTable
        Dim strSQL As String
        Dim data As DataTable
        strSQL = "SELECT tblFlowerFarms.Code, tblFlowerFarms.Name, tblFlowerFarms.FlowerFarmId "
        strSQL &= "FROM tblVendorsFlowerFarms INNER JOIN tblFlowerFarms ON tblVendorsFlowerFarms.FlowerFarmId = tblFlowerFarms.FlowerFarmId "
        strSQL &= "WHERE VendorId = " & VendorId.ToString
        data = Me.GetDataTable(strSQL)
        Return (data)
    End Function

    ''' <summary>
    ''' Gets vendor PDF template format identifier
    ''' </summary>
    ''' <param name="VendorId">Actual vendor identifier</param>
    ''' <returns>Document format identifier</returns>
    Public Function GetVendorDocumentFormatId(ByVal VendorId As Integer) As Integer?
        ' Runs the same scalar query twice: a NULL value returns Nothing, and anything else is
        ' converted to Integer.
        Dim dt As New DataTable
        Dim strSQL As String
        strSQL = " SELECT PODocumentFormatId FROM tblVendors"
        strSQL = strSQL & " WHERE VendorId = " & VendorId.ToString
        If IsDBNull(Me.GetScalar(strSQL)) Then
            Return Nothing
        Else
            Return CType(Me.GetScalar(strSQL), Integer)
        End If
    End Function

    ''' <summary>
    ''' Get farm products providers
    ''' </summary>
    Public Function GetVendorsProductNeed()
        ' Unlike GetFarmProductsProviders, this has no company filter and returns its DataTable as
        ' Object.
        Dim strSQL As String
        strSQL = "SELECT VendorId , Name "
        strSQL &= "FROM tblVendors "
        strSQL &= "WHERE FarmProductsProvider = 1 Order By Name Asc"
        Return Me.GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Gets the business units for a specific vendor
    ''' </summary>
    ''' <param name="vendorId">The vendor identifier</param>
    ''' <returns>The business units for the specified vendor</returns>
    Public Function GetVendorsAndBusinessUnits(ByVal vendorId As Integer) As DataTable
        ' Fills a DataTable from the GetVendorsAndBusinessUnits procedure on a fresh connection.
        ' Returning from inside the Using blocks still closes the connection before the caller
        ' receives the table.
        Using Con As New SqlClient.SqlConnection(Me.ConnString)
            Using Da As New SqlClient.SqlDataAdapter()
                Using Cmd As New SqlClient.SqlCommand("[GetVendorsAndBusinessUnits]", Con)
                    Using Dt As New DataTable()
                        Cmd.CommandType = CommandType.StoredProcedure
                        Cmd.Parameters.AddWithValue("@vendorId", vendorId)
                        'Open the connection if closed
                        If Cmd.Connection.State = ConnectionState.Closed Then
                            Cmd.Connection.Open()
                        End If
                        Da.SelectCommand = Cmd
                        Da.Fill(Dt)
                        Return Dt
                    End Using

                End Using
            End Using
        End Using

    End Function

    Public Function GetBoxCodeAndHandling(ByVal vendorId As Integer) As DataTable
        ' Same pattern as GetVendorsAndBusinessUnits, here running the GetBoxCodeAndFreight
        ' procedure for the vendor.
        Using Con As New SqlClient.SqlConnection(Me.ConnString)
            Using Da As New SqlClient.SqlDataAdapter()
                Using Cmd As New SqlClient.SqlCommand("[GetBoxCodeAndFreight]", Con)
                    Using Dt As New DataTable()
                        Cmd.CommandType = CommandType.StoredProcedure
                        Cmd.Parameters.AddWithValue("@vendorId", vendorId)
                        'Open the connection if closed
                        If Cmd.Connection.State = ConnectionState.Closed Then
                            Cmd.Connection.Open()
                        End If
                        Da.SelectCommand = Cmd
                        Da.Fill(Dt)
                        Return Dt
                    End Using

                End Using
            End Using
        End Using

    End Function


#End Region
End Class

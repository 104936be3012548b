Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Tools
Imports JalriNo.Common.DataAccess.DBManagerCommon
Imports JalriNo.Common.BusinessEntities
Imports GalviNor.Core
Imports JalriNo.General.DataAccess
Imports JalriNo.Products.DataAccess

''' <summary>
''' Maps vendor, vendor-type, vendor–flower-farm and flower-farm records between SQL Server tables
''' and business entities, and adds a few single-column vendor lookups plus system-client and
''' business-unit lookups. Most public methods build their own SqlConnection from the inherited
''' connection string, run one command, turn rows into entities through the private Load functions,
''' and close everything in Finally. The flower-farm save path is the exception: the vendor-farm
''' savers open one transaction and hand one SqlCommand down through SaveFlowerFarm, the Shync
''' cleanup routines and the variety and contact savers, so every statement joins that transaction.
''' Throughout, an entity whose Id is -1 is inserted and any other Id is updated.
''' </summary>
Public Class DBManagerVendors
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' The string goes to the base constructor; every method below builds its connections from the
    ''' inherited ConnString, so one instance always works against one database.
    ''' </summary>
    Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

    ''' <summary>
    ''' Turns the row the reader is positioned on into a Vendor, so the caller must already have
    ''' called Read and got True. Columns are read by name, so any query feeding this must return
    ''' every column named here, which is why callers select * from tblVendors. State is resolved
    ''' through DBManagerGeneral while this reader is still open, one lookup per row.
    ''' </summary>
    Private Function LoadVendor(ByVal DataReader As IDataReader) As BusinessEntities.Vendor
        Dim oVendor As New BusinessEntities.Vendor
        ' A new DBManagerGeneral is built for every row, and it serves only the state lookup
        ' below.
        Dim oDBManagerGeneral As New DBManagerGeneral(ConnString)
        ' Plain ToString rather than a format helper, so a NULL GlobalID becomes an empty string;
        ' GetVendorExternal treats that as having no global id and falls back to the foreign-key
        ' pair.
        oVendor.GlobalID = DataReader("GlobalID").ToString
        oVendor.Id = FormatLoadEntitieInteger(DataReader("VendorId"))
        oVendor.Name = FormatLoadEntitieString(DataReader("Name"))
        oVendor.Location.Address = FormatLoadEntitieString(DataReader("Address"))
        oVendor.Location.City = FormatLoadEntitieString(DataReader("City"))

        ' A NULL StateId is stored as an explicit Nothing, and UpdateVendor and InsertVendor write
        ' NULL back when State is Nothing, so a vendor with no state keeps none after it is loaded
        ' and saved again.
        If (DataReader("StateId") Is DBNull.Value) = False Then
            oVendor.Location.State = oDBManagerGeneral.GetState(DataReader("StateId"))
        Else
            oVendor.Location.State = Nothing
        End If

        oVendor.Location.ZipCode = FormatLoadEntitieString(DataReader("ZipCode"))
        oVendor.Phone = FormatLoadEntitieString(DataReader("Phone"))
        oVendor.Fax = FormatLoadEntitieString(DataReader("Fax"))
        oVendor.Comments = FormatLoadEntitieString(DataReader("Comments"))
        oVendor.TermsId = FormatLoadEntitieInteger(DataReader("TermsId"))
        oVendor.CreditLimit = FormatLoadEntitieDouble(DataReader("CreditLimit"))
        oVendor.TaxId = FormatLoadEntitieString(DataReader("TaxId"))
        oVendor.VendorTypeId = FormatLoadEntitieInteger(DataReader("VendorTypeId"))
        oVendor.FarmProductsProvider = FormatLoadEntitieBoolean(DataReader("FarmProductsProvider"))
        oVendor.UserId = FormatLoadEntitieInteger(DataReader("UserId"))
        oVendor.Contact1.Name = FormatLoadEntitieString(DataReader("ContactName1"))
        oVendor.Contact1.JobTitle = FormatLoadEntitieString(DataReader("ContactJobTitle1"))
        oVendor.Contact1.Phone = FormatLoadEntitieString(DataReader("ContactPhone1"))
        oVendor.Contact1.Mobile = FormatLoadEntitieString(DataReader("ContactMobile1"))
        oVendor.Contact1.Fax = FormatLoadEntitieString(DataReader("ContactFax1"))
        oVendor.Contact1.HomePhone = FormatLoadEntitieString(DataReader("ContactHomePhone1"))
        oVendor.Contact1.Email = FormatLoadEntitieString(DataReader("ContactEmail1"))
        oVendor.Contact1.Comments = FormatLoadEntitieString(DataReader("ContactComments1"))
        oVendor.Contact2.Name = FormatLoadEntitieString(DataReader("ContactName2"))
        oVendor.Contact2.JobTitle = FormatLoadEntitieString(DataReader("ContactJobTitle2"))
        oVendor.Contact2.Phone = FormatLoadEntitieString(DataReader("ContactPhone2"))
        oVendor.Contact2.Mobile = FormatLoadEntitieString(DataReader("ContactMobile2"))
        oVendor.Contact2.Fax = FormatLoadEntitieString(DataReader("ContactFax2"))
        oVendor.Contact2.HomePhone = FormatLoadEntitieString(DataReader("ContactHomePhone2"))
        oVendor.Contact2.Email = FormatLoadEntitieString(DataReader("ContactEmail2"))
        oVendor.Contact2.Comments = FormatLoadEntitieString(DataReader("ContactComments2"))
        oVendor.ModifiedBy = FormatLoadEntitieString(DataReader("ModifiedBy"))
        oVendor.OwnerId = FormatLoadEntitieInteger(DataReader("OwnerCompanyId"))
        oVendor.ForeignId = FormatLoadEntitieInteger(DataReader("ForeignId"))
        oVendor.DateModified = FormatLoadEntitieDate(DataReader("DateModified"))
        oVendor.VendorCode = FormatLoadEntitieString(DataReader("Code"))
        ' PinterModelId is set only when the column has a value; otherwise the property keeps
        ' whatever value a new Vendor starts with.
        If DataReader("PrinterModelId") Is System.DBNull.Value = False Then
            oVendor.PinterModelId = FormatLoadEntitieInteger(DataReader("PrinterModelId"))
        End If
        oVendor.AWBFormat = FormatLoadEntitieString(DataReader("AWBFormat"))
        oVendor.AWBFormatTraslate = FormatLoadEntitieString(DataReader("AWBFormatTraslate"))
        oVendor.PDFBoxLabelType = FormatLoadEntitieString(DataReader("PDFBoxLabelType"))
        ' LabelType comes from the InventoryLabelMode column, the same column InventoryLabelModeId
        ' reads on its own.
        oVendor.LabelType = FormatLoadEntitieInteger(DataReader("InventoryLabelMode"))
        ' MarketPlace is guarded like PrinterModelId, so IsMarketPlace keeps its starting value
        ' when the column is NULL.
        If Not (DataReader("MarketPlace") Is System.DBNull.Value) Then oVendor.IsMarketPlace = FormatLoadEntitieBoolean(DataReader("MarketPlace"))

        Return oVendor
    End Function

    ''' <summary>
    ''' Loads one vendor by its VendorId and returns Nothing when no row matches. The connection
    ''' opens before the Try, so a failed Open leaves the method without reaching the Finally block.
    ''' </summary>
    Public Function GetVendor(ByVal VendorId As Integer) As BusinessEntities.Vendor
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim SQL As String
        Dim oSqlDataReader As SqlDataReader
        SQL = "SELECT * FROM tblVendors "
        SQL = SQL & " WHERE VendorId = " & VendorId.ToString
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = SQL
        Try
            oSqlDataReader = oSqlCommand.ExecuteReader
            ' Only the first row is read; VendorId is expected to identify a single vendor.
            If oSqlDataReader.Read Then
                Return LoadVendor(oSqlDataReader)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            ' Finally runs after the return value is built, so LoadVendor finishes reading the row
            ' before the reader and connection are closed.
            If Not oSqlDataReader Is Nothing AndAlso Not oSqlDataReader.IsClosed Then
                oSqlDataReader.Close()
                oSqlDataReader.Dispose()
            End If
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every vendor in whatever order the server gives, since there is no ORDER BY; an
    ''' empty table yields an empty list, not Nothing.
    ''' </summary>
    Public Function GetVendors() As List(Of BusinessEntities.Vendor)
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oSqlDataReader As SqlDataReader
        Dim oVendors As New List(Of BusinessEntities.Vendor)
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = "SELECT * FROM tblVendors"
        Try
            oSqlDataReader = oSqlCommand.ExecuteReader
            While oSqlDataReader.Read
                oVendors.Add(LoadVendor(oSqlDataReader))
            End While
            Return oVendors
        Catch ex As Exception
            Throw ex
        Finally
            If Not oSqlDataReader Is Nothing AndAlso oSqlDataReader.IsClosed = False Then oSqlDataReader.Close()
            oSqlConnection.Close()
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the same rows as the parameterless GetVendors, but untyped, through the base class
    ''' GetDataTable helper.
    ''' </summary>
    Public Function GetVendorsDt() As DataTable
        Dim dt As DataTable
        Dim SQL As String
        SQL = "SELECT * FROM tblVendors"
        dt = GetDataTable(SQL)
        GetVendorsDt = dt
    End Function

    ''' <summary>
    ''' Returns the vendors of one type sorted by Name. The enum is turned into its integer value
    ''' before going into the SQL, so a type whose value is 2 produces "WHERE VendorTypeId = 2".
    ''' </summary>
    Public Function GetVendors(ByVal VendorTypeId As VendorTypeId) As List(Of BusinessEntities.Vendor)
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oSqlDataReader As SqlDataReader
        Dim oVendors As New List(Of BusinessEntities.Vendor)
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = " SELECT * FROM tblVendors " & _
                " WHERE VendorTypeId = " & Int32.Parse(VendorTypeId).ToString & _
                " ORDER BY Name ASC"
        Try
            oSqlDataReader = oSqlCommand.ExecuteReader
            While oSqlDataReader.Read
                oVendors.Add(LoadVendor(oSqlDataReader))
            End While
            Return oVendors
        Catch ex As Exception
            Throw ex
        Finally
            If Not oSqlDataReader Is Nothing AndAlso oSqlDataReader.IsClosed = False Then oSqlDataReader.Close()
            oSqlConnection.Close()
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Function

#Region "Search and Sort"

    ''' <summary>
    ''' Search criteria for the search overload of GetVendors. SortBy and SortMode are inherited
    ''' from SearchParam and drive the ORDER BY; the Serializable attribute lets instances go
    ''' through .NET serialization.
    ''' </summary>
    <Serializable()> _
    Public Class SearchVendorsParam
        Inherits DBManagerCommon.SearchParam
        ''' <summary>
        ''' A non-empty value switches the search to free text and makes VendorTypeId ignored.
        ''' </summary>
        Public SearchText As String
        ''' <summary>
        ''' Applies only when SearchText is empty.
        ''' </summary>
        Public VendorTypeId As VendorTypeId
    End Class

#End Region

    ''' <summary>
    ''' Builds the vendor search in pieces: a fixed base WHERE, then either a text filter or a type
    ''' filter, then a sort clause taken from the parameter. Rows go through LoadVendor and an empty
    ''' result is an empty list.
    ''' </summary>
    Public Function GetVendors(ByVal SearchParam As SearchVendorsParam) As List(Of BusinessEntities.Vendor)
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oSqlDataReader As SqlDataReader
        Dim oVendors As New List(Of BusinessEntities.Vendor)
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        ' "VendorId >= 0" keeps rows with negative ids out and lets every later filter be appended
        ' with a leading AND.
        oSqlCommand.CommandText = " SELECT * FROM tblVendors" & _
                " WHERE VendorId >= 0"
        ' VB compares a Nothing string as equal to "", so a Nothing SearchText also takes the
        ' type-filter branch.
        If SearchParam.SearchText <> "" Then
            ' One parameter serves all four LIKE tests. Wrapping it in % makes a contains match,
            ' so "ros" becomes "%ros%" and matches a vendor whose Name, City, ZipCode or Phone
            ' contains those letters anywhere, whatever its type.
            oSqlCommand.CommandText &= " AND (Name LIKE @SearchText " & _
                                        " OR City LIKE @SearchText " & _
                                        " OR ZipCode LIKE @SearchText " & _
                                        " OR Phone LIKE @SearchText) "
            oSqlCommand.Parameters.AddWithValue("@SearchText", "%" & SearchParam.SearchText & "%")
        Else
            ' Type-only mode: with no search text the list is limited to the chosen VendorTypeId,
            ' passed as its integer value like the typed overload.
            oSqlCommand.CommandText &= " AND VendorTypeId = " & Int32.Parse(SearchParam.VendorTypeId).ToString
        End If
        ' SortBy is bracket-quoted by QuoteSortColumn and SortMode is reduced by SortDirection to
        ' ASC or DESC. For example SortBy "Name" with SortMode "desc" appends "ORDER BY [Name]
        ' DESC".
        oSqlCommand.CommandText &= " ORDER BY " & QuoteSortColumn(System.Convert.ToString(SearchParam.SortBy)) & " " & SortDirection(System.Convert.ToString(SearchParam.SortMode))
        Try
            oSqlDataReader = oSqlCommand.ExecuteReader
            While oSqlDataReader.Read

                oVendors.Add(LoadVendor(oSqlDataReader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not oSqlDataReader Is Nothing AndAlso oSqlDataReader.IsClosed = False Then
                oSqlDataReader.Close()
                oSqlDataReader.Dispose()
            End If
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        ' Reached only when no exception was rethrown, after Finally has closed the reader and
        ' connection.
        Return oVendors
    End Function

    ''' <summary>
    ''' Turns a possibly dotted column name into bracket-quoted parts for the ORDER BY. Each part is
    ''' trimmed, stripped of its own outer brackets and quoted again, so "tblVendors.City" and
    ''' "[tblVendors].[City]" both become "[tblVendors].[City]". Null, empty or whitespace input
    ''' gives an empty string.
    ''' </summary>
    Private Shared Function QuoteSortColumn(ByVal SortBy As String) As String
        If String.IsNullOrWhiteSpace(SortBy) Then Return ""
        ' The SqlCommandBuilder is used only for QuoteIdentifier, which needs no connection or
        ' command; Using disposes it on every return path.
        Using oBuilder As New SqlCommandBuilder
            Dim Parts As String() = SortBy.Trim.Split("."c)
            For I As Integer = 0 To Parts.Length - 1
                ' Removing existing brackets first keeps an already quoted name from being wrapped
                ' twice: "[Name]" becomes "Name" and then "[Name]". QuoteIdentifier also doubles
                ' any "]" left inside a part.
                Parts(I) = oBuilder.QuoteIdentifier(Parts(I).Trim.TrimStart("["c).TrimEnd("]"c))
            Next
            Return String.Join(".", Parts)
        End Using
    End Function

    ''' <summary>
    ''' Only "DESC" in any letter case, after trimming, gives DESC; Nothing, "", "ASC" and any other
    ''' text give ASC. So " desc " gives DESC while "descending" gives ASC.
    ''' </summary>
    Private Shared Function SortDirection(ByVal SortMode As String) As String
        If String.Equals(If(SortMode, "").Trim, "DESC", StringComparison.OrdinalIgnoreCase) Then Return "DESC"
        Return "ASC"
    End Function

    ''' <summary>
    ''' Finds the stored copy of a vendor that came from another system. When the entity carries a
    ''' GlobalID the lookup is by GlobalID; when it has none, or no row has that GlobalID, the
    ''' lookup is by the OwnerCompanyId and ForeignId pair. Returns Nothing when neither matches.
    ''' </summary>
    Public Function GetVendorExternal(ByVal Vendor As BusinessEntities.Vendor) As BusinessEntities.Vendor
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        Dim oDataReader As IDataReader
        Dim sql As String
        Try
            ' An empty GlobalID, and under VB string comparison a Nothing one, goes straight to
            ' the OwnerCompanyId and ForeignId lookup.
            If Vendor.GlobalID = "" Then
                sql = "SELECT * FROM tblVendors WHERE OwnerCompanyId = " & Vendor.OwnerId.ToString
                sql &= " AND ForeignId = " & Vendor.ForeignId.ToString
                oSqlCommand.CommandText = sql
                oDataReader = oSqlCommand.ExecuteReader
            Else
                sql = "SELECT * FROM tblVendors WHERE GlobalID = @GlobalID"
                oSqlCommand.CommandText = sql
                oSqlCommand.Parameters.AddWithValue("@GlobalID", Vendor.GlobalID.ToString)
                oDataReader = oSqlCommand.ExecuteReader
                ' A GlobalID hit returns at once; the reader and connection are closed here, and
                ' Finally then finds the reader already closed and closes the connection again.
                If oDataReader.Read Then
                    Dim vendorTemp As BusinessEntities.Vendor = LoadVendor(oDataReader)
                    oDataReader.Close()
                    oSqlConnection.Close()
                    oSqlConnection.Dispose()
                    oSqlCommand.Dispose()
                    Return vendorTemp
                Else
                    ' On a GlobalID miss the first reader has to be closed before the same command
                    ' can run a second query, and the connection is closed and reopened before the
                    ' foreign-key query is sent.
                    oDataReader.Close()
                    oSqlConnection.Close()
                    oSqlConnection.Open()
                    oSqlCommand.Connection = oSqlConnection
                    sql = "SELECT * FROM tblVendors WHERE OwnerCompanyId = " & Vendor.OwnerId.ToString
                    sql &= " AND ForeignId = " & Vendor.ForeignId.ToString
                    oSqlCommand.CommandText = sql
                    oDataReader = oSqlCommand.ExecuteReader
                End If
            End If
            ' Only one Read is done, for either the direct foreign-key query or the fallback after
            ' a GlobalID miss.
            If oDataReader.Read Then
                Return LoadVendor(oDataReader)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not oDataReader Is Nothing AndAlso Not oDataReader.IsClosed Then
                oDataReader.Close()
                oDataReader.Dispose()
            End If
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites a vendor row located by ForeignId and OwnerCompanyId, not by VendorId, so it
    ''' updates records that came from another system. Only the columns listed are written; Code,
    ''' the label and AWB settings, PrinterModelId, MarketPlace and IsPartner keep their stored
    ''' values. DateModified and DateTransferred take the server time, and when no row matches
    ''' nothing changes and no error is raised.
    ''' </summary>
    Public Sub UpdateVendor(ByVal Vendor As BusinessEntities.Vendor)
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Try

            oSqlConnection.Open()
            oSqlCommand.Connection = oSqlConnection
            oSqlCommand.CommandType = System.Data.CommandType.Text
            Dim SQL As String
            SQL = "UPDATE tblVendors SET "
            SQL += "Name = " & FormatSQLString(Vendor.Name)
            SQL += ", TaxId = " & FormatSQLString(Vendor.TaxId)
            SQL &= ", UserId = " & Vendor.UserId.ToString
            SQL += ", Address = " & FormatSQLString(Vendor.Location.Address)
            SQL += ", City = " & FormatSQLString(Vendor.Location.City)
            ' A missing state writes NULL; otherwise the state is cast to BusinessEntity to read
            ' its Id.
            If Vendor.Location.State Is Nothing Then
                SQL += ", StateId = NULL"
            Else
                SQL += ", StateId = " & FormatSQLString(CType(Vendor.Location.State, BusinessEntity).Id)

            End If
            SQL += ", ZipCode = " & FormatSQLString(Vendor.Location.ZipCode)
            SQL += ", Phone = " & FormatSQLString(Vendor.Phone)
            SQL += ", Fax = " & FormatSQLString(Vendor.Fax)
            ' Invariant culture keeps the decimal point a dot, so 1500.5 goes into the SQL as
            ' "1500.5" and never as "1500,5" under a culture that uses a decimal comma.
            SQL &= ", CreditLimit = " & Vendor.CreditLimit.ToString(System.Globalization.CultureInfo.InvariantCulture)
            SQL &= ", TermsId = " & Vendor.TermsId.ToString
            SQL += ", Comments = " & FormatSQLString(Vendor.Comments)
            SQL &= ", VendorTypeId = " & Vendor.VendorTypeId.ToString
            SQL &= ", FarmProductsProvider = " & Vendor.FarmProductsProvider.ToString

            SQL += ", ContactName1 = " & FormatSQLString(Vendor.Contact1.Name)
            SQL += ", ContactJobTitle1 = " & FormatSQLString(Vendor.Contact1.JobTitle)
            SQL += ", ContactPhone1 = " & FormatSQLString(Vendor.Contact1.Phone)
            SQL += ", ContactMobile1 = " & FormatSQLString(Vendor.Contact1.Mobile)
            SQL += ", ContactFax1 = " & FormatSQLString(Vendor.Contact1.Fax)
            SQL += ", ContactHomePhone1 = " & FormatSQLString(Vendor.Contact1.HomePhone)
            SQL += ", ContactEmail1 = " & FormatSQLString(Vendor.Contact1.Email)
            SQL += ", ContactComments1 = " & FormatSQLString(Vendor.Contact1.Comments)

            SQL += ", ContactName2 = " & FormatSQLString(Vendor.Contact2.Name)
            SQL += ", ContactJobTitle2 = " & FormatSQLString(Vendor.Contact2.JobTitle)
            SQL += ", ContactPhone2 = " & FormatSQLString(Vendor.Contact2.Phone)
            SQL += ", ContactMobile2 = " & FormatSQLString(Vendor.Contact2.Mobile)
            SQL += ", ContactFax2 = " & FormatSQLString(Vendor.Contact2.Fax)
            SQL += ", ContactHomePhone2 = " & FormatSQLString(Vendor.Contact2.HomePhone)
            SQL += ", ContactEmail2 = " & FormatSQLString(Vendor.Contact2.Email)
            SQL += ", ContactComments2 = " & FormatSQLString(Vendor.Contact2.Comments)
            SQL += ", DateModified = GETDATE() "
            SQL += ", ModifiedBy = " & FormatSQLString(Vendor.ModifiedBy)
            SQL += ", DateTransferred = GETDATE()"
            ' GlobalID is written from the entity too, so the caller must pass the value it wants
            ' stored, not only the changed fields.
            SQL += ", GlobalID = " & FormatSQLString(Vendor.GlobalID)
            ' Rows are matched on the foreign pair, so a vendor whose ForeignId and OwnerId are
            ' not set to stored values is not found.
            SQL += " WHERE ForeignId = " & Vendor.ForeignId.ToString
            SQL += " AND OwnerCompanyId = " & Vendor.OwnerId.ToString
            oSqlCommand.CommandText = SQL
            oSqlCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            oSqlConnection.Close()
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a vendor under a VendorId taken from the base GetNextID helper and returns that id.
    ''' CompanyId is always 0 and DateTransferred is server time. When the insert fails the
    ''' exception is rethrown and no id is returned.
    ''' </summary>
    Public Function InsertVendor(ByVal Vendor As BusinessEntities.Vendor) As Integer
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim SQL As String
        Dim VendorId As Integer
        Try
            oSqlConnection.Open()
            oSqlCommand.Connection = oSqlConnection
            oSqlCommand.CommandType = System.Data.CommandType.Text
            ' The id comes before the INSERT and is used both as the key written and as the return
            ' value.
            VendorId = GetNextID("tblVendors", "VendorId")
            SQL = "INSERT INTO tblVendors (CompanyId, VendorId, Name, Address, City"
            SQL += ", StateId, ZipCode, Phone, Fax, CreatedBy, TermsId, CreditLimit, TaxId, VendorTypeId, Comments"
            SQL += ", ContactName1, ContactJobTitle1, ContactPhone1, ContactMobile1, ContactFax1"
            SQL += ", ContactHomePhone1, ContactEmail1, ContactComments1"
            SQL += ", ContactName2, ContactJobTitle2, ContactPhone2, ContactMobile2, ContactFax2"
            ' The column list has 38 entries and the VALUES list below has 38 values, paired by
            ' position; adding or moving a column means adding or moving its value at the same
            ' position.
            SQL += ", ContactHomePhone2, ContactEmail2, ContactComments2, FarmProductsProvider, UserId, DateTransferred,ForeignId, OwnerCompanyId, GlobalID, IsPartner) VALUES"
            SQL += "(0"
            SQL += "," & VendorId.ToString
            SQL += "," & FormatSQLString(Vendor.Name)
            SQL += "," & FormatSQLString(Vendor.Location.Address)
            SQL += "," & FormatSQLString(Vendor.Location.City)
            ' A missing state becomes NULL, the same as in UpdateVendor.
            If Vendor.Location.State Is Nothing Then
                SQL += ", NULL"
            Else
                SQL += "," & FormatSQLString(CType(Vendor.Location.State, BusinessEntity).Id)

            End If
            SQL += "," & FormatSQLString(Vendor.Location.ZipCode)
            SQL += "," & FormatSQLString(Vendor.Phone)
            SQL += "," & FormatSQLString(Vendor.Fax)
            SQL += "," & FormatSQLString(Vendor.CreatedBy)
            SQL += "," & FormatSQLString(Vendor.TermsId)
            SQL += "," & FormatSQLString(Vendor.CreditLimit)
            SQL += "," & FormatSQLString(Vendor.TaxId)
            SQL += "," & FormatSQLString(Vendor.VendorTypeId)
            SQL += "," & FormatSQLString(Vendor.Comments)
            SQL += "," & FormatSQLString(Vendor.Contact1.Name)
            SQL += "," & FormatSQLString(Vendor.Contact1.JobTitle)
            SQL += "," & FormatSQLString(Vendor.Contact1.Phone)
            SQL += "," & FormatSQLString(Vendor.Contact1.Mobile)
            SQL += "," & FormatSQLString(Vendor.Contact1.Fax)
            SQL += "," & FormatSQLString(Vendor.Contact1.HomePhone)
            SQL += "," & FormatSQLString(Vendor.Contact1.Email)
            SQL += "," & FormatSQLString(Vendor.Contact1.Comments)

            SQL += "," & FormatSQLString(Vendor.Contact2.Name)
            SQL += "," & FormatSQLString(Vendor.Contact2.JobTitle)
            SQL += "," & FormatSQLString(Vendor.Contact2.Phone)
            SQL += "," & FormatSQLString(Vendor.Contact2.Mobile)
            SQL += "," & FormatSQLString(Vendor.Contact2.Fax)
            SQL += "," & FormatSQLString(Vendor.Contact2.HomePhone)
            SQL += "," & FormatSQLString(Vendor.Contact2.Email)
            SQL += "," & FormatSQLString(Vendor.Contact2.Comments)
            SQL += "," & FormatSQLString(Vendor.FarmProductsProvider)
            SQL += "," & FormatSQLString(Vendor.UserId)
            ' This value fills DateTransferred, the 33rd column in the list.
            SQL += ", GETDATE()"
            SQL += "," & FormatSQLString(Vendor.ForeignId)
            SQL += "," & FormatSQLString(Vendor.OwnerId)
            SQL += "," & FormatSQLString(Vendor.GlobalID)
            SQL += "," & FormatSQLString(Vendor.IsPartner) & ")"
            oSqlCommand.CommandText = SQL
            oSqlCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return VendorId
    End Function

    ''' <summary>
    ''' Reads the IntercomProcurementSettings row for one global company: the vendor foreign id is
    ''' the return value and DaysInAdvance comes back through ByRef. When no row matches or any
    ''' error occurs, both come back 0, because False converts to 0 for an Integer in VB, so callers
    ''' cannot tell a missing row from stored zeros.
    ''' </summary>
    Public Function GetVendorForeignIdAndDaysByGlobalCompanyId(ByVal GlobalCompanyId As Integer, ByRef DaysInAdvance As Integer) As Integer
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oSqlDataReader As SqlDataReader
        Dim SQL As String
        SQL = "Select VendorForeignId, DaysInAdvance from IntercomProcurementSettings WHERE GlobalCompanyId = " + GlobalCompanyId.ToString
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = SQL
        Try
            oSqlDataReader = oSqlCommand.ExecuteReader
            If oSqlDataReader.Read Then
                ' Both values go through the base FormatLoadEntitieInteger helper, like the
                ' integer columns in LoadVendor.
                GetVendorForeignIdAndDaysByGlobalCompanyId = FormatLoadEntitieInteger(oSqlDataReader("VendorForeignId"))
                DaysInAdvance = FormatLoadEntitieInteger(oSqlDataReader("DaysInAdvance"))
            Else
                GetVendorForeignIdAndDaysByGlobalCompanyId = False
                DaysInAdvance = 0
            End If
        Catch ex As Exception
            GetVendorForeignIdAndDaysByGlobalCompanyId = False
            DaysInAdvance = 0
        Finally
            If Not oSqlDataReader Is Nothing AndAlso Not oSqlDataReader.IsClosed Then
                oSqlDataReader.Close()
                oSqlDataReader.Dispose()
            End If
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gives a vendor a new server-generated GlobalId only if it has none; the "GlobalId IS NULL"
    ''' test keeps an existing id, so repeated calls do not change it. Returns True whenever the
    ''' statement runs, including when no row was updated.
    ''' </summary>
    Public Function SetVendorGlobalID(ByVal VendorId As Integer, ByVal User As String) As Boolean
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = " UPDATE tblVendors " & _
                " SET GlobalId = newid(), DateModified = GETDATE(), " & _
                " ModifiedBy = " & FormatSQLString(User) & _
                " WHERE VendorId = " & VendorId.ToString & _
                " AND GlobalId IS NULL "
        Try
            oSqlCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            SetVendorGlobalID = False
            Throw ex
        Finally
            oSqlConnection.Close()
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Function

#Region "Vendor Type"
    ''' <summary>
    ''' Inserts or updates a vendor type and returns the saved copy. The method works on a deep
    ''' clone, so a new Id from GetNextID shows only on the returned object, never on the argument.
    ''' Id -1 means insert; any other Id updates Name and IsBuiltIn of that row.
    ''' </summary>
    Public Function SaveVendorType(ByVal VendorType As VendorType) As VendorType
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        ' From here VendorType names the clone; the caller's object is not modified.
        VendorType = VendorType.DeepClone
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        Try
            ' Ids from GetNextID replace -1 before the INSERT is built, so the new row and the
            ' returned object carry the same key.
            If VendorType.Id = -1 Then
                VendorType.Id = GetNextID("tblVendorTypes", "VendorTypeId")
                oSqlCommand.CommandText = "INSERT INTO tblVendorTypes (" & _
                                    " VendorTypeId,Name,IsBuiltIn" & _
                                    ") VALUES (" & FormatSQLString(VendorType.Id) & _
                                    ", " & FormatSQLString(VendorType.Name) & _
                                    ", " & FormatSQLString(VendorType.IsBuiltIn) & _
                                    ")"
            Else
                oSqlCommand.CommandText = "UPDATE tblVendorTypes SET " & _
                                    " Name = " & FormatSQLString(VendorType.Name) & _
                                    ", " & " IsBuiltIn = " & FormatSQLString(VendorType.IsBuiltIn) & _
                                    " WHERE VendorTypeId = " & FormatSQLString(VendorType.Id)
            End If
            oSqlCommand.ExecuteNonQuery()
        Catch ex As Exception
            VendorType = Nothing
            Throw ex
        Finally
            oSqlConnection.Close()
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try
        Return VendorType
    End Function

    ''' <summary>
    ''' Returns the vendor type with that id, or Nothing when no row matches.
    ''' </summary>
    Public Function GetVendorType(ByVal VendorTypeId As Integer) As VendorType
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oSqlDataReader As SqlDataReader
        Dim VendorType As VendorType = Nothing
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = "SELECT * FROM tblVendorTypes" & _
                " WHERE VendorTypeId = " & FormatSQLString(VendorTypeId)
        Try
            oSqlDataReader = oSqlCommand.ExecuteReader
            If oSqlDataReader.Read Then
                VendorType = LoadVendorType(oSqlDataReader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not oSqlDataReader Is Nothing AndAlso oSqlDataReader.IsClosed = False Then oSqlDataReader.Close()
            oSqlConnection.Close()
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try
        Return VendorType
    End Function

    ''' <summary>
    ''' Returns every vendor type in server order; an empty table gives an empty list.
    ''' </summary>
    Public Function GetVendorTypes() As List(Of VendorType)
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oSqlDataReader As SqlDataReader
        Dim VendorTypes As New List(Of VendorType)
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = "SELECT * FROM tblVendorTypes"
        Try
            oSqlDataReader = oSqlCommand.ExecuteReader
            While oSqlDataReader.Read
                VendorTypes.Add(LoadVendorType(oSqlDataReader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not oSqlDataReader Is Nothing AndAlso oSqlDataReader.IsClosed = False Then oSqlDataReader.Close()
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return VendorTypes
    End Function

    ''' <summary>
    ''' Deletes a vendor type with a parameterized statement. Returns True whenever the statement
    ''' runs, including when no row matched, and False on any exception, such as the database
    ''' refusing the delete.
    ''' </summary>
    Public Function DeleteVendorType(ByVal VendorTypeId As String) As Boolean
        Dim ORecordLoader As New SqlConnection(ConnString)
        Dim comando As New SqlCommand
        Dim strSQL As String = "DELETE FROM tblVendorTypes WHERE VendorTypeId = @VendorTypeId"
        Try
            ORecordLoader.Open()
            comando = New SqlCommand(strSQL, ORecordLoader)
            comando.Parameters.AddWithValue("@VendorTypeId", VendorTypeId)
            comando.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            comando.Dispose()
            ORecordLoader.Close()
            ORecordLoader.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Maps a tblVendorTypes row using the base Cast helper, which takes the target TypeCode for
    ''' each column.
    ''' </summary>
    Public Function LoadVendorType(ByVal DataReader As IDataReader) As VendorType
        Dim VendorType As New VendorType
        VendorType.Id = Cast(DataReader("VendorTypeId"), TypeCode.Int32, False)
        VendorType.Name = Cast(DataReader("Name"), TypeCode.String, False)
        VendorType.IsBuiltIn = Cast(DataReader("IsBuiltIn"), TypeCode.Boolean, False)
        Return VendorType
    End Function
#End Region

    ''' <summary>
    ''' Id -1 sends the link to InsertVendorFlowerFarm and any other Id to UpdateVendorFlowerFarm;
    ''' both return Nothing on failure instead of throwing.
    ''' </summary>
    Public Function SaveVendorFlowerFarm(ByVal VendorFlowerFarm As VendorFlowerFarm) As BusinessEntities.VendorFlowerFarm
        If VendorFlowerFarm.Id = -1 Then
            Return InsertVendorFlowerFarm(VendorFlowerFarm)
        Else
            Return UpdateVendorFlowerFarm(VendorFlowerFarm)
        End If
    End Function

    ''' <summary>
    ''' Saves the farm behind a vendor link, then inserts the link row, all in one transaction. On
    ''' success it returns a clone carrying the new link id and the saved farm; on any error the
    ''' whole transaction rolls back and Nothing is returned, with the exception not passed on.
    ''' </summary>
    Private Function InsertVendorFlowerFarm(ByVal VendorFlowerFarm As VendorFlowerFarm) As BusinessEntities.VendorFlowerFarm
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        VendorFlowerFarm = VendorFlowerFarm.DeepClone
        oSqlConnection.Open()
        Dim oTransaction As SqlClient.SqlTransaction = oSqlConnection.BeginTransaction
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.Transaction = oTransaction
        Try
            ' The farm is stamped with the link's CreatedBy as both creator and modifier.
            VendorFlowerFarm.VendorFarm.CreatedBy = VendorFlowerFarm.CreatedBy
            VendorFlowerFarm.VendorFarm.ModifiedBy = VendorFlowerFarm.CreatedBy
            ' SaveFlowerFarm gets this command, whose Transaction is already set, so the farm, its
            ' varieties and its contacts are written inside this transaction and SaveFlowerFarm
            ' does not commit on its own. The returned farm carries the id the link row needs.
            VendorFlowerFarm.VendorFarm = SaveFlowerFarm(VendorFlowerFarm.VendorFarm, oSqlCommand)
            oSqlCommand.CommandText = " INSERT INTO [tblVendorsFlowerFarms] " & _
                                " ([VendorId],[FlowerFarmId],[Code],[DateCreated],[CreatedBy],[IsActive]) " & _
                                " VALUES " & _
                                " (" & VendorFlowerFarm.VendorId.ToString & _
                                " ," & VendorFlowerFarm.VendorFarm.Id.ToString & _
                                " ," & FormatSQLString(VendorFlowerFarm.Code) & _
                                " ,GETDATE()" & _
                                " ," & FormatSQLString(VendorFlowerFarm.CreatedBy) & _
                                " ," & FormatSQLString(VendorFlowerFarm.IsActive) & _
                                ") "
            oSqlCommand.ExecuteNonQuery()
            ' @@IDENTITY is the last identity value this connection generated, so it has to run
            ' right after the link INSERT, before any other insert on the connection.
            oSqlCommand.CommandText = "SELECT @@IDENTITY"
            ' ExecuteScalar returns an Object holding a Decimal for @@IDENTITY, which VB converts
            ' to the Id property's type.
            VendorFlowerFarm.Id = oSqlCommand.ExecuteScalar
            oTransaction.Commit()
        Catch ex As Exception
            ' The rollback also undoes the farm, variety and contact rows written through
            ' SaveFlowerFarm.
            oTransaction.Rollback()
            VendorFlowerFarm = Nothing
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return VendorFlowerFarm
    End Function

    ''' <summary>
    ''' Same flow as InsertVendorFlowerFarm, but the link row is updated by its VendorFlowerFarmId
    ''' and its DateCreated and CreatedBy stay as stored. Failure rolls back everything and returns
    ''' Nothing.
    ''' </summary>
    Private Function UpdateVendorFlowerFarm(ByVal VendorFlowerFarm As VendorFlowerFarm) As BusinessEntities.VendorFlowerFarm
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        VendorFlowerFarm = VendorFlowerFarm.DeepClone
        oSqlConnection.Open()
        Dim oTransaction As SqlClient.SqlTransaction = oSqlConnection.BeginTransaction
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.Transaction = oTransaction
        Try
            VendorFlowerFarm.VendorFarm.CreatedBy = VendorFlowerFarm.CreatedBy
            VendorFlowerFarm.VendorFarm.ModifiedBy = VendorFlowerFarm.CreatedBy
            VendorFlowerFarm.VendorFarm = SaveFlowerFarm(VendorFlowerFarm.VendorFarm, oSqlCommand)
            oSqlCommand.CommandText = " UPDATE [tblVendorsFlowerFarms] " & _
                    " SET [VendorId] = " & VendorFlowerFarm.VendorId.ToString & _
                    " ,[FlowerFarmId] = " & VendorFlowerFarm.VendorFarm.Id.ToString & _
                    " ,[Code] = " & FormatSQLString(VendorFlowerFarm.Code) & _
                    " ,[IsActive] = " & FormatSQLString(VendorFlowerFarm.IsActive) & _
                    " WHERE VendorFlowerFarmId = " & VendorFlowerFarm.Id.ToString
            oSqlCommand.ExecuteNonQuery()
            oTransaction.Commit()
        Catch ex As Exception
            oTransaction.Rollback()
            VendorFlowerFarm = Nothing
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return VendorFlowerFarm
    End Function

    ''' <summary>
    ''' Builds a link entity from the current row. GetFlowerFarm runs a separate query while this
    ''' reader is open, and that farm's varieties and contacts each need further queries, so one
    ''' link row costs several round trips.
    ''' </summary>
    Private Function LoadVendorFlowerFarm(ByVal DataReader As IDataReader) As BusinessEntities.VendorFlowerFarm
        Dim VendorFlowerFarm As New VendorFlowerFarm
        VendorFlowerFarm.Id = Cast(DataReader("VendorFlowerFarmId"), TypeCode.Int32, False)
        VendorFlowerFarm.Code = Cast(DataReader("Code"), TypeCode.String, False)
        VendorFlowerFarm.VendorId = Cast(DataReader("VendorId"), TypeCode.Int32, False)
        VendorFlowerFarm.VendorFarm = GetFlowerFarm(DataReader("FlowerFarmId"))
        VendorFlowerFarm.CreationDate = Cast(DataReader("DateCreated"), TypeCode.DateTime, False)
        VendorFlowerFarm.CreatedBy = Cast(DataReader("CreatedBy"), TypeCode.String, False)
        VendorFlowerFarm.IsActive = Cast(DataReader("IsActive"), TypeCode.Boolean, False)
        Return VendorFlowerFarm
    End Function

#Region "Flower Farm"

    ''' <summary>
    ''' Builds a farm from the current row and loads its state, varieties and contacts through
    ''' separate queries, so every farm row triggers at least two more queries plus per-row lookups
    ''' in those.
    ''' </summary>
    Private Function LoadFlowerFarm(ByVal DataReader As IDataReader) As BusinessEntities.FlowerFarm
        Dim oDBManagerGeneral As New DBManagerGeneral(ConnString)
        Dim FlowerFarm As New FlowerFarm
        FlowerFarm.Id = DataReader("FlowerFarmId")
        FlowerFarm.Code = Cast(DataReader("Code"), TypeCode.String, False)
        FlowerFarm.Name = Cast(DataReader("Name"), TypeCode.String, False)
        FlowerFarm.Phone = Cast(DataReader("Phone"), TypeCode.String, False)
        FlowerFarm.Fax = Cast(DataReader("Fax"), TypeCode.String, False)
        FlowerFarm.City = Cast(DataReader("City"), TypeCode.String, False)
        FlowerFarm.ZipCode = Cast(DataReader("ZipCode"), TypeCode.String, False)
        FlowerFarm.CreationDate = Cast(DataReader("DateCreated"), TypeCode.DateTime, False)
        ' State is set only when the column is not NULL; otherwise it keeps the value a new
        ' FlowerFarm starts with.
        If Not DataReader("StateId") Is DBNull.Value Then
            FlowerFarm.State = oDBManagerGeneral.GetState(DataReader("StateId"))
        End If
        FlowerFarm.DateModified = Cast(DataReader("DateModified"), TypeCode.DateTime, False)
        FlowerFarm.ModifiedBy = Cast(DataReader("ModifiedBy"), TypeCode.String, False)
        FlowerFarm.CreatedBy = Cast(DataReader("CreatedBy"), TypeCode.String, False)
        ' Varieties and Contacts are filled from their own tables, which gives UpdateFlowerFarm
        ' the full child lists that its Shync cleanup compares against.
        FlowerFarm.Varieties = GetFlowerFarmVarieties(DataReader("FlowerFarmId"))
        FlowerFarm.Contacts = GetFlowerFarmPersonContacts(DataReader("FlowerFarmId"))
        Return FlowerFarm
    End Function

    ''' <summary>
    ''' Builds one farm variety row; the variety itself is fetched by id through DBManagerFlowers, a
    ''' separate query per row.
    ''' </summary>
    Private Function LoadFlowerFarmVariety(ByVal DataReader As IDataReader) As BusinessEntities.FlowerFarmVariety
        Dim FlowerFarmVariety As New FlowerFarmVariety
        Dim oDBManagerFlowers As New DBManagerFlowers(ConnString)
        FlowerFarmVariety.Id = Cast(DataReader("FlowerFarmFlowerVarietyId"), TypeCode.Int32, False)
        FlowerFarmVariety.FlowerFarmId = Cast(DataReader("FlowerFarmId"), TypeCode.Int32, False)
        FlowerFarmVariety.FlowerVariety = oDBManagerFlowers.GetFlowerVariety(DataReader("FlowerVarietyId"))
        FlowerFarmVariety.Code = Cast(DataReader("Code"), TypeCode.String, False)
        FlowerFarmVariety.HarvestedArea = Cast(DataReader("HarvestedArea"), TypeCode.Decimal, False)
        FlowerFarmVariety.CreatedBy = Cast(DataReader("CreatedBy"), TypeCode.String, False)
        FlowerFarmVariety.CreationDate = Cast(DataReader("DateCreated"), TypeCode.DateTime, False)
        Return FlowerFarmVariety
    End Function

    ''' <summary>
    ''' Builds one farm-to-contact link; the person contact itself is fetched through
    ''' DBManagerGeneral by its PersonContactId.
    ''' </summary>
    Private Function LoadFlowerFarmPersonContact(ByVal DataReader As IDataReader) As BusinessEntities.FlowerFarmPersonContact
        Dim oDBManagerGeneral As New DBManagerGeneral(ConnString)
        Dim FlowerFarmPersonContact As New FlowerFarmPersonContact
        FlowerFarmPersonContact.Id = Cast(DataReader("FlowerFarmPersonContactId"), TypeCode.Int32, False)
        FlowerFarmPersonContact.FlowerFarmId = Cast(DataReader("FlowerFarmId"), TypeCode.Int32, False)
        FlowerFarmPersonContact.Contact = (oDBManagerGeneral.GetPersonContact(DataReader("PersonContactId")))
        FlowerFarmPersonContact.CreationDate = Cast(DataReader("DateCreated"), TypeCode.DateTime, False)
        FlowerFarmPersonContact.CreatedBy = Cast(DataReader("CreatedBy"), TypeCode.String, False)
        Return FlowerFarmPersonContact
    End Function

    ''' <summary>
    ''' Nothing in gives Nothing out, with no database work. A supplied ContextCommand means the
    ''' caller owns the connection and transaction; without one, the insert or update creates,
    ''' commits and closes its own.
    ''' </summary>
    Public Function SaveFlowerFarm(ByVal FlowerFarm As FlowerFarm, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As BusinessEntities.FlowerFarm
        If FlowerFarm Is Nothing Then
            Return Nothing
        End If
        If FlowerFarm.Id = -1 Then
            Return InsertFlowerFarm(FlowerFarm, ContextCommand)
        Else
            Return UpdateFlowerFarm(FlowerFarm, ContextCommand)
        End If
    End Function

    ''' <summary>
    ''' Inserts a farm and then its varieties and contacts under the new FlowerFarmId.
    ''' CreatedConnection records who owns the connection: only when this method made it does it
    ''' begin, commit, roll back and close. A supplied command is reused as is, and gets a
    ''' transaction only if the caller set one.
    ''' </summary>
    Private Function InsertFlowerFarm(ByVal FlowerFarm As FlowerFarm, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As BusinessEntities.FlowerFarm
        Dim CreatedConnection As Boolean
        If ContextCommand Is Nothing Then
            ContextCommand = New SqlClient.SqlCommand
            ContextCommand.Connection = New SqlClient.SqlConnection(ConnString)
            CreatedConnection = True
        Else
            CreatedConnection = False
        End If
        ' A caller's connection that is not open is opened here and left open for the caller.
        If ContextCommand.Connection.State <> ConnectionState.Open Then ContextCommand.Connection.Open()
        If CreatedConnection = True Then ContextCommand.Transaction = ContextCommand.Connection.BeginTransaction()
        ' The clone is what gets the new ids and is returned; the argument stays untouched.
        FlowerFarm = FlowerFarm.DeepClone
        ContextCommand.CommandText = " INSERT INTO [tblFlowerFarms] " & _
                            " ([Code],[Name],[DateCreated],[CreatedBy],[StateId],[Address],[City],[Phone],[Fax], [ZipCode]) " & _
                            " VALUES " & _
                            " (" & FormatSQLString(FlowerFarm.Code) & _
                            " ," & FormatSQLString(FlowerFarm.Name) & _
                            " ,GETDATE()" & _
                            " ," & FormatSQLString(FlowerFarm.CreatedBy) & _
                            " ," & If(FlowerFarm.State Is Nothing, "NULL", FormatSQLString(CType(FlowerFarm.State, BusinessEntity).Id)) & _
                            " ," & FormatSQLString(FlowerFarm.Address) & _
                            " ," & FormatSQLString(FlowerFarm.City) & _
                            " ," & FormatSQLString(FlowerFarm.Phone) & _
                            " ," & FormatSQLString(FlowerFarm.Fax) & _
                            " ," & FormatSQLString(FlowerFarm.ZipCode) & ")"
        Try
            ContextCommand.ExecuteNonQuery()

            ' Read on the same command right after the INSERT so it sees this farm's identity
            ' before any child insert creates another one.
            ContextCommand.CommandText = "SELECT @@IDENTITY "
            FlowerFarm.Id = ContextCommand.ExecuteScalar
            ' Each child gets the farm's CreatedBy and is replaced by the saved clone returned, so
            ' the returned farm carries the new child ids. A Nothing list is skipped.
            If Not FlowerFarm.Varieties Is Nothing Then
                For I As Integer = 0 To FlowerFarm.Varieties.Count - 1

                    FlowerFarm.Varieties(I).CreatedBy = FlowerFarm.CreatedBy
                    FlowerFarm.Varieties(I).ModifiedBy = FlowerFarm.CreatedBy
                    FlowerFarm.Varieties(I) = SaveFlowerFarmVariety(FlowerFarm.Id, FlowerFarm.Varieties(I), ContextCommand)
                Next
            End If
            If Not FlowerFarm.Contacts Is Nothing Then
                For I As Integer = 0 To FlowerFarm.Contacts.Count - 1

                    FlowerFarm.Contacts(I).CreatedBy = FlowerFarm.CreatedBy
                    FlowerFarm.Contacts(I).ModifiedBy = FlowerFarm.CreatedBy
                    FlowerFarm.Contacts(I) = SaveFlowerFarmPersonContact(FlowerFarm.Id, FlowerFarm.Contacts(I), ContextCommand)
                Next
            End If
            ' Commit only when this method owns the transaction; otherwise the caller decides.
            If CreatedConnection = True Then ContextCommand.Transaction.Commit()
        Catch ex As System.Exception
            ' A caller's transaction is not rolled back here; the exception goes up and the owner
            ' handles it, as InsertVendorFlowerFarm does.
            If CreatedConnection = True Then ContextCommand.Transaction.Rollback()
            Throw ex
        Finally
            If CreatedConnection = True Then
                ContextCommand.Connection.Close()
                ContextCommand.Connection.Dispose()
                ContextCommand.Dispose()
            End If
        End Try
        Return FlowerFarm
    End Function

    ''' <summary>
    ''' Updates a farm and then makes its stored varieties and contacts match the lists on the
    ''' entity: child rows missing from a list are deleted, rows with Id -1 are inserted and the
    ''' rest are updated. Ownership of connection and transaction works as in InsertFlowerFarm, and
    ''' DateCreated and CreatedBy of the farm are not changed.
    ''' </summary>
    Private Function UpdateFlowerFarm(ByVal FlowerFarm As FlowerFarm, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As BusinessEntities.FlowerFarm
        Dim CreatedConnection As Boolean
        If ContextCommand Is Nothing Then
            ContextCommand = New SqlClient.SqlCommand
            ContextCommand.Connection = New SqlClient.SqlConnection(ConnString)
            CreatedConnection = True
        Else
            CreatedConnection = False
        End If
        If ContextCommand.Connection.State <> ConnectionState.Open Then ContextCommand.Connection.Open()
        If CreatedConnection = True Then ContextCommand.Transaction = ContextCommand.Connection.BeginTransaction()
        FlowerFarm = FlowerFarm.DeepClone
        Try
            ContextCommand.CommandText = " UPDATE [tblFlowerFarms] " & _
                    " SET [Code] = " & FormatSQLString(FlowerFarm.Code) & _
                    " ,[Name] = " & FormatSQLString(FlowerFarm.Name) & _
                    " ,[DateModified] = GETDATE()" & _
                    " ,[ModifiedBy] = " & FormatSQLString(FlowerFarm.ModifiedBy) & _
                    " ,[StateId] = " & If(FlowerFarm.State Is Nothing, "NULL", FormatSQLString(CType(FlowerFarm.State, BusinessEntity).Id)) & _
                    " ,[Address] = " & FormatSQLString(FlowerFarm.Address) & _
                    " ,[City] = " & FormatSQLString(FlowerFarm.City) & _
                    " ,[Phone] = " & FormatSQLString(FlowerFarm.Phone) & _
                    " ,[Fax] = " & FormatSQLString(FlowerFarm.Fax) & _
                    " ,[ZipCode] = " & FormatSQLString(FlowerFarm.ZipCode) & _
                    " WHERE FlowerFarmId = " & FlowerFarm.Id.ToString
            ContextCommand.ExecuteNonQuery()
            ' Stale variety rows are deleted before the list is saved, using the ids the entity
            ' holds at this point.
            ShyncSavedFlowerFarmVarieties(FlowerFarm, ContextCommand)
            If Not FlowerFarm.Varieties Is Nothing Then
                For I As Integer = 0 To FlowerFarm.Varieties.Count - 1

                    FlowerFarm.Varieties(I).CreatedBy = FlowerFarm.CreatedBy
                    FlowerFarm.Varieties(I).ModifiedBy = FlowerFarm.CreatedBy
                    ' Each saved variety replaces its list entry, so the returned farm holds the
                    ' ids of newly inserted rows.
                    FlowerFarm.Varieties(I) = SaveFlowerFarmVariety(FlowerFarm.Id, FlowerFarm.Varieties(I), ContextCommand)
                Next
            End If
            ' Same cleanup for contact links, done after the varieties so both run on the same
            ' command and transaction.
            ShyncSavedFlowerFarmPersonContacts(FlowerFarm, ContextCommand)
            If Not FlowerFarm.Contacts Is Nothing Then
                For I As Integer = 0 To FlowerFarm.Contacts.Count - 1

                    FlowerFarm.Contacts(I).CreatedBy = FlowerFarm.CreatedBy
                    FlowerFarm.Contacts(I).ModifiedBy = FlowerFarm.CreatedBy
                    FlowerFarm.Contacts(I) = SaveFlowerFarmPersonContact(FlowerFarm.Id, FlowerFarm.Contacts(I), ContextCommand)
                Next
            End If
            If CreatedConnection = True Then ContextCommand.Transaction.Commit()
        Catch ex As Exception
            If CreatedConnection = True Then ContextCommand.Transaction.Rollback()
            Throw ex
        Finally
            If CreatedConnection = True Then
                ContextCommand.Connection.Close()
                ContextCommand.Connection.Dispose()
                ContextCommand.Dispose()
            End If
        End Try
        Return FlowerFarm
    End Function

    ''' <summary>
    ''' Deletes this farm's variety rows whose ids are not among the saved ids in
    ''' FlowerFarm.Varieties. With ids 5, -1 and 9 the list becomes "5,9" and every other variety
    ''' row of the farm is removed. When no item has a saved id, every variety row of the farm is
    ''' deleted. A Nothing list deletes nothing, so Nothing means leave the rows alone while an
    ''' empty list means remove them all.
    ''' </summary>
    Private Sub ShyncSavedFlowerFarmVarieties(ByVal FlowerFarm As FlowerFarm, ByVal ContextCommand As SqlClient.SqlCommand)
        Dim ExcludedItemsString As String = ""
        If FlowerFarm.Varieties Is Nothing Then Exit Sub
        For Each FarmVariety As FlowerFarmVariety In FlowerFarm.Varieties
            If Not FarmVariety.Id = -1 Then
                ExcludedItemsString &= FarmVariety.Id.ToString & ","
            End If
        Next
        If ExcludedItemsString.Length > 0 Then
            ' Drops the trailing comma left by the loop: "5,9," becomes "5,9".
            ExcludedItemsString = ExcludedItemsString.Remove(ExcludedItemsString.Length - 1, 1)
            ContextCommand.CommandText = "DELETE FROM tblFlowerFarmsFlowerVarieties WHERE FlowerFarmFlowerVarietyId NOT IN" & _
                                            "(" & ExcludedItemsString & ")" & " AND FlowerFarmId = " & FlowerFarm.Id.ToString
            ContextCommand.ExecuteNonQuery()
        Else
            ContextCommand.CommandText = "DELETE FROM tblFlowerFarmsFlowerVarieties WHERE FlowerFarmId = " & FlowerFarm.Id.ToString
            ContextCommand.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Same rule as ShyncSavedFlowerFarmVarieties for tblFlowerFarmsPersonContacts: a Nothing list
    ''' deletes nothing, no saved ids deletes every link of the farm. Only link rows are deleted
    ''' here, not the person contacts they point to.
    ''' </summary>
    Private Sub ShyncSavedFlowerFarmPersonContacts(ByVal FlowerFarm As FlowerFarm, ByVal ContextCommand As SqlClient.SqlCommand)
        Dim ExcludedItemsString As String = ""
        If FlowerFarm.Contacts Is Nothing Then Exit Sub
        For Each FarmPerson As FlowerFarmPersonContact In FlowerFarm.Contacts
            If Not FarmPerson.Id = -1 Then
                ExcludedItemsString &= FarmPerson.Id.ToString & ","
            End If
        Next
        If ExcludedItemsString.Length > 0 Then
            ExcludedItemsString = ExcludedItemsString.Remove(ExcludedItemsString.Length - 1, 1)
            ContextCommand.CommandText = "DELETE FROM tblFlowerFarmsPersonContacts WHERE FlowerFarmPersonContactId NOT IN" & _
                                            "(" & ExcludedItemsString & ")" & " AND FlowerFarmId = " & FlowerFarm.Id.ToString
            ContextCommand.ExecuteNonQuery()
        Else
            ContextCommand.CommandText = "DELETE FROM tblFlowerFarmsPersonContacts WHERE FlowerFarmId = " & FlowerFarm.Id.ToString
            ContextCommand.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Id -1 inserts, any other Id updates; the caller's command, and so its transaction, is used
    ''' for both.
    ''' </summary>
    Private Function SaveFlowerFarmVariety(ByVal FlowerFarmId As Integer, ByVal FlowerFarmVariety As FlowerFarmVariety, ByRef ContextCommand As SqlClient.SqlCommand) As BusinessEntities.FlowerFarmVariety
        If FlowerFarmVariety.Id = -1 Then
            Return InsertFlowerFarmVariety(FlowerFarmId, FlowerFarmVariety, ContextCommand)
        Else
            Return UpdateFlowerFarmVariety(FlowerFarmId, FlowerFarmVariety, ContextCommand)
        End If
    End Function

    ''' <summary>
    ''' Inserts a variety row for the given farm and returns a clone with the new identity.
    ''' FlowerVariety must be set because its Id is written.
    ''' </summary>
    Private Function InsertFlowerFarmVariety(ByVal FlowerFarmId As Integer, ByVal FlowerFarmVariety As FlowerFarmVariety, ByRef ContextCommand As SqlClient.SqlCommand) As BusinessEntities.FlowerFarmVariety
        FlowerFarmVariety = FlowerFarmVariety.DeepClone
        ContextCommand.CommandText = " INSERT INTO [tblFlowerFarmsFlowerVarieties](" & _
                            "[FlowerFarmId],[FlowerVarietyId],[Code],[HarvestedArea],[DateCreated],[CreatedBy]) " & _
                            " VALUES( " & FlowerFarmId.ToString & " ," & FlowerFarmVariety.FlowerVariety.Id.ToString & _
                            " ," & FormatSQLString(FlowerFarmVariety.Code) & _
                            " ," & FormatSQLString(FlowerFarmVariety.HarvestedArea) & _
                            " ,GETDATE()" & _
                            " ," & FormatSQLString(FlowerFarmVariety.CreatedBy) & _
                            ") "
        Try
            ContextCommand.ExecuteNonQuery()
            ' Read right after the INSERT on the same command, so the identity belongs to this
            ' row.
            ContextCommand.CommandText = "SELECT @@IDENTITY"
            FlowerFarmVariety.Id = ContextCommand.ExecuteScalar
        Catch ex As Exception
            Throw ex
        End Try
        Return FlowerFarmVariety
    End Function

    ''' <summary>
    ''' Updates the row by its own id and can move it to another farm through FlowerFarmId;
    ''' DateCreated and CreatedBy keep their stored values.
    ''' </summary>
    Private Function UpdateFlowerFarmVariety(ByVal FlowerFarmId As Integer, ByVal FlowerFarmVariety As FlowerFarmVariety, ByRef ContextCommand As SqlClient.SqlCommand) As BusinessEntities.FlowerFarmVariety
        FlowerFarmVariety = FlowerFarmVariety.DeepClone
        ContextCommand.CommandText = " UPDATE [tblFlowerFarmsFlowerVarieties] " & _
                    " SET [FlowerFarmId] = " & FlowerFarmId.ToString & _
                    " ,[FlowerVarietyId] = " & FlowerFarmVariety.FlowerVariety.Id.ToString & _
                    " ,[Code] = " & FormatSQLString(FlowerFarmVariety.Code) & _
                    " ,[HarvestedArea] = " & FormatSQLString(FlowerFarmVariety.HarvestedArea) & _
                    " WHERE FlowerFarmFlowerVarietyId = " & FlowerFarmVariety.Id.ToString
        Try
            ContextCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try
        Return FlowerFarmVariety
    End Function

    ''' <summary>
    ''' Id -1 inserts a new farm contact link, any other Id updates the existing one; both first
    ''' save the person contact itself.
    ''' </summary>
    Private Function SaveFlowerFarmPersonContact(ByVal FlowerFarmId As Integer, ByVal FlowerFarmPersonContact As FlowerFarmPersonContact, ByRef ContextCommand As SqlClient.SqlCommand) As BusinessEntities.FlowerFarmPersonContact
        If FlowerFarmPersonContact.Id = -1 Then
            Return InsertFlowerFarmPersonContact(FlowerFarmId, FlowerFarmPersonContact, ContextCommand)
        Else
            Return UpdateFlowerFarmPersonContact(FlowerFarmId, FlowerFarmPersonContact, ContextCommand)
        End If
    End Function

    ''' <summary>
    ''' Saves the person contact through DBManagerGeneral on the same command, then inserts the link
    ''' row with the contact id that call returns. Both writes share the caller's transaction, so a
    ''' failure in the second can roll back the first.
    ''' </summary>
    Private Function InsertFlowerFarmPersonContact(ByVal FlowerFarmId As Integer, ByVal FlowerFarmPersonContact As FlowerFarmPersonContact, ByRef ContextCommand As SqlClient.SqlCommand) As BusinessEntities.FlowerFarmPersonContact
        Dim oGeneralDBManager As New DBManagerGeneral(ConnString)
        FlowerFarmPersonContact = FlowerFarmPersonContact.DeepClone
        Try
            ' The contact gets the link's CreatedBy and ModifiedBy; UpdateFlowerFarm and
            ' InsertFlowerFarm set both from the farm's CreatedBy.
            FlowerFarmPersonContact.Contact.CreatedBy = FlowerFarmPersonContact.CreatedBy
            FlowerFarmPersonContact.Contact.ModifiedBy = FlowerFarmPersonContact.ModifiedBy
            FlowerFarmPersonContact.Contact = oGeneralDBManager.SavePersonContact(FlowerFarmPersonContact.Contact, ContextCommand)
            ContextCommand.CommandText = " INSERT INTO [tblFlowerFarmsPersonContacts] " & _
                                            " ([FlowerFarmId],[PersonContactId],[DateCreated],[CreatedBy]) " & _
                                            " VALUES " & _
                                            " (" & FlowerFarmId.ToString & _
                                            " ," & FlowerFarmPersonContact.Contact.Id.ToString & _
                                            " ,GETDATE() " & _
                                            " ," & FormatSQLString(FlowerFarmPersonContact.CreatedBy) & _
                                            ") "
            ContextCommand.ExecuteNonQuery()
            ContextCommand.CommandText = "SELECT @@IDENTITY"
            FlowerFarmPersonContact.Id = ContextCommand.ExecuteScalar
        Catch ex As Exception
            Throw ex
        End Try
        Return FlowerFarmPersonContact
    End Function

    ''' <summary>
    ''' Saves the person contact first and then points the link row at the id returned, in case
    ''' saving produced a different contact id.
    ''' </summary>
    Private Function UpdateFlowerFarmPersonContact(ByVal FlowerFarmId As Integer, ByVal FlowerFarmPersonContact As FlowerFarmPersonContact, ByRef ContextCommand As SqlClient.SqlCommand) As BusinessEntities.FlowerFarmPersonContact
        Dim oGeneralDBManager As New DBManagerGeneral(ConnString)
        FlowerFarmPersonContact = FlowerFarmPersonContact.DeepClone
        Try
            FlowerFarmPersonContact.Contact.CreatedBy = FlowerFarmPersonContact.CreatedBy
            FlowerFarmPersonContact.Contact.ModifiedBy = FlowerFarmPersonContact.ModifiedBy
            FlowerFarmPersonContact.Contact = oGeneralDBManager.SavePersonContact(FlowerFarmPersonContact.Contact, ContextCommand)
            ContextCommand.CommandText = " UPDATE [tblFlowerFarmsPersonContacts] " & _
                                            " SET [FlowerFarmId] = " & FlowerFarmId.ToString & _
                                            " ,[PersonContactId] = " & FlowerFarmPersonContact.Contact.Id.ToString & _
                                            " WHERE FlowerFarmPersonContactId = " & FlowerFarmPersonContact.Id.ToString
            ContextCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try
        Return FlowerFarmPersonContact
    End Function

    ''' <summary>
    ''' Returns the farm with that id, or Nothing when no row matches or any error occurs; errors
    ''' are not passed on.
    ''' </summary>
    Public Function GetFlowerFarm(ByVal FlowerFarmId As Integer) As BusinessEntities.FlowerFarm
        Dim oFlowerFarm As BusinessEntities.FlowerFarm
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oSqlDataReader As SqlDataReader
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = " SELECT * FROM tblFlowerFarms " & _
                " WHERE FlowerFarmId = " & FlowerFarmId.ToString
        Try
            oSqlDataReader = oSqlCommand.ExecuteReader
            If oSqlDataReader.Read Then
                oFlowerFarm = LoadFlowerFarm(oSqlDataReader)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If Not oSqlDataReader Is Nothing AndAlso Not oSqlDataReader.IsClosed Then oSqlDataReader.Close()
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return oFlowerFarm
    End Function

    ''' <summary>
    ''' Returns the farm's variety rows, empty when there are none; errors are rethrown, unlike
    ''' GetFlowerFarm.
    ''' </summary>
    Public Function GetFlowerFarmVarieties(ByVal FlowerFarmId As Integer) As List(Of BusinessEntities.FlowerFarmVariety)
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oSqlDataReader As SqlDataReader
        Dim oObjects As New List(Of BusinessEntities.FlowerFarmVariety)
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = " SELECT * FROM tblFlowerFarmsFlowerVarieties " & _
                " WHERE FlowerFarmId = " & FlowerFarmId.ToString
        Try
            oSqlDataReader = oSqlCommand.ExecuteReader
            While oSqlDataReader.Read
                oObjects.Add(LoadFlowerFarmVariety(oSqlDataReader))
            End While
        Catch ex As Exception
            Throw
        Finally
            If Not oSqlDataReader Is Nothing AndAlso Not oSqlDataReader.IsClosed Then oSqlDataReader.Close()
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return oObjects
    End Function

    ''' <summary>
    ''' Returns the farm's contact links, empty when there are none; errors are rethrown.
    ''' </summary>
    Public Function GetFlowerFarmPersonContacts(ByVal FlowerFarmId As Integer) As List(Of BusinessEntities.FlowerFarmPersonContact)
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oSqlDataReader As SqlDataReader
        Dim oObjects As New List(Of BusinessEntities.FlowerFarmPersonContact)
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = " SELECT * FROM tblFlowerFarmsPersonContacts " & _
                " WHERE FlowerFarmId = " & FlowerFarmId.ToString
        Try
            oSqlDataReader = oSqlCommand.ExecuteReader
            While oSqlDataReader.Read
                oObjects.Add(LoadFlowerFarmPersonContact(oSqlDataReader))
            End While
        Catch ex As Exception
            Throw
        Finally
            If Not oSqlDataReader Is Nothing AndAlso Not oSqlDataReader.IsClosed Then oSqlDataReader.Close()
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return oObjects
    End Function

    ''' <summary>
    ''' Lists the farms linked to a vendor through tblVendorsFlowerFarms; a farm linked twice
    ''' appears twice. No rows give an empty list but any error gives Nothing, so callers must
    ''' handle both.
    ''' </summary>
    Public Function GetFlowerFarms(ByVal VendorId As Integer) As List(Of BusinessEntities.FlowerFarm)
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oSqlDataReader As SqlDataReader
        Dim SQL As String
        Dim oFlowerFarm As BusinessEntities.FlowerFarm
        Dim oFlowerFarms As New List(Of BusinessEntities.FlowerFarm)
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        SQL = " SELECT tblFlowerFarms.* " & _
            " FROM TblFlowerFarms "
        SQL &= " INNER JOIN  tblVendorsFlowerFarms " & _
                        " ON  tblFlowerFarms.FlowerFarmId = tblVendorsFlowerFarms.FlowerFarmId "
        SQL &= " WHERE tblVendorsFlowerFarms.VendorId = " & VendorId.ToString
        Try
            oSqlCommand.CommandText = SQL
            oSqlDataReader = oSqlCommand.ExecuteReader
            While oSqlDataReader.Read
                oFlowerFarms.Add(LoadFlowerFarm(oSqlDataReader))
            End While
        Catch ex As Exception
            Return Nothing
        Finally
            If Not oSqlDataReader Is Nothing AndAlso Not oSqlDataReader.IsClosed Then oSqlDataReader.Close()
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return oFlowerFarms
    End Function

    ''' <summary>
    ''' Returns the link with that id, or Nothing when it is missing or the read fails.
    ''' </summary>
    Public Function GetVendorFlowerFarm(ByVal VendorFlowerFarmId As Integer) As BusinessEntities.VendorFlowerFarm
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim SqlCommand As New SqlClient.SqlCommand
        Dim SqlDataReader As SqlDataReader
        Dim VendorFlowerFarm As VendorFlowerFarm
        oSqlConnection.Open()
        SqlCommand.Connection = oSqlConnection
        SqlCommand.CommandText = "SELECT * FROM tblVendorsFlowerFarms WHERE VendorFlowerFarmId = " & VendorFlowerFarmId.ToString
        Try
            SqlDataReader = SqlCommand.ExecuteReader
            If SqlDataReader.Read Then
                VendorFlowerFarm = LoadVendorFlowerFarm(SqlDataReader)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If Not SqlDataReader Is Nothing AndAlso Not SqlDataReader.IsClosed Then SqlDataReader.Close()
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return VendorFlowerFarm
    End Function

    ''' <summary>
    ''' Returns every link of the vendor, an empty list when it has none and Nothing when the read
    ''' fails.
    ''' </summary>
    Public Function GetVendorFlowerFarms(ByVal VendorId As Integer) As List(Of BusinessEntities.VendorFlowerFarm)
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim SqlCommand As New SqlClient.SqlCommand
        Dim SqlDataReader As SqlDataReader
        Dim VendorFlowerFarms As New List(Of VendorFlowerFarm)
        oSqlConnection.Open()
        SqlCommand.Connection = oSqlConnection
        SqlCommand.CommandText = "SELECT * FROM tblVendorsFlowerFarms WHERE VendorId = " & VendorId.ToString
        Try
            SqlDataReader = SqlCommand.ExecuteReader
            While SqlDataReader.Read
                VendorFlowerFarms.Add(LoadVendorFlowerFarm(SqlDataReader))
            End While
        Catch ex As Exception
            Return Nothing
        Finally
            If Not SqlDataReader Is Nothing AndAlso Not SqlDataReader.IsClosed Then SqlDataReader.Close()
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return VendorFlowerFarms
    End Function

    ''' <summary>
    ''' Deletes a vendor's farm link and the farm itself in one transaction, refusing when
    ''' tblFlowerOrders has orders whose HeadquaterId is that farm. When no link matches,
    ''' FlowerFarmId is Nothing, CInt turns it into 0 for the count, the deletes are skipped and the
    ''' transaction is never committed.
    ''' </summary>
    Public Sub DeleteVendorFlowerFarm(ByVal VendorFlowerFarmId As Integer)
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oTransaction As SqlClient.SqlTransaction
        oSqlConnection.Open()
        oTransaction = oSqlConnection.BeginTransaction
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.Transaction = oTransaction
        Try
            oSqlCommand.CommandText = "SELECT FlowerFarmId FROM tblVendorsFlowerFarms WHERE VendorFlowerFarmId = " & VendorFlowerFarmId.ToString
            Dim FlowerFarmId As Object = oSqlCommand.ExecuteScalar
            ' The farm id from the link is compared with HeadquaterId in tblFlowerOrders; any
            ' match stops the delete.
            oSqlCommand.CommandText = "SELECT COUNT(*) from tblFlowerOrders WHERE HeadquaterId = " & CInt(FlowerFarmId).ToString
            Dim OrdersCount As Integer = Integer.Parse(oSqlCommand.ExecuteScalar)
            If OrdersCount > 0 Then
                ' Thrown inside the Try, so the Catch rolls back and rethrows this exception to
                ' the caller with its message.
                Throw New Exception("Farm cannot be deleted")
            End If
            If Not FlowerFarmId Is Nothing AndAlso FlowerFarmId IsNot DBNull.Value Then
                ' The link row goes first, then the farm row; variety and contact rows of the farm
                ' are not touched here.
                oSqlCommand.CommandText = "DELETE FROM tblVendorsFlowerFarms WHERE VendorFlowerFarmId = " & VendorFlowerFarmId.ToString
                oSqlCommand.ExecuteNonQuery()
                oSqlCommand.CommandText = "DELETE FROM tblFlowerFarms WHERE FlowerFarmId = " & CInt(FlowerFarmId).ToString
                oSqlCommand.ExecuteNonQuery()
                oTransaction.Commit()
            End If
        Catch ex As Exception
            oTransaction.Rollback()
            Throw ex
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Sets IsActive on every link row of the farm, whatever the vendor. VB converts True to -1,
    ''' and Math.Abs makes it 1, so True writes 1 and False writes 0.
    ''' </summary>
    Public Function SetFlowerFarmActiveStatus(ByVal FlowerFarmId As Integer, ByVal Status As Boolean) As Boolean
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim RetValue As Boolean = False
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        Try
            oSqlCommand.CommandText = "UPDATE tblVendorsFlowerFarms SET IsActive = " & Math.Abs(CInt(Status)).ToString & " WHERE FlowerFarmId = " & FlowerFarmId.ToString
            oSqlCommand.ExecuteNonQuery()
            RetValue = True
        Catch ex As Exception
            RetValue = False
            Throw ex
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return RetValue
    End Function

#End Region

    ''' <summary>
    ''' Joins customer recipe identifiers to products by matching RecipeId with the product Code,
    ''' and adds the vendor's own code from tblVendorRecipeIdentifiers under the name Code, limited
    ''' to one VendorId.
    ''' </summary>
    Public Function GetVendorRecipeIdentifierDataTable(ByVal VendorId As Integer) As DataTable
        GetVendorRecipeIdentifierDataTable = GetDataTable("SELECT qryCustomerRecipeIdentifiers.*, " _
                & "qryAllProducts.ProductType, qryAllProducts.Name, " _
                & "tblVendorRecipeIdentifiers.Code AS Code, tblVendorRecipeIdentifiers.VendorId " _
                & "FROM qryCustomerRecipeIdentifiers " _
                & "INNER JOIN  qryAllProducts " _
                & "ON qryCustomerRecipeIdentifiers.RecipeId = qryAllProducts.Code " _
                & "LEFT OUTER JOIN tblVendorRecipeIdentifiers " _
                & "ON  qryCustomerRecipeIdentifiers.CustomerRecipeIdentifierId = tblVendorRecipeIdentifiers.CustomerRecipeIdentifierId " _
                & "LEFT OUTER JOIN  qryCustomers " _
                & "ON qryCustomerRecipeIdentifiers.CustomerId = qryCustomers.CustomerId " _
                & " WHERE VendorId = " & VendorId.ToString)
    End Function

    ''' <summary>
    ''' Exact match on Code; the table can hold zero, one or several vendors.
    ''' </summary>
    Public Function GetVendorsByCode(ByVal Code As String) As DataTable
        Dim SQL As String = "SELECT * FROM TBLVENDORS WHERE CODE =" & FormatSQLString(Code)
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' All columns of vendors whose VendorTypeId is 0, sorted by Code.
    ''' </summary>
    Public Function GetVendorsFlowersProviders() As DataTable
        Dim SQL As String = "SELECT * FROM tblVendors Where VendorTypeId = 0 ORDER BY Code ASC"
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Same filter and order as GetVendorsFlowersProviders but only VendorId, Code, Name and
    ''' IsPartner.
    ''' </summary>
    Public Function GetVendorsProviders() As DataTable
        Dim SQL As String = "SELECT VendorId, Code, [Name], IsPartner FROM tblVendors Where VendorTypeId = 0 ORDER BY Code ASC"
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Exact match on TaxId; the table can hold zero, one or several vendors.
    ''' </summary>
    Public Function GetVendorsByTaxId(ByVal TaxId As String) As DataTable
        Dim SQL As String = "SELECT * FROM TBLVENDORS WHERE TaxId =" & FormatSQLString(TaxId)
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns the vendor's PDFBoxLabelType as text. A NULL value gives an empty string through
    ''' DBNull's ToString; a missing row makes ExecuteScalar return Nothing, the ToString call
    ''' throws and the Catch also returns an empty string.
    ''' </summary>
    Public Function GetPDFBoxlabelType(ByVal VendorId As Integer) As String
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection

        Try
            oSqlCommand.CommandText = "SELECT PDFBoxLabelType FROM tblVendors WHERE VendorId = " & VendorId.ToString
            Return oSqlCommand.ExecuteScalar.ToString
        Catch ex As Exception
            Return ""
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads InventoryLabelMode as an Integer and returns it as a String, so 2 becomes "2". A
    ''' missing row gives Nothing, which CInt turns into 0; a NULL or any error is caught, so those
    ''' cases return "0".
    ''' </summary>
    Public Function InventoryLabelModeId(ByVal VendorId As Integer) As String
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection

        Try
            oSqlCommand.CommandText = "SELECT InventoryLabelMode FROM tblVendors WHERE VendorId = " & VendorId.ToString
            InventoryLabelModeId = CInt(oSqlCommand.ExecuteScalar)
        Catch ex As Exception
            InventoryLabelModeId = 0
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return InventoryLabelModeId

    End Function


    ''' <summary>
    ''' Keeps only digits, commas, spaces and hyphens of the given id list before putting it inside
    ''' IN (...), so "12, 15,x7" becomes "12, 15,7". Rows come back untyped through GetDataTable.
    ''' </summary>
    Public Function GetFlowerFarmsDataTable(ByVal FlowerFarmIds As String) As DataTable
        Dim dtResult As New DataTable
        Dim sql As String
        Dim SafeIds As New System.Text.StringBuilder
        If FlowerFarmIds IsNot Nothing Then
            For Each IdChar As Char In FlowerFarmIds
                If Char.IsDigit(IdChar) OrElse IdChar = ","c OrElse IdChar = " "c OrElse IdChar = "-"c Then SafeIds.Append(IdChar)
            Next
        End If
        sql = " SELECT * FROM tblFlowerFarms WHERE FlowerFarmId IN (" & SafeIds.ToString & ")"
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Contains match on farm Name, limited to farms linked to the vendor: "ros" matches any farm
    ''' whose name has those letters. No match gives an empty list, an error gives Nothing.
    ''' </summary>
    Public Function GetFlowerFarmsByName(ByVal FlowerFarmName As String, ByVal VendorId As Integer) As List(Of BusinessEntities.FlowerFarm)
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oSqlDataReader As SqlDataReader
        Dim oFlowerFarms As New List(Of BusinessEntities.FlowerFarm)
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = " SELECT tblFlowerFarms.*"
        oSqlCommand.CommandText &= " FROM tblVendorsFlowerFarms INNER JOIN"
        oSqlCommand.CommandText &= " tblFlowerFarms ON tblVendorsFlowerFarms.FlowerFarmId = tblFlowerFarms.FlowerFarmId"
        oSqlCommand.CommandText &= " WHERE tblVendorsFlowerFarms.VendorId = " & VendorId.ToString & " AND tblFlowerFarms.Name LIKE @FlowerFarmName"
        oSqlCommand.Parameters.AddWithValue("@FlowerFarmName", "%" & FlowerFarmName & "%")
        Try
            oSqlDataReader = oSqlCommand.ExecuteReader
            While oSqlDataReader.Read
                oFlowerFarms.Add(LoadFlowerFarm(oSqlDataReader))
            End While
        Catch ex As Exception
            Return Nothing
        Finally
            If Not oSqlDataReader Is Nothing AndAlso Not oSqlDataReader.IsClosed Then oSqlDataReader.Close()
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return oFlowerFarms
    End Function

    ''' <summary>
    ''' Same as GetFlowerFarmsByName but the contains match is on Code.
    ''' </summary>
    Public Function GetFlowerFarmsByCode(ByVal FlowerFarmCode As String, ByVal VendorId As Integer) As List(Of BusinessEntities.FlowerFarm)
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oSqlDataReader As SqlDataReader
        Dim oFlowerFarm As BusinessEntities.FlowerFarm
        Dim oFlowerFarms As New List(Of BusinessEntities.FlowerFarm)
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = " SELECT tblFlowerFarms.*"
        oSqlCommand.CommandText &= " FROM tblVendorsFlowerFarms INNER JOIN"
        oSqlCommand.CommandText &= " tblFlowerFarms ON tblVendorsFlowerFarms.FlowerFarmId = tblFlowerFarms.FlowerFarmId"
        oSqlCommand.CommandText &= " WHERE tblVendorsFlowerFarms.VendorId = " & VendorId.ToString & " AND tblFlowerFarms.Code LIKE @FlowerFarmCode"
        oSqlCommand.Parameters.AddWithValue("@FlowerFarmCode", "%" & FlowerFarmCode & "%")
        Try
            oSqlDataReader = oSqlCommand.ExecuteReader
            While oSqlDataReader.Read
                oFlowerFarms.Add(LoadFlowerFarm(oSqlDataReader))
            End While
        Catch ex As Exception
            Return Nothing
        Finally
            If Not oSqlDataReader Is Nothing AndAlso Not oSqlDataReader.IsClosed Then oSqlDataReader.Close()
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return oFlowerFarms
    End Function

    ''' <summary>
    ''' A missing row makes ExecuteScalar return Nothing and CInt turns that into 0, so the result
    ''' is 0; a NULL CityId makes CInt throw, and the Catch returns Nothing, a null Integer.
    ''' </summary>
    Public Function GetVendorCityId(ByVal VendorId As Integer) As Integer?
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        Try
            oSqlCommand.CommandText = "SELECT CityId FROM tblVendors WHERE VendorId = " & VendorId.ToString
            Return CInt(oSqlCommand.ExecuteScalar)
        Catch ex As Exception
            Return Nothing
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks up a system client by Code in the System.SystemClients table through the base
    ''' GetEntity helper; the new instance made first is replaced by that helper's result.
    ''' </summary>
    Public Function CheckGlobalSystemClient(ByVal Code As String) As BusinessEntities.SystemClient
        Dim oSystemCient As New SystemClient
        Dim SQL As String = " SELECT * FROM System.SystemClients WHERE Code = " & FormatSQLString(Code)
        oSystemCient = GetEntity(Of SystemClient)(SQL)
        Return oSystemCient
    End Function

    ''' <summary>
    ''' Same lookup as CheckGlobalSystemClient but by SystemClientId.
    ''' </summary>
    Public Function GetGlobalSystemClient(ByVal SystemClientId As String) As BusinessEntities.SystemClient
        Dim oSystemCient As New SystemClient
        Dim SQL As String = " SELECT * FROM System.SystemClients WHERE SystemClientId = " & FormatSQLString(SystemClientId)
        oSystemCient = GetEntity(Of SystemClient)(SQL)
        Return oSystemCient
    End Function

    ''' <summary>
    ''' Finds the system client attached to a business unit by joining BusinessCore.BusinessUnits to
    ''' System.SystemClients on BusinessUnitId.
    ''' </summary>
    Public Function GetGlobalSystemClientByBusinessUnitId(ByVal BusinessUnitId As String) As BusinessEntities.SystemClient
        Dim oSystemCient As New SystemClient
        Dim SQL As String = " SELECT System.SystemClients.*"
        SQL = SQL & " FROM BusinessCore.BusinessUnits INNER JOIN"
        SQL = SQL & " System.SystemClients ON BusinessCore.BusinessUnits.BusinessUnitId = System.SystemClients.BusinessUnitId "
        SQL &= " WHERE BusinessCore.BusinessUnits.BusinessUnitId = " & FormatSQLString(BusinessUnitId)
        oSystemCient = GetEntity(Of SystemClient)(SQL)
        Return oSystemCient
    End Function

    ''' <summary>
    ''' Looks up a business unit by Code in BusinessCore.BusinessUnits through GetEntity.
    ''' </summary>
    Public Function CheckGlobalBusinessUnit(ByVal Code As String) As JalriNo.Integration.BusinessEntities.BusinessUnit
        Dim oBusinessUnit As New JalriNo.Integration.BusinessEntities.BusinessUnit
        Dim SQL As String = " SELECT * FROM BusinessCore.BusinessUnits WHERE Code = " & FormatSQLString(Code)
        oBusinessUnit = GetEntity(Of JalriNo.Integration.BusinessEntities.BusinessUnit)(SQL)
        Return oBusinessUnit
    End Function

    ''' <summary>
    ''' The argument is compared with the BusinessUnitId column, whatever its parameter name says.
    ''' </summary>
    Public Function GetGlobalBusinessUnit(ByVal SystemClientId As String) As JalriNo.Integration.BusinessEntities.BusinessUnit
        Dim oBusinessUnit As New JalriNo.Integration.BusinessEntities.BusinessUnit
        Dim SQL As String = " SELECT * FROM BusinessCore.BusinessUnits WHERE BusinessUnitId = " & FormatSQLString(SystemClientId)
        oBusinessUnit = GetEntity(Of JalriNo.Integration.BusinessEntities.BusinessUnit)(SQL)
        Return oBusinessUnit
    End Function

    ''' <summary>
    ''' True when at least one vendor row carries the business unit id. On an error the count is set
    ''' to Nothing, which is 0 for an Integer, so a failed query reads as False.
    ''' </summary>
    Public Function VendorIsGlobal(ByVal BusinessUnitId As String) As Boolean
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim BusinessUnitCount As Integer
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        Try
            oSqlCommand.CommandText = "SELECT Count(*) FROM tblVendors WHERE BusinessUnitId = " & FormatSQLString(BusinessUnitId)
            BusinessUnitCount = CInt(oSqlCommand.ExecuteScalar)
        Catch ex As Exception
            BusinessUnitCount = Nothing
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        If BusinessUnitCount = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Returns the first vendor carrying the business unit id, or Nothing when none does; errors
    ''' are rethrown.
    ''' </summary>
    Public Function GetVendorByBusinessUnitId(ByVal BusinessUnitId As String) As BusinessEntities.Vendor
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oSqlDataReader As SqlDataReader
        Dim SQL As String
        SQL = "SELECT * FROM tblVendors "
        SQL &= " WHERE BusinessUnitId = " & FormatSQLString(BusinessUnitId)
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = SQL
        Try
            oSqlDataReader = oSqlCommand.ExecuteReader
            If oSqlDataReader.Read Then
                Return LoadVendor(oSqlDataReader)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not oSqlDataReader Is Nothing AndAlso Not oSqlDataReader.IsClosed Then
                oSqlDataReader.Close()
                oSqlDataReader.Dispose()
            End If
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's command, and so on its connection and any transaction, replacing its
    ''' CommandText. A missing row, a NULL or any error ends up as 0, because Nothing converts to 0
    ''' for an Integer.
    ''' </summary>
    Public Function GetVendorTransitDays(ByVal VendorId As Integer, ByRef Command As SqlClient.SqlCommand) As Integer
        Try
            Command.CommandText = "SELECT TransitDays FROM tblVendors WHERE VendorId = " & VendorId.ToString
            Return Command.ExecuteScalar
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves vendor product-category slots in one transaction, each slot keyed by ProductCategoryId
    ''' and PreferenceOrder. A slot not yet stored is inserted; a stored slot is deleted when
    ''' VendorId is negative and updated otherwise. So category 7 with PreferenceOrder 1 and
    ''' VendorId -1 removes that stored slot. Any failure rolls back every item.
    ''' </summary>
    Public Sub SaveVendorProductCategories(ByVal VendorProductCategories As List(Of Global.JalriNo.Products.BusinessEntities.VendorProductCategory))
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oSqlTransaction As SqlClient.SqlTransaction
        Dim ResultValue As Object
        Try
            oSqlConnection.Open()
            oSqlCommand.Connection = oSqlConnection
            oSqlTransaction = oSqlConnection.BeginTransaction
            oSqlCommand.Transaction = oSqlTransaction
            For Each VendorProductCategory As Global.JalriNo.Products.BusinessEntities.VendorProductCategory In VendorProductCategories
                ' The command is reused for every item and @DateCreated is added again each time,
                ' so the previous item's parameters must be cleared first or the name would be
                ' added twice.
                oSqlCommand.Parameters.Clear()
                ' The base GetScalar helper runs the existence check on this command, inside the
                ' open transaction.
                ResultValue = GetScalar("select VendorProductCategoryId FROM tblVendorProductCategories where ProductCategoryId = " & VendorProductCategory.ProductCategoryId.ToString & " and PreferenceOrder = " & VendorProductCategory.PreferenceOrder.ToString, oSqlCommand)
                If ResultValue Is Nothing OrElse ResultValue Is DBNull.Value Then
                    oSqlCommand.CommandText = "INSERT INTO tblVendorProductCategories " &
                                                "(vendorId, productCategoryId, DateCreated, PreferenceOrder) " &
                                           "VALUES (" & VendorProductCategory.VendorId.ToString & ", " & VendorProductCategory.ProductCategoryId.ToString & ", @DateCreated, " & VendorProductCategory.PreferenceOrder.ToString & ")"
                    ' A DateCreated of Nothing is swapped for an empty string before it is passed
                    ' as @DateCreated.
                    oSqlCommand.Parameters.AddWithValue("@DateCreated", If(VendorProductCategory.DateCreated, ""))
                Else
                    If VendorProductCategory.VendorId < 0 Then
                        oSqlCommand.CommandText = "DELETE FROM tblVendorProductCategories WHERE productCategoryId = " & VendorProductCategory.ProductCategoryId.ToString & " and PreferenceOrder = " & VendorProductCategory.PreferenceOrder.ToString
                    Else
                        oSqlCommand.CommandText = "UPDATE tblVendorProductCategories " &
                                            " SET VendorId = " & VendorProductCategory.VendorId.ToString & ", " &
                                            "ProductCategoryId = " & VendorProductCategory.ProductCategoryId.ToString & ", " &
                                            "DateCreated = @DateCreated, " &
                                            "PreferenceOrder = " & VendorProductCategory.PreferenceOrder.ToString & " " &
                                            "WHERE productCategoryId = " & VendorProductCategory.ProductCategoryId.ToString & " and PreferenceOrder = " & VendorProductCategory.PreferenceOrder.ToString
                        oSqlCommand.Parameters.AddWithValue("@DateCreated", If(VendorProductCategory.DateCreated, ""))
                    End If
                End If
                oSqlCommand.ExecuteNonQuery()
            Next
            oSqlTransaction.Commit()
        Catch ex As Exception
            ' The transaction is Nothing when Open or BeginTransaction failed, so there is nothing
            ' to roll back then.
            If oSqlTransaction IsNot Nothing Then oSqlTransaction.Rollback()
            Throw ex
        Finally
            oSqlConnection.Close()
            oSqlCommand.Dispose()
            If oSqlTransaction IsNot Nothing Then oSqlTransaction.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Label settings of every vendor, three columns per row.
    ''' </summary>
    Public Function GetVendorLabels() As DataTable
        Dim dtResult As New DataTable
        Dim sql As String
        sql = " SELECT PDFBoxLabelType, " & _
              " InventoryLabelMode, " & _
              "VendorId FROM tblVendors "

        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Returns the flag as an Integer. VB converts True to -1, so a partner gives -1 and anything
    ''' else gives 0; a missing row, a NULL or any error also gives 0.
    ''' </summary>
    Public Function VendorIsPartner(ByVal VendorId As Integer) As Integer
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim IsPartner As Boolean
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        Try
            oSqlCommand.CommandText = "SELECT IsPartner FROM tblVendors WHERE VendorId = " & FormatSQLString(VendorId)
            IsPartner = oSqlCommand.ExecuteScalar
        Catch ex As Exception
            IsPartner = False
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return CInt(IsPartner)

    End Function

    ''' <summary>
    ''' Takes the vendor id as a string, formatted by FormatSQLString. With no matching row
    ''' ExecuteScalar returns Nothing, which becomes the result; any exception gives an empty
    ''' string.
    ''' </summary>
    Public Function GetVendorCode(ByVal VendorId As String) As String
        Dim oSqlConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim Code As String
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        Try
            oSqlCommand.CommandText = "SELECT Code FROM tblVendors WHERE VendorId = " & FormatSQLString(VendorId)
            Code = oSqlCommand.ExecuteScalar
        Catch ex As Exception
            Code = ""
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return Code

    End Function

End Class

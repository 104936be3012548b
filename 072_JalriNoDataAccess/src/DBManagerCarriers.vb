Imports GalviNor.Core.Win.DataAccess

Imports JalriNo.Common.BusinessEntities
Imports System.Data.SqlClient

''' <summary>
''' Data access for carriers, carrier groups, transport services and customer-to-carrier links,
''' built on a base manager whose ConnString, GetNextID, FormatSQLString, Cast and GetDataTable it
''' calls. Every method except one InsertCustomerCarrier overload opens its own SqlConnection, runs
''' one statement or a short series, and closes and disposes the connection, command and any reader,
''' mostly in Finally. The Load* functions read columns by name, so any query feeding them must
''' return those columns.
''' </summary>
Public Class DBManagerCarriers
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' Passes the connection string to the base class; the methods here read it back as ConnString
    ''' for every connection they open.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

#Region "Search Methods..."
    ''' <summary>
    ''' Search criteria for GetCarriers. GetCarriers also reads the inherited SortBy and SortMode
    ''' fields, and the Serializable attribute lets instances be serialized together with them.
    ''' </summary>
    <Serializable()>
    Public Class SearchCarriersParam
        Inherits JalriNo.Common.DataAccess.DBManagerCommon.SearchParam
        ''' <summary>
        ''' Free text matched with LIKE against Name, ShortName, City, ZipCode and Phone. Nothing or
        ''' an empty string turns the filter off.
        ''' </summary>
        Public SearchText As String
    End Class
#End Region

#Region "Private Methods..."
    ''' <summary>
    ''' Builds a full Carrier from the current row of a reader on tblCarriers, so the query must
    ''' return every column read here; the callers use SELECT *. Each row also costs extra round
    ''' trips: the state comes through a separate general manager, and the transport services
    ''' through GetTransportServicesByCarrier. Both use their own connections while the caller's
    ''' reader stays open. The method relies on a new Carrier already holding Location, Contact1 and
    ''' Contact2 objects.
    ''' </summary>
    Private Function LoadCarrier(ByVal DataReader As IDataReader) As BusinessEntities.Carrier
        ' Created on each call only for the GetState lookup below, with the same connection string
        ' as this manager.
        Dim DBMan As New JalriNo.General.DataAccess.DBManagerGeneral(ConnString)
        Dim Carrier As New BusinessEntities.Carrier
        ' GlobalID is read with ToString rather than a Format helper, so a NULL column becomes an
        ' empty string. GetCarrierExternal treats an empty GlobalID as having none.
        CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).GlobalID = DataReader.Item("GlobalID").ToString
        CType(Carrier, Common.BusinessEntities.BusinessEntity).Id = FormatLoadEntitieInteger(DataReader.Item("CarrierId"))
        Carrier.ShortName = FormatLoadEntitieString(DataReader.Item("ShortName"))
        Carrier.Name = FormatLoadEntitieString(DataReader.Item("Name"))
        Carrier.Location.Address = FormatLoadEntitieString(DataReader.Item("Address"))
        Carrier.Location.City = FormatLoadEntitieString(DataReader.Item("City"))
        ' A NULL StateId leaves State as Nothing. UpdateCarrier and InsertCarrier test for Nothing
        ' and write NULL back, so the value survives a load and save unchanged.
        If Not DataReader.Item("StateId") Is DBNull.Value Then
            Carrier.Location.State = DBMan.GetState(CType(DataReader.Item("StateId"), Integer))
        Else
            Carrier.Location.State = Nothing
        End If
        Carrier.Location.ZipCode = FormatLoadEntitieString(DataReader.Item("ZipCode"))
        Carrier.Phone = FormatLoadEntitieString(DataReader.Item("Phone"))
        Carrier.Fax = FormatLoadEntitieString(DataReader.Item("Fax"))
        Carrier.OpenTime = FormatLoadEntitieString(DataReader.Item("OpenTime"))
        Carrier.CloseTime = FormatLoadEntitieString(DataReader.Item("CloseTime"))
        Carrier.Comments = FormatLoadEntitieString(DataReader.Item("Comments"))
        Carrier.Contact1.Name = FormatLoadEntitieString(DataReader.Item("ContactName1"))
        Carrier.Contact1.JobTitle = FormatLoadEntitieString(DataReader.Item("ContactJobTitle1"))
        Carrier.Contact1.Phone = FormatLoadEntitieString(DataReader.Item("ContactPhone1"))
        Carrier.Contact1.Mobile = FormatLoadEntitieString(DataReader.Item("ContactMobile1"))
        Carrier.Contact1.Fax = FormatLoadEntitieString(DataReader.Item("ContactFax1"))
        Carrier.Contact1.HomePhone = FormatLoadEntitieString(DataReader.Item("ContactHomePhone1"))
        Carrier.Contact1.Email = FormatLoadEntitieString(DataReader.Item("ContactEmail1"))
        Carrier.Contact1.Comments = FormatLoadEntitieString(DataReader.Item("ContactComments1"))
        Carrier.Contact2.Name = FormatLoadEntitieString(DataReader.Item("ContactName2"))
        Carrier.Contact2.JobTitle = FormatLoadEntitieString(DataReader.Item("ContactJobTitle2"))
        Carrier.Contact2.Phone = FormatLoadEntitieString(DataReader.Item("ContactPhone2"))
        Carrier.Contact2.Mobile = FormatLoadEntitieString(DataReader.Item("ContactMobile2"))
        Carrier.Contact2.Fax = FormatLoadEntitieString(DataReader.Item("ContactFax2"))
        Carrier.Contact2.HomePhone = FormatLoadEntitieString(DataReader.Item("ContactHomePhone2"))
        Carrier.Contact2.Email = FormatLoadEntitieString(DataReader.Item("ContactEmail2"))
        Carrier.Contact2.Comments = FormatLoadEntitieString(DataReader.Item("ContactComments2"))
        CType(Carrier, Common.BusinessEntities.BusinessEntity).ModifiedBy = FormatLoadEntitieString(DataReader.Item("ModifiedBy"))
        ' NULL owner and foreign ids become -1, the same value InsertCarrier turns back into NULL
        ' when writing.
        If DataReader.Item("OwnerCompanyId") Is DBNull.Value Then
            CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).OwnerId = -1
        Else
            CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).OwnerId = FormatLoadEntitieInteger(DataReader.Item("OwnerCompanyId"))
        End If
        If DataReader.Item("ForeignId") Is DBNull.Value Then
            CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).ForeignId = -1
        Else
            CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).ForeignId = FormatLoadEntitieInteger(DataReader.Item("ForeignId"))
        End If
        ' A NULL DateModified becomes New Date(0), which is zero ticks and so equals
        ' DateTime.MinValue.
        If DataReader.Item("DateModified") Is DBNull.Value Then
            CType(Carrier, Common.BusinessEntities.BusinessEntity).DateModified = New Date(0)
        Else
            CType(Carrier, Common.BusinessEntities.BusinessEntity).DateModified = FormatLoadEntitieDate(DataReader.Item("DateModified"))
        End If
        ' Reads CarrierId again to fetch the linked services. This opens another connection for
        ' every row, so loading N carriers adds N service queries plus up to N state lookups.
        Carrier.ThinTransportServices = GetTransportServicesByCarrier(FormatLoadEntitieInteger(DataReader.Item("CarrierId")))

        Return Carrier

    End Function

    ''' <summary>
    ''' Turns a caller-supplied sort expression into bracket-quoted identifiers for ORDER BY. Each
    ''' dot-separated part is trimmed, unquoted and quoted again: " dbo.Name " gives "[dbo].[Name]",
    ''' "[Name]" stays "[Name]", and "a]b" becomes "[a]]b]". A comma or space inside a part stays
    ''' inside its brackets, so "Name, Phone" becomes the single identifier "[Name, Phone]".
    ''' </summary>
    Private Shared Function QuoteSortColumn(ByVal SortBy As String) As String
        ' Used only for its quoting helpers, whose default prefix and suffix are the square
        ' brackets SQL Server uses.
        Dim Builder As New SqlCommandBuilder
        Dim Parts As String() = SortBy.Trim.Split("."c)
        For i As Integer = 0 To Parts.Length - 1
            Parts(i) = Builder.QuoteIdentifier(Builder.UnquoteIdentifier(Parts(i).Trim))
        Next
        Return String.Join(".", Parts)
    End Function

    ''' <summary>
    ''' Reads only CarrierId, Name and ShortName, so it works both on the narrow thin queries and on
    ''' SELECT * rows. ShortName is stored in Alias. Name and ShortName are cast to String before
    ''' trimming, so a NULL in either column throws InvalidCastException rather than giving Nothing.
    ''' </summary>
    Public Function LoadThinCarrier(ByVal DataReader As IDataReader) As BusinessEntities.ThinCarrier
        Dim Carrier As New BusinessEntities.ThinCarrier
        Carrier.Id = DataReader.Item("CarrierId")

        Carrier.Name = CType(DataReader.Item("Name"), String).Trim
        Carrier.Alias = CType(DataReader.Item("ShortName"), String).Trim
        Return Carrier
    End Function

    ''' <summary>
    ''' Maps a tblCarrierGroups row. The first eight columns are assigned straight from the reader
    ''' and must hold values that convert to the property types. The account, license, user,
    ''' password, path and service-code columns are NULL-checked and trimmed. CompanyAccountNumber
    ''' falls back to an empty string while the others fall back to Nothing, so callers must test
    ''' them differently.
    ''' </summary>
    Private Function LoadThinCarrierGroup(ByVal DataReader As IDataReader) As BusinessEntities.ThinCarrierGroup
        Dim CarrierGroup As New BusinessEntities.ThinCarrierGroup
        CarrierGroup.Id = DataReader.Item("CarrierGroupId")
        CarrierGroup.Name = DataReader.Item("Name")
        CarrierGroup.ShippingLabelTypeId = DataReader.Item("ShippingLabelTypeId")
        CarrierGroup.ShippingProductGroupingMode = DataReader.Item("ShippingProductGroupingMode")
        CarrierGroup.CarrierGroupHubSelectionMode = DataReader.Item("CarrierGroupHubSelectionMode")
        CarrierGroup.ShippingLabelScriptId = DataReader.Item("ShippingLabelScriptId")
        CarrierGroup.MaxFullBoxesPerPackage = DataReader.Item("MaxFullBoxesPerPackage")
        CarrierGroup.DeliveryTrackingType = DataReader.Item("DeliveryTrackingType")
        If Not DataReader.Item("CompanyAccountNumber") Is DBNull.Value Then 'CarrierGroupAccountNumber is internal ID
            CarrierGroup.CompanyAccountNumber = CType(DataReader.Item("CompanyAccountNumber"), String).Trim()
        Else
            CarrierGroup.CompanyAccountNumber = ""
        End If
        If Not DataReader.Item("SystemLicenseNumber") Is DBNull.Value Then
            CarrierGroup.SystemLicenseNumber = CType(DataReader.Item("SystemLicenseNumber"), String).Trim()
        Else
            CarrierGroup.SystemLicenseNumber = Nothing
        End If

        If Not DataReader.Item("SystemUser") Is DBNull.Value Then
            CarrierGroup.SystemUser = CType(DataReader.Item("SystemUser"), String).Trim()
        Else
            CarrierGroup.SystemUser = Nothing
        End If


        If Not DataReader.Item("SystemPassword") Is DBNull.Value Then
            CarrierGroup.SystemPassword = CType(DataReader.Item("SystemPassword"), String).Trim()
        Else
            CarrierGroup.SystemPassword = Nothing
        End If


        If Not DataReader.Item("SystemPath") Is DBNull.Value Then
            CarrierGroup.SystemPath = CType(DataReader.Item("SystemPath"), String).Trim()
        Else
            CarrierGroup.SystemPath = Nothing
        End If


        If Not DataReader.Item("DefaultServiceCode") Is DBNull.Value Then
            CarrierGroup.DefaultServiceCode = CType(DataReader.Item("DefaultServiceCode"), String).Trim()
        Else
            CarrierGroup.DefaultServiceCode = Nothing
        End If

        Return CarrierGroup
    End Function
#End Region

#Region "Public Methods..."
    ''' <summary>
    ''' Loads one carrier by id with every column. Returns Nothing when no row matches; database and
    ''' mapping errors reach the caller after cleanup.
    ''' </summary>
    Public Function GetCarrier(ByVal CarrierId As Integer) As BusinessEntities.Carrier
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim SQLQuery As String
        Dim DataReader As SqlDataReader
        SQLQuery = "SELECT * FROM tblCarriers "
        SQLQuery += " WHERE CarrierId = " & CarrierId.ToString
        DBConn.Open()
        DBComm.Connection = DBConn
        DBComm.CommandText = SQLQuery
        Dim Carrier As BusinessEntities.Carrier
        Try
            DataReader = DBComm.ExecuteReader
            If DataReader.Read Then
                Carrier = Me.LoadCarrier(DataReader)

            Else
                Carrier = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            ' The Nothing test covers the case where ExecuteReader threw and DataReader was never
            ' assigned. The reader is closed before its connection.
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close() : DataReader.Dispose()
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
        Return Carrier
    End Function
    ''' <summary>
    ''' Same lookup as GetCarrier but returns only the three thin columns. Unlike GetCarrier it
    ''' swallows every exception and returns Nothing, so a caller cannot tell a missing row from a
    ''' failed query.
    ''' </summary>
    Public Function GetThinCarrier(ByVal CarrierId As Integer) As BusinessEntities.ThinCarrier
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim SQLQuery As String
        Dim Carrier As BusinessEntities.ThinCarrier
        Dim DataReader As SqlDataReader
        SQLQuery = "SELECT CarrierId, ShortName, Name FROM tblCarriers "
        SQLQuery += " WHERE CarrierId = " & CarrierId.ToString
        DBConn.Open()
        DBComm.Connection = DBConn
        DBComm.CommandText = SQLQuery
        Try
            DataReader = DBComm.ExecuteReader
            If DataReader.Read Then
                Carrier = Me.LoadThinCarrier(DataReader)
            Else
                Carrier = Nothing
            End If
        Catch ex As Exception
            Carrier = Nothing
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close() : DataReader.Dispose()
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
        Return Carrier
    End Function
    ''' <summary>
    ''' Lists carriers matching SearchParam, each built through LoadCarrier with its extra queries
    ''' per row. The text filter and ORDER BY are appended only when their inputs are not blank;
    ''' errors are rethrown.
    ''' </summary>
    Public Function GetCarriers(ByVal SearchParam As SearchCarriersParam) As List(Of BusinessEntities.Carrier)
        Dim DBConn As New SqlClient.SqlConnection(ConnString)
        Dim DBComm As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim Carriers As New List(Of BusinessEntities.Carrier)
        DBConn.Open()
        DBComm.Connection = DBConn
        ' The CarrierId >= 0 condition drops negative ids and gives the optional AND clause a
        ' WHERE to attach to.
        DBComm.CommandText = " SELECT * FROM tblCarriers WHERE CarrierId >= 0"
        ' In Visual Basic, Nothing compared with "" is True, so a Nothing SearchText skips the
        ' filter just as an empty one does.
        If SearchParam.SearchText <> "" Then
            DBComm.CommandText += " AND (Name LIKE @SearchText " &
                                  " OR ShortName LIKE @SearchText " &
                                  " OR City LIKE @SearchText " &
                                  " OR ZipCode LIKE @SearchText " &
                                  " OR Phone LIKE @SearchText) "
            ' One parameter, wrapped in percent signs, feeds all five LIKE tests, so "ain" matches
            ' any value containing it, such as "Main St". Any % or _ the user types keeps its LIKE
            ' meaning.
            DBComm.Parameters.AddWithValue("@SearchText", "%" & SearchParam.SearchText & "%")
        End If

        ' Appending "" turns a Nothing SortMode into an empty string before Trim. After
        ' upper-casing, anything other than ASC or DESC is dropped, leaving the server's default
        ' ascending order: " desc " becomes "DESC" and "up" becomes "".
        Dim SortMode As String = (SearchParam.SortMode & "").Trim.ToUpperInvariant
        If SortMode <> "ASC" AndAlso SortMode <> "DESC" Then SortMode = ""
        ' With SortBy "Name" and SortMode "desc", the command ends "ORDER BY [Name] DESC". A blank
        ' SortBy adds no ORDER BY at all, even if SortMode is set.
        If (SearchParam.SortBy & "").Trim <> "" Then DBComm.CommandText += " ORDER BY " & QuoteSortColumn(SearchParam.SortBy & "") & " " & SortMode
        Try
            DataReader = DBComm.ExecuteReader
            While DataReader.Read
                Carriers.Add(Me.LoadCarrier(DataReader))
            End While
        Catch ex As Exception
            ' Throw ex rethrows the same exception object but restarts its stack trace here,
            ' unlike the bare Throw used in the neighbouring methods.
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close() : DataReader.Dispose()
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
        Return Carriers
    End Function
    ''' <summary>
    ''' Returns every carrier as a thin entity, in whatever order the server returns, since the
    ''' query has no ORDER BY. An empty table gives an empty list.
    ''' </summary>
    Public Function GetThinCarriers() As List(Of BusinessEntities.ThinCarrier)
        Dim DBConn As New SqlClient.SqlConnection(ConnString)
        Dim DBComm As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim SQLQuery As String
        Dim Carriers As New List(Of BusinessEntities.ThinCarrier)
        SQLQuery = "SELECT CarrierId, ShortName, Name FROM tblCarriers "
        DBConn.Open()
        DBComm.Connection = DBConn
        DBComm.CommandText = SQLQuery
        Try
            DataReader = DBComm.ExecuteReader
            Do While DataReader.Read
                Dim Carrier As BusinessEntities.ThinCarrier = Me.LoadThinCarrier(DataReader)
                Carriers.Add(Carrier)
            Loop
        Catch ex As Exception
            Throw
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close() : DataReader.Dispose()
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
        Return Carriers
    End Function
    ''' <summary>
    ''' Returns the thin carriers linked to one transport service through
    ''' tblCarriersAndTransportServices, sorted by Name. A service with no links gives an empty
    ''' list.
    ''' </summary>
    Public Function GetThinCarriersByTransportService(TransportServiceId As Integer) As List(Of BusinessEntities.ThinCarrier)
        Dim DBConn As New SqlClient.SqlConnection(ConnString)
        Dim DBComm As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim SQLQuery As String
        Dim Carriers As New List(Of BusinessEntities.ThinCarrier)
        ' The closing parenthesis runs straight into "ORDER BY" with no space; the SQL parser
        ' accepts this because the parenthesis already ends the token.
        SQLQuery = "SELECT CarrierId, ShortName, Name FROM tblCarriers " +
                   "WHERE CarrierId IN (SELECT CarrierId FROM tblCarriersAndTransportServices WHERE TransportServiceId = " +
                                            FormatSQLString(TransportServiceId) +
                                        ")" +
                   "ORDER BY Name ASC "
        DBConn.Open()
        DBComm.Connection = DBConn
        DBComm.CommandText = SQLQuery
        Try
            DataReader = DBComm.ExecuteReader
            Do While DataReader.Read
                Dim Carrier As BusinessEntities.ThinCarrier = Me.LoadThinCarrier(DataReader)
                Carriers.Add(Carrier)
            Loop
        Catch ex As Exception
            Throw
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close() : DataReader.Dispose()
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
        Return Carriers
    End Function

    ''' <summary>
    ''' Finds the stored carrier that matches an incoming carrier's identity. With a non-empty
    ''' GlobalID it searches by GlobalID first and, if nothing is found, falls back to
    ''' OwnerCompanyId plus ForeignId. With an empty GlobalID it goes straight to that pair. Returns
    ''' Nothing when neither search matches; errors are rethrown after cleanup.
    ''' </summary>
    Public Function GetCarrierExternal(ByVal Carrier As BusinessEntities.Carrier) As BusinessEntities.Carrier
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        DBConn.Open()
        DBComm.Connection = DBConn
        Dim DataReader As IDataReader
        Try
            Dim SQLQuery As String
            If CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).GlobalID = "" Then
                ' Owner and foreign ids are written as plain numbers, so a -1 from LoadCarrier's
                ' NULL mapping is compared as -1 and does not match NULL columns.
                SQLQuery = "SELECT * FROM tblCarriers WHERE OwnerCompanyId = " & CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).OwnerId.ToString
                SQLQuery += " AND ForeignId = " & CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).ForeignId.ToString
                DBComm.CommandText = SQLQuery
                DataReader = DBComm.ExecuteReader
            Else
                SQLQuery = "SELECT * FROM tblCarriers WHERE GlobalID = @GlobalID"
                DBComm.Parameters.AddWithValue("@GlobalID", CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).GlobalID.ToString)
                DBComm.CommandText = SQLQuery
                DataReader = DBComm.ExecuteReader
                ' On this early-return path the method closes its own resources. The Finally block
                ' still runs afterwards, finds the reader closed, and closes and disposes the
                ' connection again, which has no further effect.
                If DataReader.Read Then
                    GetCarrierExternal = LoadCarrier(DataReader)
                    DataReader.Close()
                    DBConn.Close()
                    DBConn.Dispose()
                    DBComm.Dispose()
                    Return GetCarrierExternal
                Else
                    ' The reader must be closed before the command can execute again on this
                    ' connection; the connection is also closed and reopened. The @GlobalID
                    ' parameter stays on the command, but the fallback text does not use it.
                    DataReader.Close()
                    DBConn.Close()
                    DBConn.Open()
                    DBComm.Connection = DBConn
                    SQLQuery = "SELECT * FROM tblCarriers WHERE OwnerCompanyId = " & CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).OwnerId.ToString
                    SQLQuery += " AND ForeignId = " & CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).ForeignId.ToString
                    DBComm.CommandText = SQLQuery
                    DataReader = DBComm.ExecuteReader
                End If
            End If
            ' Shared by both owner/foreign paths: the first matching row is loaded. If several
            ' carriers share the pair, the query does not fix which one comes first.
            If DataReader.Read Then
                GetCarrierExternal = LoadCarrier(DataReader)
            Else
                GetCarrierExternal = Nothing
            End If
        Catch ex As Exception
            GetCarrierExternal = Nothing
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close() : DataReader.Dispose()
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the descriptive columns of the carrier row identified by ForeignId and
    ''' OwnerCompanyId, not by CarrierId, and stamps DateTransferred with the server clock. Returns
    ''' True once the statement executes, even if no row matched. On error it rethrows, so the
    ''' caller never receives False.
    ''' </summary>
    Public Function UpdateCarrier(ByVal Carrier As BusinessEntities.Carrier) As Boolean
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim SQLQuery As String
        Try
            DBConn.Open()
            DBComm.Connection = DBConn
            DBComm.CommandType = Data.CommandType.Text
            SQLQuery = "UPDATE tblCarriers SET "
            SQLQuery += "Name = " + FormatSQLString(Carrier.Name)
            SQLQuery += ", ShortName = " + FormatSQLString(Carrier.ShortName)
            SQLQuery += ", Address = " + FormatSQLString(Carrier.Location.Address)
            SQLQuery += ", City = " + FormatSQLString(Carrier.Location.City)
            ' With no state, both the State text column and StateId are cleared. Otherwise the
            ' state name is stored alongside its id; InsertCarrier writes only StateId.
            If Carrier.Location.State Is Nothing Then
                SQLQuery += ", State = NULL"
                SQLQuery += ", StateId = NULL"
            Else
                SQLQuery += ", State = " + FormatSQLString(Carrier.Location.State.Name)
                SQLQuery += ", StateId = " + FormatSQLString(CType(Carrier.Location.State, Common.BusinessEntities.BusinessEntity).Id)
            End If
            SQLQuery += ", ZipCode = " + FormatSQLString(Carrier.Location.ZipCode)
            SQLQuery += ", Phone = " + FormatSQLString(Carrier.Phone)
            SQLQuery += ", Fax = " + FormatSQLString(Carrier.Fax)
            SQLQuery += ", OpenTime = " + FormatSQLString(Carrier.OpenTime)
            SQLQuery += ", CloseTime = " + FormatSQLString(Carrier.CloseTime)
            SQLQuery += ", Comments = " + FormatSQLString(Carrier.Comments)
            SQLQuery += ", ContactName1 = " + FormatSQLString(Carrier.Contact1.Name)
            SQLQuery += ", ContactJobTitle1 = " + FormatSQLString(Carrier.Contact1.JobTitle)
            SQLQuery += ", ContactPhone1 = " + FormatSQLString(Carrier.Contact1.Phone)
            SQLQuery += ", ContactMobile1 = " + FormatSQLString(Carrier.Contact1.Mobile)
            SQLQuery += ", ContactFax1 = " + FormatSQLString(Carrier.Contact1.Fax)
            SQLQuery += ", ContactHomePhone1 = " + FormatSQLString(Carrier.Contact1.HomePhone)
            SQLQuery += ", ContactEmail1 = " + FormatSQLString(Carrier.Contact1.Email)
            SQLQuery += ", ContactComments1 = " + FormatSQLString(Carrier.Contact1.Comments)
            SQLQuery += ", ContactName2 = " + FormatSQLString(Carrier.Contact2.Name)
            SQLQuery += ", ContactJobTitle2 = " + FormatSQLString(Carrier.Contact2.JobTitle)
            SQLQuery += ", ContactPhone2 = " + FormatSQLString(Carrier.Contact2.Phone)
            SQLQuery += ", ContactMobile2 = " + FormatSQLString(Carrier.Contact2.Mobile)
            SQLQuery += ", ContactFax2 = " + FormatSQLString(Carrier.Contact2.Fax)
            SQLQuery += ", ContactHomePhone2 = " + FormatSQLString(Carrier.Contact2.HomePhone)
            SQLQuery += ", ContactEmail2 = " + FormatSQLString(Carrier.Contact2.Email)
            SQLQuery += ", ContactComments2 = " + FormatSQLString(Carrier.Contact2.Comments)
            ' DateModified and ModifiedBy come from the entity, while DateTransferred always takes
            ' GETDATE(), so the two dates can differ.
            SQLQuery += ", DateModified = " + FormatSQLString(CType(Carrier, Common.BusinessEntities.BusinessEntity).DateModified)
            SQLQuery += ", ModifiedBy = " + FormatSQLString(CType(Carrier, Common.BusinessEntities.BusinessEntity).ModifiedBy)
            SQLQuery += ", DateTransferred = GETDATE()"
            ' GlobalID is also rewritten from the entity, so the stored value follows whatever the
            ' entity currently holds.
            SQLQuery += ", GlobalID = " + FormatSQLString(CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).GlobalID)
            SQLQuery += " WHERE ForeignId = " + FormatSQLString(CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).ForeignId)
            SQLQuery += " AND OwnerCompanyId = " + FormatSQLString(CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).OwnerId)
            DBComm.CommandText = SQLQuery
            DBComm.ExecuteNonQuery()
            UpdateCarrier = True
        Catch ex As Exception
            UpdateCarrier = False
            Throw ex
        Finally
            DBConn.Close()
            DBComm.Dispose()
            DBConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Adds a carrier and its transport-service links, returning the new CarrierId taken from
    ''' GetNextID before the insert. The True and False assignments to the function name are
    ''' replaced by the final Return, and failures rethrow, so callers get either the id or an
    ''' exception.
    ''' </summary>
    Public Function InsertCarrier(ByVal Carrier As BusinessEntities.Carrier) As Integer
        Dim CarrierId As Integer
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim SQLQuery As String
        Try
            DBConn.Open()
            DBComm.Connection = DBConn
            DBComm.CommandType = Data.CommandType.Text
            ' The id comes from GetNextID rather than from an identity column, and the link rows
            ' below reuse it.
            CarrierId = GetNextID("tblCarriers", "CarrierId")
            SQLQuery = "INSERT INTO tblCarriers (CompanyId, CarrierId, ShortName, Name, Address, City"
            SQLQuery += ", StateId, ZipCode, Phone, Fax, OpenTime, CloseTime, Comments"
            SQLQuery += ", ContactName1, ContactJobTitle1, ContactPhone1, ContactMobile1, ContactFax1"
            SQLQuery += ", ContactHomePhone1, ContactEmail1, ContactComments1"
            SQLQuery += ", ContactName2, ContactJobTitle2, ContactPhone2, ContactMobile2, ContactFax2"
            SQLQuery += ", ContactHomePhone2, ContactEmail2, ContactComments2, DateTransferred, ForeignId, OwnerCompanyId, GlobalID) VALUES"
            ' CompanyId is always written as 0 by this insert.
            SQLQuery += "(0"
            SQLQuery += "," & CarrierId.ToString
            SQLQuery += "," + FormatSQLString(Carrier.ShortName)
            SQLQuery += "," + FormatSQLString(Carrier.Name)
            SQLQuery += "," + FormatSQLString(Carrier.Location.Address)
            SQLQuery += "," + FormatSQLString(Carrier.Location.City)
            If Carrier.Location.State Is Nothing Then
                SQLQuery += ", NULL"
            Else
                ' A state whose Id is -1 is written as NULL, like a missing state. IIf evaluates
                ' both branches, so FormatSQLString runs even when NULL is chosen.
                SQLQuery += "," + IIf(CType(Carrier.Location.State, Common.BusinessEntities.BusinessEntity).Id = -1, "NULL", FormatSQLString(CType(Carrier.Location.State, Common.BusinessEntities.BusinessEntity).Id))
            End If
            SQLQuery += "," + FormatSQLString(Carrier.Location.ZipCode)
            SQLQuery += "," + FormatSQLString(Carrier.Phone)
            SQLQuery += "," + FormatSQLString(Carrier.Fax)
            SQLQuery += "," + FormatSQLString(Carrier.OpenTime)
            SQLQuery += "," + FormatSQLString(Carrier.CloseTime)
            SQLQuery += "," + FormatSQLString(Carrier.Comments)
            SQLQuery += "," + FormatSQLString(Carrier.Contact1.Name)
            SQLQuery += "," + FormatSQLString(Carrier.Contact1.JobTitle)
            SQLQuery += "," + FormatSQLString(Carrier.Contact1.Phone)
            SQLQuery += "," + FormatSQLString(Carrier.Contact1.Mobile)
            SQLQuery += "," + FormatSQLString(Carrier.Contact1.Fax)
            SQLQuery += "," + FormatSQLString(Carrier.Contact1.HomePhone)
            SQLQuery += "," + FormatSQLString(Carrier.Contact1.Email)
            SQLQuery += "," + FormatSQLString(Carrier.Contact1.Comments)
            SQLQuery += "," + FormatSQLString(Carrier.Contact2.Name)
            SQLQuery += "," + FormatSQLString(Carrier.Contact2.JobTitle)
            SQLQuery += "," + FormatSQLString(Carrier.Contact2.Phone)
            SQLQuery += "," + FormatSQLString(Carrier.Contact2.Mobile)
            SQLQuery += "," + FormatSQLString(Carrier.Contact2.Fax)
            SQLQuery += "," + FormatSQLString(Carrier.Contact2.HomePhone)
            SQLQuery += "," + FormatSQLString(Carrier.Contact2.Email)
            SQLQuery += "," + FormatSQLString(Carrier.Contact2.Comments)
            ' DateTransferred takes the server time, as in UpdateCarrier.
            SQLQuery += ", GETDATE()"
            ' -1 is mapped back to NULL for ForeignId and OwnerCompanyId, the reverse of
            ' LoadCarrier. The spaces around NULL make no difference to the SQL.
            SQLQuery += "," + IIf(CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).ForeignId = -1, " NULL ", FormatSQLString(CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).ForeignId))
            SQLQuery += "," + IIf(CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).OwnerId = -1, " NULL ", FormatSQLString(CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).OwnerId))
            SQLQuery += "," + FormatSQLString(CType(Carrier, Common.BusinessEntities.GlobalBusinessEntity).GlobalID) + ")"
            DBComm.CommandText = SQLQuery
            DBComm.ExecuteNonQuery()
            ' Writes one link row per transport service, reusing the same command and connection.
            ' Each runs as a separate statement after the carrier row has been written; an empty
            ' list inserts only the carrier row.
            For Each ThinTransportService As BusinessEntities.ThinTransportService In Carrier.ThinTransportServices
                SQLQuery = "INSERT INTO tblCarriersAndTransportServices (CarrierId, TransportServiceId "
                SQLQuery += ") VALUES "
                SQLQuery += "(" & CarrierId.ToString
                SQLQuery += "," & ThinTransportService.Id.ToString
                SQLQuery += ")"
                DBComm.CommandText = SQLQuery
                DBComm.ExecuteNonQuery()
            Next
            InsertCarrier = True
        Catch ex As Exception
            InsertCarrier = False
            Throw ex
        Finally
            DBConn.Close()
            DBComm.Dispose()
            DBConn.Dispose()
        End Try
        Return CarrierId
    End Function

    ''' <summary>
    ''' Adds one tblCarrierCodes row. CarrierId is written as a number, and CodeTypeId and Code go
    ''' through FormatSQLString. Returns True or rethrows.
    ''' </summary>
    Public Function InsertCarrierCode(ByVal CarrierId As Integer, CodeTypeId As Integer, Code As String) As Boolean
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim SQLQuery As String
        Try
            DBConn.Open()
            DBComm.Connection = DBConn
            DBComm.CommandType = Data.CommandType.Text
            SQLQuery = "INSERT INTO [tblCarrierCodes] ([CarrierId], [CodeTypeId], [Code])"
            SQLQuery += " VALUES "
            SQLQuery += "(" & CarrierId.ToString
            SQLQuery += "," + FormatSQLString(CodeTypeId)
            SQLQuery += "," + FormatSQLString(Code)
            SQLQuery += ")"
            DBComm.CommandText = SQLQuery
            DBComm.ExecuteNonQuery()
            InsertCarrierCode = True
        Catch ex As Exception
            InsertCarrierCode = False
            Throw ex
        Finally
            DBConn.Close()
            DBComm.Dispose()
            DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns all carrier groups ordered by Name, each mapped with LoadThinCarrierGroup. An empty
    ''' table gives an empty list; errors propagate.
    ''' </summary>
    Public Function GetThinCarrierGroups() As List(Of BusinessEntities.ThinCarrierGroup)
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim SQLQuery As String
        Dim DataReader As SqlDataReader
        Dim CarrierGroups As New List(Of BusinessEntities.ThinCarrierGroup)
        SQLQuery = "SELECT * FROM tblCarrierGroups ORDER BY Name"
        DBConn.Open()
        DBComm.Connection = DBConn
        DBComm.CommandText = SQLQuery
        Try
            DataReader = DBComm.ExecuteReader
            Do While DataReader.Read
                CarrierGroups.Add(LoadThinCarrierGroup(DataReader))
            Loop
        Catch ex As Exception
            Throw
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close() : DataReader.Dispose()
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
        Return CarrierGroups
    End Function
    ''' <summary>
    ''' Loads one carrier group by id. The result starts as a new, empty ThinCarrierGroup, so a
    ''' missing row returns that empty object, while any exception returns Nothing. Callers must
    ''' handle both cases.
    ''' </summary>
    Public Function GetThinCarrierGroup(ByVal CarrierGroupId As Integer) As BusinessEntities.ThinCarrierGroup
        Dim CarrierGroup As New BusinessEntities.ThinCarrierGroup
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim SQLQuery As String
        Dim DataReader As SqlDataReader
        SQLQuery = "SELECT * FROM tblCarrierGroups WHERE CarrierGroupId = " & CarrierGroupId.ToString
        DBConn.Open()
        DBComm.Connection = DBConn
        DBComm.CommandText = SQLQuery
        Try
            DataReader = DBComm.ExecuteReader
            If DataReader.Read Then
                CarrierGroup = LoadThinCarrierGroup(DataReader)
            End If
        Catch ex As Exception
            CarrierGroup = Nothing
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close() : DataReader.Dispose()
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
        Return CarrierGroup
    End Function
    ''' <summary>
    ''' Reports whether tblCarrierGroupPickUps has a row for the group on the given weekday. Any
    ''' error, including a failed query, gives False.
    ''' </summary>
    Public Function CarrierGroupProvidesDeliveryForDayOfWeek(ByVal CarrierGroupId As Integer,
                                                             ByVal DayOfWeek As DayOfWeek) As Boolean
        Dim GroupHasRecord As Boolean = False
        Dim CarrierGroup As New BusinessEntities.ThinCarrierGroup
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim SQLQuery As String
        Dim Result As Object
        SQLQuery = " SELECT CarrierGroupId FROM tblCarrierGroupPickUps WHERE CarrierGroupId = " & CarrierGroupId.ToString
        ' Concatenating the DayOfWeek enum inserts its numeric value, from Sunday 0 to Saturday 6,
        ' so Wednesday gives "AND DayOfWeek = 3".
        SQLQuery += " AND DayOfWeek = " & DayOfWeek
        DBConn.Open()
        DBComm.Connection = DBConn
        DBComm.CommandText = SQLQuery
        Try
            ' ExecuteScalar returns the first column of the first row, here the group id, or
            ' Nothing when no row matches.
            Result = DBComm.ExecuteScalar
            If Result IsNot Nothing And Result >= 0 Then
                GroupHasRecord = True
            End If
        Catch ex As Exception
            GroupHasRecord = False
        Finally
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
        Return GroupHasRecord
    End Function
    ''' <summary>
    ''' Checks tblCarrierGroupsAndZipCodeServices for the group and ZIP code. The incoming code is
    ''' trimmed and compared with RTRIM of the stored code, so trailing spaces on either side are
    ''' ignored; leading spaces in stored values still count. Errors rethrow.
    ''' </summary>
    Public Function CarrierGroupProvidesService(ByVal CarrierGroupId As Integer, ZipCode As String) As Boolean
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim SQLQuery As String
        If Not ZipCode Is Nothing Then
            ZipCode = ZipCode.Trim
        End If
        ' COUNT(*) returns 0 when nothing matches, so the scalar is always a number and the > 0
        ' test decides the result.
        SQLQuery = " SELECT ISNULL(COUNT(*),0) FROM tblCarrierGroupsAndZipCodeServices WHERE CarrierGroupId = " & CarrierGroupId.ToString & " "
        SQLQuery += " AND RTRIM(ZipCode) = " + FormatSQLString(ZipCode)
        DBConn.Open()
        DBComm.Connection = DBConn
        DBComm.CommandText = SQLQuery
        Try
            If DBComm.ExecuteScalar > 0 Then
                CarrierGroupProvidesService = True
            Else
                ' When no ZIP row exists, group 2 is still reported as serving the code, so the
                ' ZIP table restricts only the other groups.
                If CarrierGroupId = 2 Then
                    CarrierGroupProvidesService = True
                Else
                    CarrierGroupProvidesService = False
                End If

            End If
        Catch ex As Exception
            Throw ex
        Finally
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reduces a ZIP code to its numeric base, or Nothing. The text before the first hyphen, or the
    ''' whole string when there is no hyphen, goes through CInt and is formatted with at least five
    ''' digits. So "12345-6789" gives "12345", "501" gives "00501", "123456" stays "123456", and
    ''' "ABCDE" gives Nothing. The argument must not be Nothing, since IndexOf would throw.
    ''' </summary>
    Public Shared Function FormatZIPCode(ByVal ZIPCode As String) As String
        Dim ValidatingZIPCodeStr As String
        If ZIPCode.IndexOf("-") >= 0 Then
            ValidatingZIPCodeStr = ZIPCode.Substring(0, ZIPCode.IndexOf("-"))
            'verify it is number
            Try
                ' If CInt fails, the Catch turns the failure into Nothing. For example, "-1234"
                ' has its hyphen at index 0, so the part before it is empty and CInt throws.
                ValidatingZIPCodeStr = Format(CInt(ValidatingZIPCodeStr), "#00000")
            Catch ex As Exception
                'not number
                ValidatingZIPCodeStr = Nothing
            End Try
        Else
            ValidatingZIPCodeStr = ZIPCode
            'verify it is number
            Try
                ValidatingZIPCodeStr = Format(CInt(ValidatingZIPCodeStr), "#00000")
            Catch ex As Exception
                'not number
                ValidatingZIPCodeStr = Nothing
            End Try
        End If

        Return ValidatingZIPCodeStr
    End Function
    ''' <summary>
    ''' True when tblZipCodes has a row for the trimmed code. The nearest-carrier searches check
    ''' this first because their distance query takes latitude and longitude from that table.
    ''' </summary>
    Public Function ExistsZipCodeDistanceInfo(ZipCode As String) As Boolean
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim SQLQuery As String
        If Not ZipCode Is Nothing Then
            ZipCode = ZipCode.Trim
        End If
        SQLQuery = "  SELECT ISNULL(COUNT(*),0) FROM tblZipCodes "
        SQLQuery += " WHERE RTRIM(ZipCode) = " + FormatSQLString(ZipCode) + " "
        DBConn.Open()
        DBComm.Connection = DBConn
        DBComm.CommandText = SQLQuery
        Try
            If DBComm.ExecuteScalar > 0 Then
                ExistsZipCodeDistanceInfo = True
            Else
                ExistsZipCodeDistanceInfo = False
            End If
        Catch ex As Exception
            Throw ex
        Finally
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the CarrierId of the group's carrier whose Name sorts first, or -1 when the group
    ''' has no carriers.
    ''' </summary>
    Public Function GetCarrierHubByFirstInList(CarrierGroupId As Integer) As Integer
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        DBConn.Open()
        DBComm.Connection = DBConn
        DBComm.CommandText = " SELECT CarrierId FROM tblCarriers " &
                             " WHERE CarrierGroupId = " & CarrierGroupId.ToString &
                             " ORDER BY Name ASC "
        Try
            ' Each test runs the command again, so the query can run up to three times, and the
            ' returned id comes from the last run.
            If DBComm.ExecuteScalar() Is Nothing Then
                GetCarrierHubByFirstInList = -1
            ElseIf DBComm.ExecuteScalar() Is DBNull.Value Then
                GetCarrierHubByFirstInList = -1
            Else
                GetCarrierHubByFirstInList = CType(DBComm.ExecuteScalar(), Integer)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Picks a nearby carrier for a customer on a delivery date, trying the customer group's
    ''' carrier groups in the order GetCustomerGroupCarrierGroups returns them. For each group that
    ''' has a pickup for the weekday, serves the ZIP code and has coordinates for it, a SQL batch
    ''' finds the group's carrier nearest the customer. The first group that yields a carrier ends
    ''' the search. Returns Nothing when no group qualifies; Message collects notes about ZIP codes
    ''' without coordinates.
    ''' </summary>
    Public Function GetCarrierGroupSuggestedHub(ByVal CustomerId As Integer, ByVal DeliveryDate As Date, ByRef Message As String) As BusinessEntities.Carrier
        Dim DBManCustomers As New DBManagerCustomers(ConnString)
        Dim DBConn As New Data.SqlClient.SqlConnection(ConnString)
        Dim DBComm As New Data.SqlClient.SqlCommand
        Dim SQLQuery As String
        Dim DataReader As Data.SqlClient.SqlDataReader
        Dim Carrier As BusinessEntities.Carrier
        ' Message is reset on every call, so it reports only this call's groups.
        Message = ""
        Dim CarrierGroups As List(Of BusinessEntities.ThinCarrierGroup)
        Dim Customer As BusinessEntities.Customer

        Customer = DBManCustomers.GetCustomer(CustomerId)

        CarrierGroups = DBManCustomers.GetCustomerGroupCarrierGroups(Customer.CustomerGroupId)
        Dim ZipCodeStr As String

        ' Only US customers go through FormatZIPCode, so their code becomes a numeric base or
        ' Nothing. Other countries keep the trimmed code as stored.
        If Customer.Location.State.Country.Code.Trim = "US" Then
            ZipCodeStr = FormatZIPCode(Customer.Location.ZipCode)
        Else
            ZipCodeStr = Customer.Location.ZipCode.Trim
        End If
        ' Comparing with Nothing is also True for an empty string, so a blank code stops the
        ' search here, as does a code FormatZIPCode rejected.
        If ZipCodeStr = Nothing Then
            Throw New Exception("Customer does not have a valid ZIPCode. Teleflora ID: '" & Customer.AccountNumber & "' - '" & Customer.Name & "'")
        End If
        For Each CarrierGroup As BusinessEntities.ThinCarrierGroup In CarrierGroups
            'First validates if carrier group provide service for the day of week required
            If CarrierGroupProvidesDeliveryForDayOfWeek(CarrierGroup.Id, DeliveryDate.DayOfWeek) Then
                'then validates if carrier group provide service for ZipCode (this is for virtual guys)
                If CarrierGroupProvidesService(CarrierGroup.Id, ZipCodeStr) Then
                    ' Without a tblZipCodes row there are no coordinates. The group is skipped
                    ' with a note in Message, and the loop moves on.
                    If ExistsZipCodeDistanceInfo(ZipCodeStr) Then
                        ' The batch first cuts the customer's ZIP at the first hyphen and joins it
                        ' to tblZipCodes for latitude and longitude. In "12345-6789" the hyphen is
                        ' at position 6, so SUBSTRING takes 5 characters, "12345"; a code without
                        ' a hyphen is taken whole.
                        SQLQuery = " SELECT CustomerId, Name, SUBSTRING(qryCustomers.ZipCode , 1, (CASE WHEN CHARINDEX('-',qryCustomers.ZipCode ,0) > 0 THEN CHARINDEX('-',qryCustomers.ZipCode ,0) -1 ELSE LEN(qryCustomers.ZipCode) END)) AS ZipCode, Latitude, Longitude, GroupId "
                        SQLQuery += " INTO #CustomersInfo "
                        SQLQuery += " FROM qryCustomers INNER JOIN tblZipCodes ON "
                        SQLQuery += " SUBSTRING(qryCustomers.ZipCode , 1, (CASE WHEN CHARINDEX('-',qryCustomers.ZipCode ,0) > 0 THEN CHARINDEX('-',qryCustomers.ZipCode ,0) -1 ELSE LEN(qryCustomers.ZipCode) END)) = tblZipCodes.ZipCode "
                        SQLQuery += " WHERE qryCustomers.ZipCode IS NOT NULL AND qryCustomers.CustomerId = " & Customer.Id.ToString


                        ' Keeps every carrier whose ZIP code matches tblZipCodes exactly, with no
                        ' hyphen trimming. Carriers without a match drop out and cannot be
                        ' suggested.
                        SQLQuery += " SELECT CarrierId, Name, tblCarriers.ZipCode, Latitude, Longitude, CarrierGroupId "
                        SQLQuery += " INTO #CarriersInfo "
                        SQLQuery += " FROM tblCarriers INNER JOIN tblZipCodes ON "
                        SQLQuery += " tblCarriers.ZipCode = tblZipCodes.ZipCode "
                        SQLQuery += " WHERE tblCarriers.ZipCode IS NOT NULL "

                        ' Pairs the customer with each carrier in the current group and computes
                        ' their distance with the database function CalculateDistance from the two
                        ' coordinate pairs.
                        SQLQuery += " SELECT CustomerId, #CustomersInfo.Name  AS Customer, #CarriersInfo.CarrierId, #CarriersInfo.Name AS Carrier, "
                        SQLQuery += " Distance = [dbo].[CalculateDistance] (#CustomersInfo.Latitude,#CustomersInfo.Longitude, #CarriersInfo.Latitude, #CarriersInfo.Longitude) "
                        SQLQuery += " INTO #Distances "
                        SQLQuery += " FROM #CustomersInfo CROSS JOIN #CarriersInfo "
                        SQLQuery += " WHERE #CarriersInfo.CarrierGroupId = " & CarrierGroup.Id.ToString

                        ' For each customer, keeps the minimum distance and one carrier at that
                        ' distance. TOP 1 has no ORDER BY, so ties go to whichever row the server
                        ' reads first. If the group has no located carrier, both subqueries yield
                        ' NULL.
                        SQLQuery += " SELECT CustomerId, Name, "
                        SQLQuery += " CarrierId = (SELECT TOP 1 CarrierId FROM #Distances WHERE Distance = (SELECT MIN(Distance) FROM #Distances WHERE #Distances.CustomerId = #CustomersInfo.CustomerId) AND "
                        SQLQuery += " #Distances.CustomerId = #CustomersInfo.CustomerId), "
                        SQLQuery += " Distance = (SELECT MIN(Distance) FROM #Distances WHERE #Distances.CustomerId = #CustomersInfo.CustomerId) "
                        SQLQuery += " INTO #NearestCustomerCarrier "
                        SQLQuery += " FROM #CustomersInfo "
                        SQLQuery += " WHERE ZipCode IS NOT NULL "

                        ' The SELECT INTO steps return no result sets, so this SELECT is the only
                        ' one the reader sees.
                        SQLQuery += " SELECT * FROM #NearestCustomerCarrier WHERE CustomerId = " & CustomerId.ToString

                        ' The temporary tables are dropped at the end of the batch, so their names
                        ' are free if the batch runs again in the same session.
                        SQLQuery += " drop table #CarriersInfo "
                        SQLQuery += " drop table #Distances "
                        SQLQuery += " drop table #CustomersInfo "
                        SQLQuery += " drop table #NearestCustomerCarrier "

                        ' The connection is opened and closed within each iteration, so one
                        ' SqlConnection object serves every group and is disposed only after the
                        ' loop.
                        DBConn.Open()
                        DBComm.CommandText = SQLQuery
                        DBComm.Connection = DBConn
                        DataReader = DBComm.ExecuteReader
                        If DataReader.Read Then
                            Try
                                ' A NULL CarrierId from the nearest-carrier step makes CInt throw.
                                ' The Catch turns that, like any GetCarrier error, into Nothing,
                                ' so the loop tries the next group.
                                Carrier = Me.GetCarrier(CInt(DataReader("CarrierId")))
                            Catch ex As Exception
                                Carrier = Nothing
                            End Try

                        Else
                            Carrier = Nothing
                        End If
                        DataReader.Close()
                        DBConn.Close()
                        ' Stops at the first group that produced a carrier.
                        If Carrier IsNot Nothing Then Exit For
                    Else
                        Message += "There is not information for zipcode '" & ZipCodeStr.Trim & "'"
                        Carrier = Nothing
                    End If
                End If
            End If
        Next
        DBComm.Dispose()
        DBConn.Dispose()
        Return Carrier
    End Function
    ''' <summary>
    ''' Runs the same nearest-carrier search as GetCarrierGroupSuggestedHub, but for one given
    ''' group, and returns a CarrierId. Each failed check throws rather than returning -1: no pickup
    ''' that weekday, no ZIP service, no coordinates, no result row, or a negative id. The ZIP code
    ''' goes through FormatZIPCode whatever the customer's country.
    ''' </summary>
    Public Function GetSuggestedCarrierByCarrierGroup(ByVal CarrierGroupId As Integer, ByVal CustomerId As Integer, ByVal DeliveryDate As Date) As Integer
        Dim DBManCustomers As New DBManagerCustomers(ConnString)
        Dim DBConn As New Data.SqlClient.SqlConnection(ConnString)
        Dim DBComm As New Data.SqlClient.SqlCommand
        Dim SQLQuery As String
        Dim DataReader As Data.SqlClient.SqlDataReader
        Dim CarrierId As Integer = -1
        Dim Customer As BusinessEntities.Customer = DBManCustomers.GetCustomer(CustomerId)
        Dim ZipCodeStr As String = FormatZIPCode(Customer.Location.ZipCode)

        'Finds if Group has records for day of week required
        If CarrierGroupProvidesDeliveryForDayOfWeek(CarrierGroupId, DeliveryDate.DayOfWeek) Then
            'then validates if carrier group provide service for ZipCode (this is for virtual guys)
            If CarrierGroupProvidesService(CarrierGroupId, ZipCodeStr) Then
                If ExistsZipCodeDistanceInfo(ZipCodeStr) Then
                    SQLQuery = "  SELECT CustomerId, Name, SUBSTRING(qryCustomers.ZipCode , 1, (CASE WHEN CHARINDEX('-',qryCustomers.ZipCode ,0) > 0 THEN CHARINDEX('-',qryCustomers.ZipCode ,0) -1 ELSE LEN(qryCustomers.ZipCode) END)) AS ZipCode, Latitude, Longitude, GroupId "
                    SQLQuery += " INTO #CustomersInfo "
                    SQLQuery += " FROM qryCustomers INNER JOIN tblZipCodes ON "
                    SQLQuery += " SUBSTRING(qryCustomers.ZipCode , 1, (CASE WHEN CHARINDEX('-',qryCustomers.ZipCode ,0) > 0 THEN CHARINDEX('-',qryCustomers.ZipCode ,0) -1 ELSE LEN(qryCustomers.ZipCode) END)) = tblZipCodes.ZipCode "
                    SQLQuery += " WHERE qryCustomers.ZipCode IS NOT NULL AND qryCustomers.CustomerId = " & Customer.Id.ToString


                    SQLQuery += " SELECT CarrierId, Name, tblCarriers.ZipCode, Latitude, Longitude, CarrierGroupId "
                    SQLQuery += " INTO #CarriersInfo "
                    SQLQuery += " FROM tblCarriers INNER JOIN tblZipCodes ON "
                    SQLQuery += " tblCarriers.ZipCode = tblZipCodes.ZipCode "
                    SQLQuery += " WHERE tblCarriers.ZipCode IS NOT NULL "

                    SQLQuery += " SELECT CustomerId, #CustomersInfo.Name  AS Customer, #CarriersInfo.CarrierId, #CarriersInfo.Name AS Carrier, "
                    SQLQuery += " Distance = [dbo].[CalculateDistance] (#CustomersInfo.Latitude,#CustomersInfo.Longitude, #CarriersInfo.Latitude, #CarriersInfo.Longitude) "
                    SQLQuery += " INTO #Distances "
                    SQLQuery += " FROM #CustomersInfo CROSS JOIN #CarriersInfo "
                    SQLQuery += " WHERE #CarriersInfo.CarrierGroupId = " & CarrierGroupId.ToString

                    SQLQuery += " SELECT CustomerId, Name, "
                    SQLQuery += " CarrierId = (SELECT TOP 1 CarrierId FROM #Distances WHERE Distance = (SELECT MIN(Distance) FROM #Distances WHERE #Distances.CustomerId = #CustomersInfo.CustomerId) AND "
                    SQLQuery += " #Distances.CustomerId = #CustomersInfo.CustomerId), "
                    SQLQuery += " Distance = (SELECT MIN(Distance) FROM #Distances WHERE #Distances.CustomerId = #CustomersInfo.CustomerId) "
                    SQLQuery += " INTO #NearestCustomerCarrier "
                    SQLQuery += " FROM #CustomersInfo "
                    SQLQuery += " WHERE ZipCode IS NOT NULL "

                    SQLQuery += " SELECT * FROM #NearestCustomerCarrier WHERE CustomerId = " & CustomerId.ToString

                    SQLQuery += " drop table #CarriersInfo "
                    SQLQuery += " drop table #Distances "
                    SQLQuery += " drop table #CustomersInfo "
                    SQLQuery += " drop table #NearestCustomerCarrier "


                    DBConn.Open()
                    Try
                    DBComm.CommandText = SQLQuery
                    DBComm.Connection = DBConn
                    DataReader = DBComm.ExecuteReader
                    If DataReader.Read Then
                        ' A NULL CarrierId cannot be converted to the Integer, so this assignment
                        ' throws InvalidCastException.
                        CarrierId = DataReader("CarrierId")
                        If CarrierId < 0 Then
                            Throw New Exception("There is issue getting nearest carrier for '" & Customer.AccountNumber & "' on " & DeliveryDate.DayOfWeek.ToString & ".")
                        Else
                            ' Cleanup runs here and again in Finally; closing and disposing a
                            ' second time has no further effect.
                            DataReader.Close()
                            DBConn.Close()
                            DBComm.Dispose()
                            DBConn.Dispose()
                        End If
                    Else
                        DataReader.Close()
                        DBConn.Close()
                        DBComm.Dispose()
                        DBConn.Dispose()
                        Throw New Exception("There is issue getting nearest carrier for '" & Customer.AccountNumber & "' on " & DeliveryDate.DayOfWeek.ToString & ".")
                    End If
                    Finally
                        ' The reader is closed even when an exception came during the read, and
                        ' before the connection is closed.
                        If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
                        DBConn.Close()
                        DBComm.Dispose()
                        DBConn.Dispose()
                    End Try
                Else
                    Throw New Exception("There is no shipping service available to attend customer '" & Customer.AccountNumber & "' on " & DeliveryDate.DayOfWeek.ToString & ".")
                End If
            Else
                Throw New Exception("There is no shipping service available to attend customer '" & Customer.AccountNumber & "' on " & DeliveryDate.DayOfWeek.ToString & ".")
            End If
        Else
            Throw New Exception("There is no shipping service available to attend customer '" & Customer.AccountNumber & "' on " & DeliveryDate.DayOfWeek.ToString & ".")
        End If
        Return CarrierId
    End Function


    ''' <summary>
    ''' Loads one transport service by id, or returns Nothing when none matches. Errors propagate.
    ''' </summary>
    Public Function GetThinTransportService(ByVal TransportserviceId As Integer) As BusinessEntities.ThinTransportService
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim SQLQuery As String
        Dim ThinTransportService As BusinessEntities.ThinTransportService = Nothing
        DBConn.Open()
        DBComm.Connection = DBConn
        SQLQuery = "SELECT * FROM tblTransportServices WHERE TransportserviceId = " & TransportserviceId.ToString
        DBComm.CommandText = SQLQuery
        Try
            DataReader = DBComm.ExecuteReader
            If DataReader.Read Then
                ThinTransportService = Me.LoadThinTransportService(DataReader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close() : DataReader.Dispose()
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
        Return ThinTransportService
    End Function

    ''' <summary>
    ''' Passes a query for the whole of tblCarrierCodes to the base GetDataTable.
    ''' </summary>
    Public Function GetCarrierCodesDataTable() As DataTable
        Dim SQLQuery As Object = "SELECT * FROM tblCarrierCodes "
        Return GetDataTable(SQLQuery)
    End Function

    ''' <summary>
    ''' An overload of GetCarriers that returns a DataTable of CarrierId, ShortName and Name ordered
    ''' by ShortName, rather than entities.
    ''' </summary>
    Public Function GetCarriers() As DataTable
        Dim SQLQuery As String
        SQLQuery = "SELECT CarrierId, ShortName, Name FROM tblCarriers ORDER BY ShortName ASC"
        Return GetDataTable(SQLQuery)
    End Function


    ''' <summary>
    ''' Links a customer to a carrier on its own connection, with a new Id from GetNextID. Only the
    ''' carrier's Id is used. Any failure during execution returns False rather than throwing.
    ''' </summary>
    Public Function InsertCustomerCarrier(ByVal CustomerId As Integer, ByVal Carrier As BusinessEntities.Carrier) As Boolean
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim SQLQuery As String
        Dim NewId As Integer
        Dim Inserted As Boolean = False
        NewId = GetNextID("tblCustomersAndCarriers", "Id")

        SQLQuery = "INSERT INTO tblCustomersAndCarriers(Id, CustomerId, CarrierId) VALUES ("
        SQLQuery += NewId.ToString & ","
        SQLQuery += CustomerId.ToString & ","
        SQLQuery += CType(Carrier, Common.BusinessEntities.BusinessEntity).Id.ToString & ")"

        DBConn.Open()
        DBComm.Connection = DBConn
        DBComm.CommandText = SQLQuery
        Try
            DBComm.ExecuteNonQuery()
            Inserted = True
        Catch ex As Exception
            Inserted = False
        Finally
            DBConn.Close()
            DBComm.Dispose()
            DBConn.Dispose()
        End Try
        Return Inserted
    End Function

    ''' <summary>
    ''' Runs on the caller's command, so the insert uses whatever connection and transaction the
    ''' caller attached; this method opens, closes and disposes nothing. The Id still comes from
    ''' GetNextID, and that new Id is returned.
    ''' </summary>
    Public Function InsertCustomerCarrier(ByVal CustomerId As Integer, ByVal CarrierId As Integer, contextCommand As SqlClient.SqlCommand) As Integer
        Dim SQLQuery As String
        Dim NewId As Integer
        Dim Inserted As Boolean = False
        NewId = GetNextID("tblCustomersAndCarriers", "Id")

        SQLQuery = "INSERT INTO tblCustomersAndCarriers(Id, CustomerId, CarrierId) VALUES ("
        SQLQuery += NewId.ToString & ","
        SQLQuery += CustomerId.ToString & ","
        SQLQuery += CarrierId.ToString & ")"
        contextCommand.CommandText = SQLQuery
        Try
            contextCommand.ExecuteNonQuery()
            Return NewId
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the carrier linked to a customer in tblCustomersAndCarriers, or Nothing when there
    ''' is no link. With several links, TOP 1 without ORDER BY leaves the choice to the server.
    ''' </summary>
    Public Function GetCustomerCarrier(ByVal CustomerId As Integer) As BusinessEntities.Carrier
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim DataReader As IDataReader
        Dim SQLQuery As String
        SQLQuery = "SELECT * FROM tblCarriers WHERE CarrierId = ( "
        SQLQuery += " SELECT TOP 1 CarrierId FROM tblCustomersAndCarriers WHERE CustomerId = " & CustomerId.ToString & ")"
        DBConn.Open()
        DBComm.Connection = DBConn
        DBComm.CommandText = SQLQuery
        Try
            DataReader = DBComm.ExecuteReader
            If DataReader.Read Then
                GetCustomerCarrier = LoadCarrier(DataReader)
            Else
                GetCustomerCarrier = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close() : DataReader.Dispose()
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
    End Function

    Public Function GetCustomerCarriersDataTable() As DataTable
        Dim SQLQuery As Object = "SELECT * FROM tblCustomersAndCarriers "
        Return GetDataTable(SQLQuery)
    End Function
    ''' <summary>
    ''' Gives a carrier a GlobalId from NEWID() when it has none. The IS NULL test means a repeat
    ''' call leaves an existing value unchanged. No return value is assigned.
    ''' </summary>
    Public Function SetCarrierGlobalID(ByVal CarrierId As Integer)
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        DBConn.Open()
        DBComm.Connection = DBConn
        'Set the corresponding globalId if it is null
        DBComm.CommandText = "UPDATE tblCarriers SET GlobalId = newid() WHERE CarrierId = " & CarrierId.ToString & " AND GlobalId IS NULL "
        Try
            DBComm.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            DBConn.Close()
            DBComm.Dispose()
            DBConn.Dispose()
        End Try
    End Function


#Region "Transport Services"

    ''' <summary>
    ''' Maps a tblTransportServices row through the base Cast helper, using the Int32, String and
    ''' Boolean type codes. Every transport-service query in this class uses it.
    ''' </summary>
    Public Function LoadThinTransportService(ByVal DataReader As IDataReader) As BusinessEntities.ThinTransportService
        Dim ThinTransportService As New BusinessEntities.ThinTransportService
        CType(ThinTransportService, Common.BusinessEntities.BusinessEntity).Id = Common.DataAccess.DBManagerCommon.Cast(DataReader.Item("TransportServiceId"), TypeCode.Int32, False)
        ThinTransportService.Name = Common.DataAccess.DBManagerCommon.Cast(DataReader.Item("Name"), TypeCode.String, False)
        CType(ThinTransportService, Common.BusinessEntities.BusinessEntity).IsBuiltIn = Common.DataAccess.DBManagerCommon.Cast(DataReader.Item("IsBuiltIn"), TypeCode.Boolean, False)

        Return ThinTransportService
    End Function
    ''' <summary>
    ''' Returns all transport services in no fixed order. An empty table gives an empty list.
    ''' </summary>
    Public Function GetThinTransportServices() As List(Of BusinessEntities.ThinTransportService)
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim ThinTransportServices As New List(Of BusinessEntities.ThinTransportService)
        DBConn.Open()
        DBComm.Connection = DBConn
        DBComm.CommandText = "SELECT * FROM tblTransportServices"
        Try
            DataReader = DBComm.ExecuteReader
            Do While DataReader.Read
                Dim CarrierGroup As BusinessEntities.ThinTransportService = Me.LoadThinTransportService(DataReader)
                ThinTransportServices.Add(CarrierGroup)
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close() : DataReader.Dispose()
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
        Return ThinTransportServices
    End Function

    ''' <summary>
    ''' Inserts or updates a transport service, depending on whether its Id is -1. It works on the
    ''' object DeepClone returns. On insert that object receives the new Id from GetNextID, and it
    ''' is what the method returns, so callers should read the new Id from the return value.
    ''' </summary>
    Public Function SaveTransportService(ByVal TransportService As BusinessEntities.ThinTransportService) As BusinessEntities.ThinTransportService
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        TransportService = CType(CType(TransportService, Common.BusinessEntities.BusinessEntity).DeepClone, BusinessEntities.ThinTransportService)
        DBConn.Open()
        DBComm.Connection = DBConn
        Try

            ' An Id of -1 marks a new service, the same convention used for missing ids elsewhere
            ' in this class.
            If CType(TransportService, Common.BusinessEntities.BusinessEntity).Id = -1 Then
                CType(TransportService, Common.BusinessEntities.BusinessEntity).Id = GetNextID("tblTransportServices", "TransportserviceId")
                DBComm.CommandText = "INSERT INTO tblTransportServices " +
                                     "( TransportserviceId," +
                                     "Name," +
                                     "IsBuiltIn) " +
                                     "VALUES (" + FormatSQLString(CType(TransportService, Common.BusinessEntities.BusinessEntity).Id) + ", " +
                                     FormatSQLString(TransportService.Name) + ", " +
                                     FormatSQLString(CType(TransportService, Common.BusinessEntities.BusinessEntity).IsBuiltIn) +
                                     ")"
            Else
                DBComm.CommandText = "UPDATE tblTransportServices SET " +
                                     " Name = " + FormatSQLString(TransportService.Name) + ", " +
                                     " IsBuiltIn = " + FormatSQLString(CType(TransportService, Common.BusinessEntities.BusinessEntity).IsBuiltIn) +
                                     " WHERE TransportserviceId = " + FormatSQLString(CType(TransportService, Common.BusinessEntities.BusinessEntity).Id)

            End If
            DBComm.ExecuteNonQuery()
        Catch ex As Exception
            TransportService = Nothing
            Throw ex
        Finally
            DBConn.Close()
            DBComm.Dispose()
            DBConn.Dispose()
        End Try


        Return TransportService
    End Function

    ''' <summary>
    ''' Deletes by id through a SQL parameter. Returns False on any error, and True once the
    ''' statement runs, even if no row had that id.
    ''' </summary>
    Public Function DeleteTransportService(ByVal TransportServiceId As String) As Boolean
        Dim db As New SqlConnection(ConnString)
        Dim dbComm As New SqlCommand
        Dim SQLQuery As String = "DELETE FROM tblTransportServices WHERE TransportserviceId = @TransportServiceId"
        Try
            db.Open()
            dbComm = New SqlCommand(SQLQuery, db)
            dbComm.Parameters.AddWithValue("@TransportServiceId", TransportServiceId)
            dbComm.ExecuteNonQuery()
            DeleteTransportService = True
        Catch
            DeleteTransportService = False
        Finally
            dbComm.Dispose()
            db.Close()
            db.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the transport services linked to a carrier through tblCarriersAndTransportServices;
    ''' LoadCarrier calls this once per carrier row. A carrier with no links gives an empty list.
    ''' </summary>
    Public Function GetTransportServicesByCarrier(ByVal CarrierId As Integer) As List(Of BusinessEntities.ThinTransportService)
        Dim DBConn As New SqlConnection(ConnString)
        Dim DBComm As New SqlCommand
        Dim ThinTransportService As List(Of BusinessEntities.ThinTransportService)
        Dim DataReader As SqlDataReader
        ThinTransportService = New List(Of BusinessEntities.ThinTransportService)
        DBConn.Open()
        DBComm.Connection = DBConn
        ' CarrierId is an Integer, so the IN subquery filters by one numeric carrier id.
        DBComm.CommandText = "select * from tblTransportServices where TransportServiceId IN (SELECT TransportServiceId FROM tblCarriersAndTransportServices WHERE CarrierId = " & CarrierId.ToString & ")"
        Try
            DataReader = DBComm.ExecuteReader
            While DataReader.Read
                ThinTransportService.Add(LoadThinTransportService(DataReader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close() : DataReader.Dispose()
            DBConn.Close()
            DBConn.Dispose()
            DBComm.Dispose()
        End Try
        Return ThinTransportService
    End Function
#End Region
#End Region
End Class

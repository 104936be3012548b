' Reads and maintains customer groups and their child rows: variance times per product type,
' carrier group preferences, assigned users and daily product category contributions.
' UpdateCustomerGroup builds one dynamic statement per table and runs every step on the SqlCommand
' the caller passes in, so the caller decides the connection and any transaction that groups them.
' The other methods use the inherited GetDataTable and GetScalar helpers or open their own
' connection. GetPullDateCalculaTeByNewAndOldFunction depends on GetCustomerGroupSpecification for
' the pull date title, format, transit times and variance list, then turns a due date into a
' printable pull date.
Imports JalriNo.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.DataAccess
Imports JalriNo.DataAccess.PurchasingManagement
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Edi.DataAccess
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Tools
Imports System.Net.Mail
Imports System.Web
Imports GalviNor.Core
Imports GalviNor.Core.IO
Imports GalviNor.Core.Services
Imports GalviNor.Azure.EventGridV4
Imports JalriNo.Integration.Core
Imports JalriNo.Products.DataAccess

Partial Public Class DataManagerCustomers
    Inherits DataManagerCommon

    ''' <summary>
    ''' Rewrites a group row and replaces its child rows in order: the group update, product type
    ''' variance times, carrier group links, daily contributions and users. Integer ids use -1 to
    ''' mean "store NULL". Returns the GroupId it was given. Any failure propagates to the caller,
    ''' which may already have run some of these statements on the same command.
    ''' </summary>
    Public Function UpdateCustomerGroup(ByVal CompanyId As Integer, ByVal GroupId As Integer, ByVal Name As String, ByVal HeadquarterId As Integer,
                                        ByVal AccountManagerId As Integer, ByVal FacilitySalesPersonId As Integer, ByVal CreatedBy As String, ByVal Comments As String,
                                        ByVal VarianceTime As Integer(), ByVal MinDaysBeforeOrdering As Integer, ByVal ApplyOrderRestrictions As Boolean,
                                        ByVal DataTransferSystemId As Integer, ByVal PullDateTitle As String, ByVal PullDateFormat As String,
                                        ByVal CarrierGroupIds As String(), ByVal CustomerGroupCarrierGroupIds As String(), ByVal StoreAllocationEnabled As Boolean,
                                        ByVal EDITradingPartnerId As Integer, ByVal AccountNumber As String, ByVal PullDateType As Integer, ByVal ProductGettingMode As Integer,
                                        ByVal OrganizationId As Integer?, ByVal UseOrderIntegrationNumber As Boolean, ByVal UseCustomerGroupAccountNumber As Boolean,
                                        ByVal GroupType As Integer, ByVal ParentCustomerId As Integer?, ByVal dtCustomerGroupProductCategoryDailyContribution As DataTable,
                                        ByVal BOLRequiredForInvoicing As Boolean, Users As String(), ByVal contextCommand As SqlCommand) As Integer
        Dim strSql As String
        Dim strToday = DateTime.Today.ToShortDateString
        ' FormatToSQL is applied to each string before the string is concatenated into the
        ' statement with no surrounding quotes, so these variables must already hold the text in
        ' the form the SQL embeds.
        FormatToSQL(strToday)
        FormatToSQL(Name)
        FormatToSQL(Comments)
        FormatToSQL(PullDateTitle)
        FormatToSQL(PullDateFormat)
        FormatToSQL(AccountNumber)
        Try
            strSql = "UPDATE tblCustomerGroups Set "
            strSql &= " Name = " & Name
            If HeadquarterId <> -1 Then
                strSql &= ", HeadquarterId = " & HeadquarterId.ToString
            Else
                strSql &= ", HeadquarterId = NULL"
            End If
            If AccountManagerId <> -1 Then
                strSql &= ", AccountManagerId = " & AccountManagerId.ToString
            Else
                strSql &= ", AccountManagerId = NULL"
            End If
            If FacilitySalesPersonId <> -1 Then
                strSql &= ", FacilitySalesPersonId = " & FacilitySalesPersonId.ToString
            Else
                strSql &= ", FacilitySalesPersonId = NULL"
            End If
            strSql &= ", Comments = " & Comments
            strSql &= ", MinDaysBeforeOrdering = " & MinDaysBeforeOrdering.ToString
            ' CInt(True) is -1 in VB, so Math.Abs maps True to 1 and False to 0 for the bit
            ' column. The same pattern is used for the other booleans below.
            strSql &= ", ApplyOrderRestrictions = " & Math.Abs(CInt(ApplyOrderRestrictions)).ToString
            If DataTransferSystemId = -1 Then
                strSql &= ",DataTransferSystemId = NULL"
            Else
                strSql &= ",DataTransferSystemId = " & DataTransferSystemId.ToString
            End If
            strSql &= ", PullDateTitle = " & PullDateTitle & ", PullDateFormat = " & PullDateFormat
            strSql &= ", StoreAllocationEnabled = " & Math.Abs(CInt(StoreAllocationEnabled)).ToString
            If EDITradingPartnerId = -1 Then
                strSql &= ",EDITradingPartnerId = NULL"
            Else
                strSql &= ",EDITradingPartnerId = " & EDITradingPartnerId.ToString
            End If
            strSql &= ", AccountNumber = " & AccountNumber.ToString
            strSql &= ", PullDateType = " & PullDateType.ToString
            strSql &= ", ProductGettingMode = " & ProductGettingMode.ToString
            ' OrganizationId becomes NULL when it is either Nothing or -1. ParentCustomerId below
            ' becomes NULL only when it is Nothing, so a -1 there is written as -1.
            If OrganizationId Is Nothing OrElse OrganizationId = -1 Then
                strSql &= ",OrganizationId = NULL"
            Else
                strSql &= ",OrganizationId = " & OrganizationId.ToString
            End If
            strSql &= ", UseOrderIntegrationNumber = " & Math.Abs(CInt(UseOrderIntegrationNumber)).ToString
            strSql &= ", UseCustomerGroupAccountNumber = " & Math.Abs(CInt(UseCustomerGroupAccountNumber)).ToString
            strSql &= ", GroupType = " & GroupType.ToString
            If ParentCustomerId Is Nothing Then
                strSql &= ", ParentCustomerId = NULL"
            Else
                strSql &= ", ParentCustomerId = " & ParentCustomerId.ToString
            End If
            If BOLRequiredForInvoicing Then
                strSql &= ", BOLRequiredForInvoicing = 1"
            Else
                strSql &= ", BOLRequiredForInvoicing = 0"
            End If
            ' Both CompanyId and GroupId must match, so a GroupId that belongs to another company
            ' updates no group row. The child table statements that follow filter only by GroupId.
            strSql &= " WHERE CompanyId = " & CompanyId.ToString
            strSql &= " And GroupId = " & GroupId.ToString

            contextCommand.CommandText = strSql
            contextCommand.ExecuteNonQuery()

            ' Variance times are replaced wholesale: all existing rows for the group are removed,
            ' then one row is inserted per array element.
            strSql = "DELETE FROM tblCustomerGroupsAndProductTypes "
            strSql &= " WHERE GroupId = " & GroupId.ToString
            contextCommand.CommandText = strSql
            contextCommand.ExecuteNonQuery()
            ' The product type id is the element's position in the array. For example,
            ' VarianceTime {2, 3, -1} inserts (G,0,2), (G,1,3) and (G,2,-1). A Nothing array
            ' leaves the group with no variance rows.
            Dim ProductTypeId = 0
            If Not VarianceTime Is Nothing Then
                For Each intVarianceTime As Integer In VarianceTime
                    strSql = "INSERT INTO tblCustomerGroupsAndProductTypes (GroupId, ProductTypeId, VarianceTime) VALUES "
                    strSql &= "(" & GroupId.ToString & "," & ProductTypeId & "," & intVarianceTime & ")"
                    contextCommand.CommandText = strSql
                    contextCommand.ExecuteNonQuery()
                    ProductTypeId += 1

                Next
            End If

            ' Collects the link ids that must survive, both updated and newly inserted, as a comma
            ' list. The delete after the loop removes every other link of this group.
            Dim IdsInserted As String = ""
            If Not CarrierGroupIds Is Nothing Then
                Dim PreferenceOrder As Integer = 0
                Dim Count As Integer = 0
                ' CarrierGroupIds and CustomerGroupCarrierGroupIds are parallel arrays read by the
                ' same Count index, so the second must be at least as long as the first. A "-1"
                ' entry means the carrier has no link row yet. PreferenceOrder follows array order
                ' starting at 0.
                For Each SingleCarrier As String In CarrierGroupIds
                    If CustomerGroupCarrierGroupIds(Count) = "-1" Then
                        strSql = "INSERT INTO tblCustomerGroupsAndCarrierGroups (CustomerGroupId, CarrierGroupId, PreferenceOrder) VALUES"
                        strSql &= "(" & GroupId.ToString & "," & CInt(SingleCarrier).ToString & "," & PreferenceOrder & ")"
                        contextCommand.CommandText = strSql
                        contextCommand.ExecuteNonQuery()

                        ' @@IDENTITY is read on the same command right after the insert to get the
                        ' new link's id, so it can be kept out of the delete below.
                        strSql = "Select @@IDENTITY"
                        contextCommand.CommandText = strSql
                        Dim iCustomerGroupCarrierGroupId As Integer = contextCommand.ExecuteScalar

                        IdsInserted += iCustomerGroupCarrierGroupId & ","
                    Else
                        strSql = "UPDATE tblCustomerGroupsAndCarrierGroups Set "
                        strSql &= " CustomerGroupId = " & GroupId.ToString
                        strSql &= ", CarrierGroupId = " & CInt(SingleCarrier).ToString
                        strSql &= ", PreferenceOrder = " & PreferenceOrder.ToString
                        ' The existing link is matched by its own id and by the group. Its carrier
                        ' and preference order are overwritten with the values at this array
                        ' position.
                        strSql &= " WHERE CustomerGroupCarrierGroupId = " & CInt(CustomerGroupCarrierGroupIds(Count)).ToString
                        strSql &= " And CustomerGroupId = " & GroupId.ToString

                        contextCommand.CommandText = strSql
                        contextCommand.ExecuteNonQuery()
                        IdsInserted += CInt(CustomerGroupCarrierGroupIds(Count)).ToString & ","
                    End If
                    PreferenceOrder += 1
                    Count += 1
                Next
            End If
            ' Trims the trailing comma. For example, "15,22," becomes "15,22".
            If Len(IdsInserted) > 0 Then
                IdsInserted = IdsInserted.Substring(0, IdsInserted.Length - 1)
            End If
            strSql = "DELETE FROM tblCustomerGroupsAndCarrierGroups "
            ' With no surviving ids, either because CarrierGroupIds was Nothing or empty, every
            ' carrier link of the group is deleted. Otherwise only links outside the list are
            ' deleted. For example, carriers {"7","9"} with link ids {"15","-1"} update link 15 to
            ' carrier 7 at preference 0 and insert carrier 9 at preference 1. If the insert
            ' returned 22, all other links of the group are then removed.
            If IdsInserted = "" Then
                strSql &= " WHERE CustomerGroupId = " & GroupId.ToString
            Else
                strSql &= " WHERE CustomerGroupCarrierGroupId Not In (" & IdsInserted & ")"
                strSql &= " And CustomerGroupId = " & GroupId.ToString
            End If
            contextCommand.CommandText = strSql
            contextCommand.ExecuteNonQuery()

            Dim iGroupId As Integer? = GroupId

            ' The nullable copy of GroupId is passed with Nothing as the second argument, on the
            ' same command, so the contributions are saved alongside the other changes.
            SaveCustomerGroupProductCategoriesDailyContribution(iGroupId, Nothing, dtCustomerGroupProductCategoryDailyContribution, contextCommand)

            ' A Nothing Users array leaves the group's users untouched. A non-null array first
            ' deletes all existing user links, so an empty array clears them.
            If Users IsNot Nothing Then
                Dim UsersString = DataManagerGeneral.ArrayToString(Users, ",")
                strSql = "DELETE tblCustomerGroupsUsers WHERE CustomerGroupId = " & GroupId.ToString
                contextCommand.CommandText = strSql
                contextCommand.ExecuteNonQuery()

                If UsersString <> "" Then
                    For Each userId In Users
                        ' Each user row takes its key from GetNextID on the same command, one call
                        ' per inserted row. Each userId goes through CInt, so a non-numeric id
                        ' throws partway through the loop.
                        Dim newCustomerGroupUserId As Integer = GetNextID("tblCustomerGroupsUsers", "CustomerGroupUserId", contextCommand)
                        strSql = "INSERT INTO tblCustomerGroupsUsers (CustomerGroupUserId, CustomerGroupId, UserId) "
                        strSql &= " VALUES (" & newCustomerGroupUserId.ToString.Trim & "," & iGroupId.ToString.Trim & "," & CInt(userId).ToString & ")"
                        contextCommand.CommandText = strSql
                        contextCommand.ExecuteNonQuery()
                    Next
                End If
            End If


            Return GroupId
        Catch Exc As Exception
            Throw Exc
        End Try

    End Function
    ''' <summary>
    ''' Opens its own connection rather than using a caller's command, and delegates the whole
    ''' removal to the DeleteCustomerGroup stored procedure. It returns True whenever the call
    ''' completes, so a failure reaches the caller as an exception and never as False.
    ''' </summary>
    Public Function DeleteCustomerGroup(ByVal GroupId As Integer) As Boolean
        Using sqlConnectionSTL As New SqlConnection(ConnectionString)
            Using sqlCommandSTL As New SqlCommand("[dbo].[DeleteCustomerGroup]", sqlConnectionSTL)
                sqlCommandSTL.Connection.Open()
                sqlCommandSTL.CommandType = CommandType.StoredProcedure
                sqlCommandSTL.Parameters.AddWithValue("@CustomerGroupId", GroupId)
                sqlCommandSTL.ExecuteNonQuery()
                ' Retornar el éxito del proceso
                Return True
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Lists the company's customers that are not yet placed in any group, either as a distribution
    ''' center of a group or as a store under a center. Customers in strCustomersAdded are excluded
    ''' as well, and results are sorted by name.
    ''' </summary>
    Public Function GetCustomersNotInGroup(ByVal CompanyId As Integer, ByVal strCustomersAdded As String, ByVal strCustomerRemoved As String) As DataTable
        Dim CenterRow As DataRow
        Dim strSql As String = ""
        Dim strWhere As String = ""

        ' The table variable gathers every center id and store id already linked for the company.
        ' UNION removes duplicates before the NOT IN check.
        strSql = " Declare @Customer TABLE (customerId int);"

        strSql &= " INSERT INTO @Customer"
        strSql &= " Select CenterId As CustomerId FROM qryCustomerGroupsAndCenters "
        strSql &= " WHERE CompanyId = " & CompanyId.ToString
        strSql &= " UNION "
        strSql &= " Select StoreId As CustomerId FROM qryCustomerCentersAndStores "
        strSql &= " WHERE CompanyId = " & CompanyId.ToString

        strSql &= "Select CustomerId, Name FROM tblCustomers "
        strSql &= " WHERE CompanyId = " & CompanyId.ToString
        strSql &= " And Not CustomerId In (Select * FROM @Customer)"
        If strCustomersAdded <> String.Empty Then
            ' Each comma-separated entry is converted with CInt, so "4,9" produces "Not CustomerId
            ' In (4,9)". A blank or non-numeric entry throws before any query runs.
            strSql &= " And Not CustomerId In (" & String.Join(",", strCustomersAdded.Split(","c).Select(Function(id) CInt(id).ToString)) & ")"
        End If
        strSql &= " ORDER BY Name"

        Return GetDataTable(strSql)

    End Function
    Public Function GetCustomerGroup(ByVal GroupId As Integer) As DataTable
        Dim strSql As String

        strSql = "Select * FROM tblCustomerGroups WHERE GroupId = " & GroupId.ToString

        Return GetDataTable(strSql)

    End Function
    ''' <summary>
    ''' Returns -1 when the customer does not exist or has no group, because GetScalar yields
    ''' Nothing or DBNull in those cases.
    ''' </summary>
    Public Function GetCustomerGroupIdByCustomerId(ByVal CustomerId As Integer) As Integer
        Dim dtCustomerGroupId As DataTable
        Dim strSql As String
        Dim dtCustomerGroupIdValue As Object
        Dim CustomerGroupId As Integer = -1

        'Get the CustomerGroupId
        strSql = "Select CustomerGroupId FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString
        dtCustomerGroupIdValue = GetScalar(strSql)
        If dtCustomerGroupIdValue Is Nothing OrElse dtCustomerGroupIdValue Is DBNull.Value Then
            CustomerGroupId = -1
        Else
            CustomerGroupId = Integer.Parse(dtCustomerGroupIdValue)
        End If
        Return CustomerGroupId

    End Function
    Public Function GetCustomerGroupByName(ByVal Name As String) As DataRow

        Dim dtCustomerGroup As DataTable
        Dim strSql As String

        ' RTRIM on the stored name lets a row whose name has trailing spaces still match. Only the
        ' first matching row is returned, and Nothing is returned when none match.
        strSql = "Select * FROM tblCustomerGroups WHERE RTRIM(Name) = " & FormatSQLString(Name)

        dtCustomerGroup = GetDataTable(strSql)
        If dtCustomerGroup.Rows.Count > 0 Then
            Return dtCustomerGroup.Rows(0)
        Else
            Return Nothing
        End If

    End Function

    Public Function GetCustomerGroups(ByVal CustomerGroupIds As String) As DataTable
        Dim strSql As String

        ' This is a substring test, so any occurrence of the text "-1" in the list returns every
        ' group with no filter. Otherwise each entry goes through CInt before it is joined into
        ' the IN list.
        If CustomerGroupIds.IndexOf("-1") >= 0 Then
            strSql = "Select * FROM tblCustomerGroups "
        Else
            strSql = "Select * FROM tblCustomerGroups WHERE GroupId In(" & String.Join(",", CustomerGroupIds.Split(","c).Select(Function(id) CInt(id).ToString)) & ")"
        End If

        Return GetDataTable(strSql)

    End Function

    Public Function GetCustomerGroups(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSql As String

        ' A zero-row query supplies the table's column names, so SortBy can be checked against
        ' real columns before it is placed in ORDER BY.
        Dim dtColumns As DataTable = GetDataTable("Select TOP 0 * FROM tblCustomerGroups")
        ' A Nothing or blank SortBy becomes an empty name, which no column has, so it raises the
        ' ArgumentException.
        Dim strSortBy As String = If(SortBy, String.Empty).Trim
        If Not dtColumns.Columns.Contains(strSortBy) Then
            Throw New ArgumentException("Unknown sort column.", NameOf(SortBy))
        End If
        ' SortMode must be blank, ASC or DESC after trimming and uppercasing. Blank leaves SQL
        ' Server's default ascending order.
        Dim strSortMode As String = If(SortMode, String.Empty).Trim.ToUpperInvariant
        If strSortMode <> String.Empty AndAlso strSortMode <> "ASC" AndAlso strSortMode <> "DESC" Then
            Throw New ArgumentException("Unknown sort mode.", NameOf(SortMode))
        End If

        strSql = "Select * FROM tblCustomerGroups WHERE CompanyId = " & CompanyId.ToString
        ' The column name is taken from the schema rather than from the argument, and any "]" is
        ' doubled inside the brackets. For example, SortBy "Name" with SortMode " desc" yields
        ' "ORDER BY [Name] DESC".
        strSql &= " ORDER BY [" & dtColumns.Columns(strSortBy).ColumnName.Replace("]", "]]") & "] " & strSortMode


        Return GetDataTable(strSql)

    End Function

    Public Function GetCustomerGroups() As DataTable
        Dim strSql As String


        strSql = " Select * FROM tblCustomerGroups ORDER BY Name "

        Return GetDataTable(strSql)

    End Function

    ''' <summary>
    ''' Returns the distribution centers of one group with their shipping, invoicing and vendor
    ''' management settings, sorted by center name.
    ''' </summary>
    Public Function GetDistributionCenters(ByVal GroupId As Integer) As DataTable
        Dim strSql As String

        strSql = "Select CenterId, DistributionCenter, ShippingMode, InvoicingMode, HasVendorManagement "
        strSql &= "FROM qryCustomerGroupsAndCenters WHERE GroupId = " & GroupId.ToString
        strSql &= " ORDER BY DistributionCenter ASC"

        Return GetDataTable(strSql)
    End Function
    ''' <summary>
    ''' Returns every store under the group's distribution centers, each with its center.
    ''' </summary>
    Public Function GetStoresByGroup(ByVal GroupId As Integer) As DataTable
        Dim strSql As String

        strSql = "Select CenterId, DistributionCenter, StoreId, Store "
        strSql &= " FROM qryCustomerCentersAndStores WHERE GroupId = " & GroupId.ToString
        strSql &= " ORDER BY GroupId, Store ASC"

        Return GetDataTable(strSql)

    End Function
    ''' <summary>
    ''' Returns the stores of one distribution center with that center's invoicing, shipping and
    ''' vendor management settings.
    ''' </summary>
    Public Function GetStoresByCenter(ByVal CenterId As Integer) As DataTable
        Dim strSql As String

        strSql = "Select CenterId, DistributionCenter, StoreId, Store, InvoicingMode, ShippingMode, HasVendorManagement "
        strSql &= " FROM qryCustomerCentersAndStores WHERE CenterId = " & CenterId.ToString
        strSql &= " ORDER BY GroupId, Store, InvoicingMode, ShippingMode, HasVendorManagement ASC"

        Return GetDataTable(strSql)

    End Function
    ''' <summary>
    ''' Fills the ByRef outputs through separate queries on one connection it opens and closes
    ''' itself. It reads the customer's group pull date title and format, the customer's two transit
    ''' times, and the group's variance time per product type. The function itself returns nothing.
    ''' </summary>
    Public Function GetCustomerGroupSpecification(ByVal CustomerId As Integer, ByRef PullDateTitle As String,
                                                  ByRef PullDateFormat As String, ByRef TransitTime1 As Integer,
                                                  ByRef TransitTime2 As Integer, ByRef ProductTypes As List(Of DataManagerProducts.ProductType))
        Dim strSql As String
        Dim CnGroup As New SqlConnection(ConnectionString)
        Dim CmdGroup As New SqlCommand
        Dim RtGroup As SqlDataReader
        Try
            Dim ProductType As DataManagerProducts.ProductType
            Try
                CnGroup.Open()
                strSql = "Select PullDateTitle FROM tblCustomerGroups"
                strSql &= " WHERE GroupId = (Select GroupId FROM qryGroupsAndCustomers WHERE CustomerId = " & CustomerId.ToString & ")"
                CmdGroup = CnGroup.CreateCommand
                CmdGroup.CommandText = strSql
                CmdGroup.CommandType = CommandType.Text
                ' Each scalar query runs twice, once for the DBNull check and once to read the
                ' value. When no row matches, ExecuteScalar returns Nothing, which passes the
                ' check, so the string outputs become Nothing and CInt turns the transit times
                ' into 0.
                If Not CmdGroup.ExecuteScalar Is DBNull.Value Then
                    PullDateTitle = CmdGroup.ExecuteScalar
                Else
                    PullDateTitle = ""
                End If

                strSql = "Select PullDateFormat FROM tblCustomerGroups"
                strSql &= " WHERE GroupId = (Select GroupId FROM qryGroupsAndCustomers WHERE CustomerId = " & CustomerId.ToString & ")"
                CmdGroup = New SqlCommand
                CmdGroup = CnGroup.CreateCommand
                CmdGroup.CommandText = strSql
                CmdGroup.CommandType = CommandType.Text
                If Not CmdGroup.ExecuteScalar Is DBNull.Value Then
                    PullDateFormat = CmdGroup.ExecuteScalar
                Else
                    PullDateFormat = ""
                End If
                strSql = "Select TransitTime1 FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString

                CmdGroup = New SqlCommand
                CmdGroup = CnGroup.CreateCommand
                CmdGroup.CommandText = strSql
                CmdGroup.CommandType = CommandType.Text
                If Not CmdGroup.ExecuteScalar Is DBNull.Value Then
                    TransitTime1 = CInt(CmdGroup.ExecuteScalar)
                Else
                    TransitTime1 = 0
                End If
                strSql = "Select TransitTime2 FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString

                CmdGroup = New SqlCommand
                CmdGroup = CnGroup.CreateCommand
                CmdGroup.CommandText = strSql
                CmdGroup.CommandType = CommandType.Text
                If Not CmdGroup.ExecuteScalar Is DBNull.Value Then
                    TransitTime2 = CInt(CmdGroup.ExecuteScalar)
                Else
                    TransitTime2 = 0
                End If
                'Get the variance times
                strSql = "Select * FROM tblCustomerGroupsAndProductTypes "
                strSql &= " WHERE GroupId = (Select GroupId FROM qryGroupsAndCustomers WHERE CustomerId = " & CustomerId.ToString & ")"

                CmdGroup = New SqlCommand
                CmdGroup = CnGroup.CreateCommand
                CmdGroup.CommandText = strSql
                CmdGroup.CommandType = CommandType.Text
                RtGroup = CmdGroup.ExecuteReader

                ' Rows are appended to the list the caller passed. The list is not cleared first,
                ' and the reader order is whatever the server returns.
                While RtGroup.Read
                    ProductType = New DataManagerProducts.ProductType
                    ProductType.Id = CInt(RtGroup.Item("ProductTypeId"))
                    ProductType.VarianceTime = RtGroup.Item("VarianceTime")
                    ProductTypes.Add(ProductType)
                End While
                'Just in the cases there is no rows (Historical Data)
                If ProductTypes.Count = 0 Then
                    ' Adds five placeholder types, ids 0 through 4, whose VarianceTime of -1 makes
                    ' the pull date calculation return an empty string. They are added only when
                    ' the list is still empty, so a caller's pre-filled list suppresses them.
                    For i = 0 To 4
                        ProductType = New DataManagerProducts.ProductType
                        ProductType.Id = i
                        ProductType.VarianceTime = -1
                        ProductTypes.Add(ProductType)
                    Next
                End If
            Catch InnerExc As Exception
                Throw
            End Try

        Finally
            ' The reader is closed only if it was opened and is still open. The connection and
            ' command are disposed whether or not a query failed.
            If Not RtGroup Is Nothing AndAlso Not RtGroup.IsClosed Then
                RtGroup.Close()
            End If
            CnGroup.Close()
            CmdGroup.Dispose()
            CnGroup.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Computes the printable pull date for one order line. It loads the group specification,
    ''' chooses the variance days, adds them and both transit times to DueDate, and formats the
    ''' result by the group's format and pull date type. It returns an empty string when the chosen
    ''' variance is -1.
    ''' </summary>
    Public Function GetPullDateCalculaTeByNewAndOldFunction(ByVal CustomerId As Integer, ByRef PullDateTitle As String,
                                                            ByRef PullDateFormat As String, ByRef TransitTime1 As Integer,
                                                            ByRef TransitTime2 As Integer, ByVal drLines As DataRow,
                                                            ByVal DueDate As DateTime, ByVal Slot As String, Optional ByVal VarianceDays As Integer? = Nothing) As String
        Dim PullDate As DateTime
        Dim MyDate As String
        Dim DBManager As New DBManagerGeneral(ConnectionString)
        Dim ProductTypes As New List(Of DataManagerProducts.ProductType)
        ' This also sets the caller's PullDateTitle, PullDateFormat and transit time variables
        ' through the ByRef parameters.
        GetCustomerGroupSpecification(CustomerId, PullDateTitle, PullDateFormat, TransitTime1, TransitTime2, ProductTypes)
        'Get DeliveryByNewFunction
        Dim ProductSpecificVarianceDays As Integer? = GetVarianceDaysRecipeIdentifier(CustomerId, Slot)
        Dim PullDateType = GetCustomerGroupPullDateType(CustomerId)
        ' The line's ProductId is used as a position in the list, which lines up with the ids 0,
        ' 1, 2 and so on written by UpdateCustomerGroup and with the 0 to 4 placeholders. This
        ' overwrites whatever VarianceDays the caller passed.
        VarianceDays = ProductTypes((drLines("ProductId"))).VarianceTime
        ' A non-Nothing result from GetVarianceDaysRecipeIdentifier for the customer and slot
        ' takes precedence over the product type variance.
        If ProductSpecificVarianceDays IsNot Nothing Then VarianceDays = ProductSpecificVarianceDays
        If VarianceDays <> -1 Then
            ' For example, a due date on the 10th with variance 2 and transit times 1 and 1 gives
            ' a pull date on the 14th.
            PullDate = DueDate.AddDays(VarianceDays + TransitTime1 + TransitTime2)
            If PullDateFormat.Trim = "d" Then
                Dim _day As Integer = PullDate.Day
                ' With the "d" format only the day's last digit is kept for two-digit days, so day
                ' 14 gives "4" and day 31 gives "1". Days below 10 are used whole. The title is
                ' prefixed in both branches.
                If _day >= 10 Then
                    MyDate = PullDateTitle & _day.ToString.Substring(1)
                Else
                    MyDate = PullDateTitle & _day.ToString
                End If
            Else
                MyDate = PullDateTitle & PullDate.ToString(PullDateFormat)
            End If
        Else
            MyDate = ""
        End If
        ' For the Julian day type, the pull date text is passed to GetJulianDay and the result is
        ' formatted with PullDateFormat through VB Format. This replaces the titled value built
        ' above, so the title is not included.
        If PullDateType = PullDateTypeEnum.JulianDay AndAlso VarianceDays <> -1 Then
            MyDate = PullDate.ToString()
            MyDate = Format(DBManager.GetJulianDay(MyDate), PullDateFormat.ToString())
        End If


        Return MyDate

    End Function
End Class

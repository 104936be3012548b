' Saves an edited customer group and the data linked to it inside one SQL transaction, then pushes
' selected group settings down to the group's customers through a stored procedure.
' UpdateCustomerGroup builds each statement as text on one StringBuilder and runs it through one
' SqlCommand bound to the transaction, clearing the builder between statements. The steps run in
' this order: the group row, product-type variance times, carrier-group links, daily contribution
' rows, group users and customer-user links. Any exception rolls the whole transaction back and
' becomes a False result. The two stored-procedure wrappers each open their own connection and
' rethrow failures as a plain Exception carrying only the message.
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class DataManagerCustomers
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns True only when every step, including the closing call to
    ''' UpdateCustomersInCustomerGroup, finishes and the transaction commits; any failure returns
    ''' False and the exception is discarded. Integer ids use -1 to mean "store NULL", nullable ones
    ''' use Nothing, and booleans are written as 1 or 0. CarrierGroupIds and
    ''' CustomerGroupCarrierGroupIds are read by position, so the second must be at least as long as
    ''' the first.
    ''' </summary>
    Public Function UpdateCustomerGroup(ByVal CompanyId As Integer,
                                        ByVal GroupId As Integer,
                                        ByVal Name As String,
                                        ByVal HeadquarterId As Integer,
                                        ByVal AccountManagerId As Integer,
                                        ByVal FacilitySalesPersonId As Integer,
                                        ByVal CreatedBy As String,
                                        ByVal Comments As String,
                                        ByVal VarianceTime As Integer(),
                                        ByVal MinDaysBeforeOrdering As Integer,
                                        ByVal ApplyOrderRestrictions As Boolean,
                                        ByVal DataTransferSystemId As Integer,
                                        ByVal PullDateTitle As String,
                                        ByVal PullDateFormat As String,
                                        ByVal CarrierGroupIds As String(),
                                        ByVal CustomerGroupCarrierGroupIds As String(),
                                        ByVal StoreAllocationEnabled As Boolean,
                                        ByVal EDITradingPartnerId As Integer,
                                        ByVal AccountNumber As String,
                                        ByVal PullDateType As Integer,
                                        ByVal ProductGettingMode As Integer,
                                        ByVal OrganizationId As Integer?,
                                        ByVal UseOrderIntegrationNumber As Boolean,
                                        ByVal UseCustomerGroupAccountNumber As Boolean,
                                        ByVal GroupType As Integer,
                                        ByVal ParentCustomerId As Integer?,
                                        ByVal dtCustomerGroupProductCategoryDailyContribution As DataTable, ByVal BOLRequiredForInvoicing As Boolean,
                                        ByVal Users As String(),
                                        ByVal BOLAcceptanceMode As Integer,
                                        ByVal DefaultSingleBillOfLadingDocument As Integer?,
                                        ByVal DefaultMultiBillOfLadingDocument As Integer?,
                                        AllocationManagerId As Integer, FinalProductScanningMode As Integer,
                                        ByVal AllowCreateInvoicesWithoutShipping As Boolean,
                                        ByVal ApprovalRequired As Boolean, ByVal IsBonded As Boolean,
                                        ByVal DueDateCalculationDay As Integer,
                                        ByVal PullDateCalculationDay As Integer,
                                        ByVal JulianDateCalculationDay As Integer,
                                        ByVal JulianDateTitle As String,
                                        ByVal DefaultStorageZone As Integer,
                                        ByVal DaysPlannedDateToDueDate As Integer,
                                        ByVal InvoiceTypeId As Integer,
                                        ByVal UPCCharLength As Integer,
                                        ByVal RequiresPalletLabel As Boolean,
                                        ByVal MandatorySlot As Boolean,
                                        ByVal ThirdPartyServicesType As Integer,
                                        ByVal DSDBehavior As Boolean,
                                        ByVal RequieredPalletLabel As Boolean,
                                        ByVal CompanyPrefix As String,
                                        ByVal SupplierVendorCode As String,
                                        ByVal DefaultOrderType As Integer,
                                        ByVal ConsolidateDocuments As Boolean,
                                        ByVal GroupMethod As String,
                                        ByVal SingleOrderIsDraft As Boolean,
                                        ByVal PullDateAndPullDateTittleValidation As Boolean,
                                        ByVal PrebooksPOsSimultaneously As Boolean,
                                        ByVal requiredBOLForInvoicing As Integer,
                                        ByVal PalletLabel As Integer,
                                        ByVal MultiStorePalletLabel As Integer,
                                        ByVal Department As String,
                                        ByVal TemperatureBOL As String,
                                        ByVal IsDirectImport As Boolean,
                                        ByVal ARCustomerNumber As String) As Boolean
        Dim sql As StringBuilder = New StringBuilder()
        ' The connection and command are shared by every statement below and by the helper calls
        ' that receive oCommand, so all of them run in the same transaction.
        Dim oConnection As New SqlConnection(_cnWebFlowerMaterials)
        Dim oCommand As New SqlCommand
        Dim oTransaction As SqlTransaction

        Dim currentDate As String = DateTime.Today.ToShortDateString()
        Dim groupIdValue As Integer?
        Dim acutionByOrg As Integer? = Nothing
        Dim disAllowEdi As Boolean?
        ' setNull holds the literal text placed after "DefaultStorageZone =", either NULL or the
        ' number.
        Dim setNull As String


        ' -1 is the sentinel for no storage zone: 7 gives "DefaultStorageZone = 7", and -1 gives
        ' "DefaultStorageZone = NULL".
        If DefaultStorageZone = -1 Then
            setNull = "NULL"
        Else
            setNull = DefaultStorageZone.ToString()
        End If

        Try
            oConnection.Open()
            ' If Open throws, oTransaction stays Nothing, which is why the Catch and Finally
            ' blocks test it before use.
            oTransaction = oConnection.BeginTransaction()

            oCommand.Connection = oConnection
            oCommand.Transaction = oTransaction
            oCommand.CommandType = CommandType.Text

            ' Free-text values go in as parameters, while numbers and flags are formatted straight
            ' into the SQL text.
            sql.Append("UPDATE tblCustomerGroups Set ")
            sql.Append(" Name =  @Name")
            oCommand.Parameters.AddWithValue("@Name", If(Name, String.Empty))
            ' AccountManagerId, FacilitySalesPersonId, DataTransferSystemId, EDITradingPartnerId
            ' and AllocationManagerId use the same -1 pattern: 42 yields "HeadquarterId = 42", and
            ' -1 yields "HeadquarterId = NULL".
            If Not HeadquarterId = -1 Then
                sql.AppendFormat(", HeadquarterId = {0}", HeadquarterId.ToString())
            Else
                sql.Append(", HeadquarterId = NULL")
            End If
            If Not AccountManagerId = -1 Then
                sql.AppendFormat(", AccountManagerId = {0}", AccountManagerId.ToString())
            Else
                sql.Append(", AccountManagerId = NULL")
            End If
            If Not FacilitySalesPersonId = -1 Then
                sql.AppendFormat(", FacilitySalesPersonId = {0}", FacilitySalesPersonId.ToString())
            Else
                sql.Append(", FacilitySalesPersonId = NULL")
            End If
            sql.Append(", Comments = @Comments")
            oCommand.Parameters.AddWithValue("@Comments", If(Comments, String.Empty))
            sql.AppendFormat(", MinDaysBeforeOrdering = {0}", MinDaysBeforeOrdering.ToString())
            ' In VB CInt(True) is -1 and CInt(False) is 0, so Math.Abs turns the Boolean into 1 or
            ' 0; every flag written with this conversion follows the same rule.
            sql.AppendFormat(", ApplyOrderRestrictions = {0}", Math.Abs(CInt(ApplyOrderRestrictions)).ToString())
            If DataTransferSystemId = -1 Then
                sql.Append(",DataTransferSystemId = NULL")
            Else
                sql.AppendFormat(",DataTransferSystemId = {0}", DataTransferSystemId.ToString())
            End If
            sql.Append(", PullDateTitle = @PullDateTitle, PullDateFormat =@PullDateFormat")
            oCommand.Parameters.AddWithValue("@PullDateTitle", If(PullDateTitle, String.Empty))
            oCommand.Parameters.AddWithValue("@PullDateFormat", If(PullDateFormat, String.Empty))
            sql.AppendFormat(", StoreAllocationEnabled = {0}", Math.Abs(CInt(StoreAllocationEnabled)).ToString())
            If EDITradingPartnerId = -1 Then
                sql.Append(",EDITradingPartnerId = NULL")
            Else
                sql.AppendFormat(",EDITradingPartnerId = {0}", EDITradingPartnerId.ToString())
            End If
            sql.Append(", AccountNumber = @AccountNumber")
            ' AccountNumber has no Nothing fallback, so a null value throws here, which rolls back
            ' the transaction and returns False; JulianDateTitle further down behaves the same
            ' way.
            oCommand.Parameters.AddWithValue("@AccountNumber", AccountNumber.ToString())
            sql.AppendFormat(", PullDateType = {0}", PullDateType.ToString())
            sql.AppendFormat(", ProductGettingMode = {0}", ProductGettingMode.ToString())

            ' Comparing a Nullable Integer with -1 gives Nothing when OrganizationId has no value,
            ' True for -1, and False for any other number.
            disAllowEdi = OrganizationId = -1

            ' Folding the no-value case into True means disAllowEdi always has a value at the If
            ' below: Nothing or -1 writes NULL, and 5 writes "OrganizationId = 5".
            disAllowEdi = If(Not OrganizationId.HasValue, True, disAllowEdi)

            If disAllowEdi Then
                sql.Append(",OrganizationId = NULL")
            Else
                sql.AppendFormat(",OrganizationId = {0}", OrganizationId.ToString())
            End If

            sql.AppendFormat(", UseOrderIntegrationNumber = {0}", Math.Abs(CInt(UseOrderIntegrationNumber)).ToString())
            sql.AppendFormat(", UseCustomerGroupAccountNumber = {0}", Math.Abs(CInt(UseCustomerGroupAccountNumber)).ToString())
            sql.AppendFormat(", GroupType = {0}", GroupType.ToString())

            ' ParentCustomerId and the two default bill of lading documents are nullable, so
            ' Nothing, not -1, means NULL for them.
            If ParentCustomerId.HasValue Then
                sql.AppendFormat(", ParentCustomerId = {0}", ParentCustomerId.ToString())
            Else
                sql.Append(", ParentCustomerId = NULL")
            End If

            ' The BOLRequiredForInvoicing column is filled from the Integer argument
            ' requiredBOLForInvoicing.
            sql.AppendFormat(", BOLRequiredForInvoicing = {0}", requiredBOLForInvoicing.ToString())
            sql.AppendFormat(", BOLAcceptanceMode = {0}", BOLAcceptanceMode.ToString().Trim)
            If DefaultSingleBillOfLadingDocument.HasValue Then
                sql.AppendFormat(", DefaultSingleBillOfLadingDocument = {0}", DefaultSingleBillOfLadingDocument.ToString)
            Else
                sql.Append(", DefaultSingleBillOfLadingDocument = NULL")
            End If
            If DefaultMultiBillOfLadingDocument.HasValue Then
                sql.AppendFormat(", DefaultMultiBillOfLadingDocument = {0}", DefaultMultiBillOfLadingDocument.ToString)
            Else
                sql.Append(", DefaultMultiBillOfLadingDocument = NULL")
            End If
            If Not AllocationManagerId = -1 Then
                sql.AppendFormat(", AllocationManagerId = {0}", AllocationManagerId.ToString())
            Else
                sql.Append(", AllocationManagerId = NULL")
            End If
            sql.AppendFormat(", FinalProductScanningMode = {0}", FinalProductScanningMode.ToString())
            If AllowCreateInvoicesWithoutShipping Then
                sql.Append(", AllowCreateInvoicesWithoutShipping = 1 ")
            Else
                sql.Append(", AllowCreateInvoicesWithoutShipping = 0 ")
            End If
            sql.AppendFormat(", ApprovalRequired = {0}", Math.Abs(CInt(ApprovalRequired)).ToString())
            sql.AppendFormat(", IsBonded = {0}", Math.Abs(CInt(IsBonded)).ToString())
            ' The day arguments fill columns whose names end in "Days", and InvoiceTypeId below
            ' fills the InvoiceType column.
            sql.AppendFormat(", DueDateCalculationDays = {0}", DueDateCalculationDay.ToString())
            sql.AppendFormat(", PullDateCalculationDays = {0}", PullDateCalculationDay.ToString())
            sql.AppendFormat(", JulianDateCalculationDays = {0}", JulianDateCalculationDay.ToString())
            sql.Append(", JulianDateTitle = @JulianDateTitle")
            oCommand.Parameters.AddWithValue("@JulianDateTitle", JulianDateTitle.ToString())
            ' setNull was prepared before the Try, so this inserts either a number or NULL.
            sql.AppendFormat(", DefaultStorageZone = {0}", setNull)
            sql.AppendFormat(", DaysPlannedDateToDueDate = {0}", DaysPlannedDateToDueDate.ToString())
            sql.AppendFormat(", InvoiceType = {0}", InvoiceTypeId.ToString())
            sql.AppendFormat(", UPCCharLength = {0}", UPCCharLength.ToString())
            sql.AppendFormat(", RequiresPalletLabel = {0}", Math.Abs(CInt(RequiresPalletLabel)).ToString())
            If MandatorySlot Then
                sql.Append(", MandatorySlot = 1 ")
            Else
                sql.Append(", MandatorySlot = 0 ")
            End If
            If DSDBehavior Then
                sql.Append(", DSDBehavior = 1 ")
            Else
                sql.Append(", DSDBehavior = 0 ")
            End If
            sql.AppendFormat(",ThirdPartyServicesType = {0}", ThirdPartyServicesType.ToString)
            sql.AppendFormat(",RequieredPalletLabel = {0}", IIf(RequieredPalletLabel, "1", "0"))
            ' A null or empty CompanyPrefix writes NULL; otherwise the column takes
            ' @CompanyPrefix. The parameter is added in both cases and is simply not referenced
            ' when the text says NULL. SupplierVendorCode, GroupMethod, Department, TemperatureBOL
            ' and ARCustomerNumber follow the same pattern.
            sql.AppendFormat(",CompanyPrefix = {0}", IIf(String.IsNullOrEmpty(CompanyPrefix), "NULL", "@CompanyPrefix"))
            oCommand.Parameters.AddWithValue("@CompanyPrefix", If(CompanyPrefix, String.Empty))
            sql.AppendFormat(",SupplierVendorCode = {0}", IIf(String.IsNullOrEmpty(SupplierVendorCode), "NULL", "@SupplierVendorCode"))
            oCommand.Parameters.AddWithValue("@SupplierVendorCode", If(SupplierVendorCode, String.Empty))
            sql.AppendFormat(",DefaultOrderType = {0}", DefaultOrderType.ToString)
            If ConsolidateDocuments Then
                sql.Append(", ConsolidateDocuments = 1")
            Else
                sql.Append(", ConsolidateDocuments = 0")
            End If
            sql.AppendFormat(",GroupMethod = {0}", IIf(String.IsNullOrEmpty(GroupMethod), "NULL", "@GroupMethod"))
            oCommand.Parameters.AddWithValue("@GroupMethod", If(GroupMethod, String.Empty))

            If SingleOrderIsDraft Then
                sql.Append(", SingleOrderIsDraft = 1")
            Else
                sql.Append(", SingleOrderIsDraft = 0")
            End If
            If PullDateAndPullDateTittleValidation Then
                sql.Append(", PullDateAndPullDateTittleValidation = 1")
            Else
                sql.Append(", PullDateAndPullDateTittleValidation = 0")
            End If

            ' PrebooksPOsSimultaneously is stored in the SingleOrderCreatePurchaseOrderFirst
            ' column.
            If PrebooksPOsSimultaneously Then
                sql.Append(", SingleOrderCreatePurchaseOrderFirst = 1")
            Else
                sql.Append(", SingleOrderCreatePurchaseOrderFirst = 0")
            End If
            ' The PalletLabel value is stored in the PackingList column, and -1 for either label
            ' value writes NULL.
            sql.AppendFormat(",PackingList = {0}", IIf(PalletLabel = -1, "NULL", PalletLabel.ToString()))
            sql.AppendFormat(",MultiStorePalletLabel = {0}", IIf(MultiStorePalletLabel = -1, "NULL", MultiStorePalletLabel.ToString()))
            ' Department is written to the EDIDepartment column.
            sql.AppendFormat(",EDIDepartment = {0}", IIf(String.IsNullOrEmpty(Department), "NULL", "@Department"))
            oCommand.Parameters.AddWithValue("@Department", If(Department, String.Empty))
            sql.AppendFormat(",TemperatureBOL = {0}", IIf(String.IsNullOrEmpty(TemperatureBOL), "NULL", "@TemperatureBOL"))
            ' Concatenating with "" turns Nothing into an empty string, the same effect the
            ' If(..., String.Empty) fallbacks have elsewhere.
            oCommand.Parameters.AddWithValue("@TemperatureBOL", TemperatureBOL & "")
            sql.AppendFormat(",IsDirectImport = {0}", IIf(IsDirectImport, "1", "0"))
            sql.AppendFormat(",ARCustomerNumber = {0}", IIf(String.IsNullOrEmpty(ARCustomerNumber), "NULL", "@ARCustomerNumber"))
            oCommand.Parameters.AddWithValue("@ARCustomerNumber", If(ARCustomerNumber, String.Empty))
            ' Both CompanyId and GroupId must match. If no row matches, the UPDATE changes nothing
            ' and raises no error, and the child-table steps below still run.
            sql.AppendFormat(" WHERE CompanyId = {0}", CompanyId.ToString())
            sql.AppendFormat(" And GroupId = {0}", GroupId.ToString())

            oCommand.CommandText = sql.ToString()
            oCommand.ExecuteNonQuery()
            ' The remaining statements embed their values in the text, so the UPDATE's parameters
            ' are cleared. This keeps them from travelling with later commands, including those
            ' run by the helpers that receive oCommand.
            oCommand.Parameters.Clear()


            sql.Clear()

            ' Variance times are replaced wholesale: every row of the group is deleted, then one
            ' row is inserted per array element.
            sql.Append("DELETE FROM tblCustomerGroupsAndProductTypes ")
            sql.AppendFormat(" WHERE GroupId = {0}", GroupId.ToString())

            oCommand.CommandText = sql.ToString()
            oCommand.ExecuteNonQuery()

            Dim index As Integer = 0
            ' ProductTypeId is the element's position, not a value from the caller: VarianceTime
            ' {15, 30} inserts (GroupId, 0, 15) and (GroupId, 1, 30). A Nothing array leaves the
            ' group with no rows here.
            If VarianceTime IsNot Nothing Then
                For Each Time As Integer In VarianceTime

                    sql.Clear()

                    sql.Append("INSERT INTO tblCustomerGroupsAndProductTypes (GroupId, ProductTypeId, VarianceTime) VALUES ")
                    sql.AppendFormat("({0},{1},{2})", GroupId.ToString(), CStr(index), CStr(Time))

                    oCommand.CommandText = sql.ToString()
                    oCommand.ExecuteNonQuery()

                    index += 1

                Next
            End If
            ' i and carrierIndex advance together, so the position in CarrierGroupIds is both the
            ' PreferenceOrder and the index into CustomerGroupCarrierGroupIds.
            Dim i As Integer = 0
            Dim carrierIndex As Integer = 0
            ' Collects, comma separated, the link ids that must survive the cleanup DELETE further
            ' down.
            Dim CustomerGroupCarrierGroupIdsString As String = ""
            If CarrierGroupIds IsNot Nothing Then
                For Each CarrierGroupId As String In CarrierGroupIds
                    ' "-1" marks a carrier group not yet linked, so a new link row is inserted;
                    ' any other value is the id of an existing link row, which is rewritten. If
                    ' CustomerGroupCarrierGroupIds is Nothing or shorter than CarrierGroupIds,
                    ' this index throws and the whole save rolls back.
                    If CustomerGroupCarrierGroupIds(carrierIndex) = "-1" Then
                        sql.Clear()

                        sql.Append("INSERT INTO tblCustomerGroupsAndCarrierGroups (CustomerGroupId, CarrierGroupId, PreferenceOrder) VALUES")
                        ' Integer.Parse throws on a non-numeric carrier group id, which rolls back
                        ' the save.
                        sql.AppendFormat("({0},{1},{2})", GroupId.ToString(), Integer.Parse(CarrierGroupId), CStr(i))

                        oCommand.CommandText = sql.ToString()
                        oCommand.ExecuteNonQuery()


                        sql.Clear()
                        ' @@IDENTITY returns the last identity value generated on this connection,
                        ' here the new link row's id, so that id can join the keep list.
                        sql.Append("Select @@IDENTITY")
                        oCommand.CommandText = sql.ToString()

                        Dim lastCGCGroupId As Integer = CInt(oCommand.ExecuteScalar())
                        CustomerGroupCarrierGroupIdsString &= lastCGCGroupId & ","

                    Else
                        sql.Clear()

                        sql.Append("UPDATE tblCustomerGroupsAndCarrierGroups Set ")
                        sql.AppendFormat(" CustomerGroupId = {0}", GroupId.ToString())
                        sql.AppendFormat(", CarrierGroupId = {0}", Integer.Parse(CarrierGroupId.ToString()))
                        sql.AppendFormat(", PreferenceOrder = {0}", i.ToString())
                        ' Filtering on CustomerGroupId as well means an id belonging to another
                        ' group updates nothing, though the id is still added to the keep list.
                        sql.AppendFormat(" WHERE CustomerGroupCarrierGroupId = {0}", Integer.Parse(CustomerGroupCarrierGroupIds(carrierIndex)))
                        sql.AppendFormat(" And CustomerGroupId = {0}", GroupId.ToString())

                        oCommand.CommandText = sql.ToString()
                        oCommand.ExecuteNonQuery()
                        CustomerGroupCarrierGroupIdsString &= Integer.Parse(CustomerGroupCarrierGroupIds(carrierIndex)) & ","
                    End If

                    i += 1
                    carrierIndex += 1
                Next
            End If
            ' Drops the trailing comma, so "12,15,40," becomes "12,15,40".
            If Len(CustomerGroupCarrierGroupIdsString) > 0 Then CustomerGroupCarrierGroupIdsString = CustomerGroupCarrierGroupIdsString.Substring(0, CustomerGroupCarrierGroupIdsString.Length - 1)

            sql.Clear()

            sql.Append("DELETE FROM tblCustomerGroupsAndCarrierGroups ")
            ' With an empty keep list, meaning no carrier groups were passed, every link of the
            ' group is deleted. Otherwise only links whose ids are absent from the list are
            ' removed, e.g. NOT IN (12,15,40).
            If CustomerGroupCarrierGroupIdsString = "" Then
                sql.AppendFormat(" WHERE CustomerGroupId = {0}", GroupId.ToString())
            Else
                sql.AppendFormat(" WHERE CustomerGroupCarrierGroupId Not In ({0})", CustomerGroupCarrierGroupIdsString)
                sql.AppendFormat(" And CustomerGroupId = {0}", GroupId.ToString())
            End If

            oCommand.CommandText = sql.ToString()
            oCommand.ExecuteNonQuery()
            'For saving customer group product categories daily contribution
            groupIdValue = GroupId
            ' acutionByOrg is still Nothing at this point. The helper receives oCommand, which is
            ' bound to this connection and transaction.
            SaveCustomerGroupProductCategoriesDailyContribution(groupIdValue, acutionByOrg, dtCustomerGroupProductCategoryDailyContribution, oCommand)
            'Adds and/or deletes users related to the Customer Group (it means deletes the users related to all the customers that belong to the CustomerGroupID and adds the new users related to the customers.)
            If Users IsNot Nothing Then
                Dim userString As String = DataManagerGeneral.ArrayToString(Users, ",")
                sql.Clear()
                sql.AppendFormat("Select * FROM tblCustomerGroupsUsers WHERE CustomerGroupId = {0}", GroupId.ToString)
                ' Reads the group's current users before they are deleted, so the users dropped by
                ' this save can be identified.
                Dim dtUsersFromDB As DataTable = GetDataTable(sql.ToString)
                Dim dtUsers As List(Of Integer) = New List(Of Integer)
                For Each row As DataRow In dtUsersFromDB.Rows
                    dtUsers.Add(Convert.ToInt32(row("userid").ToString.Trim))
                Next

                Dim delgroup As String = ""
                For Each dtU As Integer In dtUsers
                    ' Users holds strings, so membership is checked against CStr of the stored id.
                    ' An entry "07" in Users would not match a stored 7, and that user would count
                    ' as removed.
                    If Not Users.Contains(CStr(dtU)) Then
                        delgroup &= dtU.ToString & ","
                    End If
                Next
                If Not String.IsNullOrEmpty(delgroup) Then delgroup = delgroup.Substring(0, delgroup.Length - 1)
                sql.Clear()
                ' All group-user rows are deleted and then rebuilt from Users below, rather than
                ' being updated one by one.
                sql.AppendFormat("DELETE tblCustomerGroupsUsers WHERE CustomerGroupId = {0}", GroupId.ToString)
                oCommand.CommandText = sql.ToString
                oCommand.ExecuteNonQuery()
                ' Only removed users lose their per-customer links, and only for customers of this
                ' group; users who are kept stay linked untouched.
                If Not delgroup = "" Then
                    sql.Clear()
                    sql.Append("Delete from tblCustomersAndUsers  ")
                    sql.Append("where CustomerId In ( ")
                    sql.Append("Select CustomerId FROM tblCustomers  ")
                    sql.Append("INNER JOIN  tblCustomerGroups On tblCustomerGroups.GroupId = tblCustomers.CustomerGroupId ")
                    sql.AppendFormat("WHERE  tblCustomerGroups.GroupId = {0}", GroupId.ToString)
                    sql.AppendFormat(" ) And UserId  In ({0})", delgroup)
                    oCommand.CommandText = sql.ToString()
                    oCommand.ExecuteNonQuery()
                Else

                End If


                If Not userString = "" Then
                    For Each user As String In Users
                        ' GetNextID is handed oCommand, which is bound to this connection and
                        ' transaction, once per user before each insert.
                        Dim CustomerGroupUserId As Integer = GetNextID("tblCustomerGroupsUsers", "CustomerGroupUserId", oCommand)

                        sql.Clear()
                        sql.Append("INSERT INTO tblCustomerGroupsUsers (CustomerGroupUserId, CustomerGroupId, UserId) ")
                        ' Integer.Parse throws on a non-numeric user id, which rolls back the
                        ' save. A user listed twice in Users gets two group-user rows with
                        ' different keys.
                        sql.AppendFormat(" VALUES ({0},{1},{2})", CustomerGroupUserId.ToString.Trim, groupIdValue.ToString.Trim, Integer.Parse(user.ToString))

                        oCommand.CommandText = sql.ToString()
                        oCommand.ExecuteNonQuery()
                    Next
                End If

                sql.Clear()

                ' The CTE lists every customer-user pair implied by group membership that has no
                ' row in tblCustomersAndUsers, and the INSERT adds those pairs. The CTE is not
                ' limited to GroupId, so missing pairs are filled in for customers of any group,
                ' not only this one.
                sql.Append(" With CustomerGroupsUsers As ( ")
                sql.Append(" Select DISTINCT tblCustomers.CustomerId, tblCustomerGroupsUsers.UserId")
                sql.Append(" FROM tblCustomers INNER JOIN tblCustomerGroups On tblCustomers.CustomerGroupId = tblCustomerGroups.GroupId INNER JOIN tblCustomerGroupsUsers On")
                sql.Append(" tblCustomerGroups.GroupId = tblCustomerGroupsUsers.CustomerGroupId LEFT OUTER JOIN tblCustomersAndUsers On")
                sql.Append(" tblCustomers.CustomerId = tblCustomersAndUsers.CustomerId And tblCustomersAndUsers.UserId = tblCustomerGroupsUsers.UserId")
                sql.Append(" WHERE tblCustomersAndUsers.CUstomerId Is NULL   )")
                sql.Append(" INSERT INTO tblCustomersAndUsers")
                sql.Append(" Select CustomerGroupsUsers.CustomerId, CustomerGroupsUsers.UserId FROM CustomerGroupsUsers LEFT OUTER JOIN tblCustomersAndUsers On")
                sql.Append(" CustomerGroupsUsers.CustomerId = tblCustomersAndUsers.CustomerId And CustomerGroupsUsers.UserId= tblCustomersAndUsers.UserId")
                sql.Append(" WHERE tblCustomersAndUsers.CustomerId Is NULL")
                sql.Append(" ORDER BY CustomerGroupsUsers.CustomerId, CustomerGroupsUsers.UserId;")
                oCommand.CommandText = sql.ToString()
                oCommand.ExecuteNonQuery()

            End If

            'update customers in the group
            UpdateCustomersInCustomerGroup(GroupId, ApprovalRequired, IsBonded, DueDateCalculationDay, CreatedBy)

            ' The commit comes only after UpdateCustomersInCustomerGroup has run. That call opens
            ' its own connection, so its work is outside this transaction and a rollback here does
            ' not undo it.
            oTransaction.Commit()
            Return True
        Catch ex As Exception
            ' Errors from any step, including the exception rethrown by
            ' UpdateCustomersInCustomerGroup, end here: the transaction is undone and the caller
            ' only sees False.
            If oTransaction IsNot Nothing Then oTransaction.Rollback()
            Return False
        Finally
            ' Runs on both paths. The transaction is disposed only if BeginTransaction was
            ' reached.
            oConnection.Close()
            If oTransaction IsNot Nothing Then oTransaction.Dispose()
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    Public Function UpdateCustomersInCustomerGroup(GroupId As Integer, ApprovalRequired As Boolean,
                                                   IsBonded As Boolean, DueDateCalculationDay As Integer, CreatedBy As String)
        Dim _Return
        Dim oConnection As New SqlConnection(_cnWebFlowerMaterials)
        Try
            oConnection.Open()
            Using oCommand As New SqlCommand()
                oCommand.Connection = oConnection
                oCommand.CommandText = "UpdateCustomersInCustomerGroup"
                oCommand.CommandTimeout = 360 'This script may take longer than the default time out of 30 seconds, so it has been set to 6 minutes.
                oCommand.CommandType = CommandType.StoredProcedure
                oCommand.Parameters.Add(New SqlParameter("@GroupId", GroupId.ToString()))
                oCommand.Parameters.Add(New SqlParameter("@ApprovalRequired", Math.Abs(CInt(ApprovalRequired)).ToString))
                oCommand.Parameters.Add(New SqlParameter("@IsBonded", Math.Abs(CInt(IsBonded)).ToString))
                oCommand.Parameters.Add(New SqlParameter("@DueDateCalculationDay", DueDateCalculationDay.ToString))
                ' CreatedBy.ToString throws when CreatedBy is Nothing, and that error surfaces
                ' through the Catch as a new Exception.
                oCommand.Parameters.Add(New SqlParameter("@FullUserName", CreatedBy.ToString))

                oCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            oConnection.Close()
            Throw New Exception(ex.Message)
        Finally
            oConnection.Close()
        End Try
        Return _Return
    End Function

    ''' <summary>
    ''' Follows the same pattern for the UpdateCustomersUPCCharLength stored procedure, sending the
    ''' group id and the new UPC length as strings on a connection of its own.
    ''' </summary>
    Public Function UpdateCustomersUPCCharLength(GroupId As Integer, UPCCharLength As Integer)
        Dim _Return
        Dim oConnection As New SqlConnection(_cnWebFlowerMaterials)
        Try
            oConnection.Open()
            Using oCommand As New SqlCommand()
                oCommand.Connection = oConnection
                oCommand.CommandText = "UpdateCustomersUPCCharLength"
                oCommand.CommandTimeout = 360 'This script may take longer than the default time out of 30 seconds, so it has been set to 6 minutes.
                oCommand.CommandType = CommandType.StoredProcedure
                oCommand.Parameters.Add(New SqlParameter("@GroupId", GroupId.ToString()))
                oCommand.Parameters.Add(New SqlParameter("@UPCCharLength", UPCCharLength.ToString()))
                oCommand.Parameters.Add(New SqlParameter("@CustomerId", SqlDbType.BigInt))

                oCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            oConnection.Close()
            ' As in the method above, only the message text of the failure is passed on to the
            ' caller.
            Throw New Exception(ex.Message)
        Finally
            oConnection.Close()
        End Try
        Return _Return
    End Function


End Class

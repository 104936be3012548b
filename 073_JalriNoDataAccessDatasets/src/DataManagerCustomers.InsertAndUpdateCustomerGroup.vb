Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports System.Text

Partial Public Class DataManagerCustomers
    Inherits DataManagerCommon

#Region "Methods for customer groups (tblCustomerGroups)"

    ''' <summary>
    ''' Inserts a new customer group
    ''' </summary>
    ''' <param name="CompanyId">Company to whom the customers group belongs</param>
    ''' <param name="GroupId">Returned customer group id</param>
    ''' <param name="Name">Customer group name</param>
    ''' <param name="HeadquarterId">Headquarter Id</param>
    ''' <param name="AccountManagerId">Account Manager Id</param>
    ''' <param name="FacilitySalesPersonId">Facility's Salesperson Id</param>
    ''' <param name="CreatedBy">Username of the user which is creating the customer group</param>
    ''' <param name="Comments">Comments about the customers group</param>
    ''' <param name="VarianceTimes">Variance time array used to create the customers and product types table</param>
    ''' <param name="MinDaysBeforeOrdering">>Minimum days from TODAY to allow the user to place an order for towork with the facility</param>
    ''' <param name="ApplyOrderRestrictions">Indicates whether or not apply the min days before ordering as business rule</param>
    ''' <param name="DataTransferSystemId">Data Trasfer System Id: 1=O&W;2=JalriNo;3=Product Broker</param>
    ''' <param name="PullDateTitle">Pull Date Title</param>
    ''' <param name="PullDateFormat">Pull Date Format</param>
    ''' <param name="CarrierGroupIds">Carrier Groups Ids</param>
    ''' <param name="StoreAllocationEnabled">Flag that indicates whether Store Allocation for this customer is available</param>
    ''' <param name="EDITradingPartnerId">Trading partner used when exporting/importing documents via EDI</param>
    ''' <param name="AccountNumber">Some customer use account number in order to track and bill thier account in XA/ERP etc.</param>
    ''' <param name="PullDateType">Flower Pull Date type. Customer Group or Facility</param>
    ''' <param name="ProductGettingMode">Product getting mode (4= Import from provider and O&W; 5= Only O&W; 6= Only Suppliers)</param>
    ''' <param name="OrganizationId">Company Id for the combo box list of "organizations".  Theoretically an organization is a company.  BUT</param>
    ''' <returns>False if the customer group was not correctly inserted; 
    ''' True if the customer group was correctly inserted</returns>
    Public Function InsertCustomerGroup(ByVal CompanyId As Integer, ByRef GroupId As Integer, ByVal Name As String, _
    ByVal HeadquarterId As Integer, ByVal AccountManagerId As Integer, ByVal FacilitySalesPersonId As Integer, _
    ByVal CreatedBy As String, ByVal Comments As String, ByVal VarianceTimes As Integer(), _
    ByVal MinDaysBeforeOrdering As Integer, ByVal ApplyOrderRestrictions As Boolean, _
    ByVal DataTransferSystemId As Integer, ByVal PullDateTitle As String, ByVal PullDateFormat As String, _
    ByVal CarrierGroupIds As String(), ByVal StoreAllocationEnabled As Boolean, ByVal EDITradingPartnerId As Integer, _
    ByVal AccountNumber As String, ByVal PullDateType As Integer, ByVal ProductGettingMode As Integer, _
    ByVal OrganizationId As Integer?, ByVal UseOrderIntegrationNumber As Boolean, _
    ByVal UseCustomerGroupAccountNumber As Boolean, ByVal GroupType As Integer, ByVal ParentCustomerId As Integer?, _
    ByVal dtCustomerGroupProductCategoryDailyContribution As DataTable, ByVal BOLRequiredForInvoicing As Boolean, _
    ByVal Users As String(), ByVal BOLAcceptanceMode As Integer, ByVal DefaultSingleBillOfLadingDocument As Integer?, _
    ByVal DefaultMultiBillOfLadingDocument As Integer?, ByVal AllocationManagerId As Integer, ByVal FinalProductScanningMode As Integer, ByVal AllowCreateInvoicesWithoutShipping As Boolean, ByVal ApprovalRequired As Boolean, ByVal IsBonded As Boolean,
    ByVal DueDateCalculationDay As Integer, ByVal PullDateCalculationDay As Integer, ByVal JulianDateCalculationDay As Integer, ByVal JulianDateTitle As String, ByVal DefaultStorageZone As Integer, ByVal DaysPlannedDateToDueDate As Integer, _
    ByVal InvoiceTypeId As Integer, ByVal UPCCharLength As Integer, ByVal RequiresPalletLabel As Boolean, _
    ByVal MandatorySlot As Boolean, ByVal ThirdPartyServicesType As Integer, ByVal DSDBehavior As Boolean, _
    ByVal RequieredPalletLabel As Boolean, ByVal CompanyPrefix As String, ByVal SupplierVendorCode As String, _
    ByVal DefaultOrderType As Integer, ByVal ConsolidateDocuments As Boolean, ByVal GroupMethod As String, _
   ByVal SingleOrderIsDraft As Boolean, ByVal PullDateAndPullDateTittleValidation As Boolean, ByVal PrebooksPOsSimultaneously As Boolean,
    ByVal requiredBOLForInvoicing As Integer, ByVal PackingLabel As Integer, ByVal MultiStorePalletLabel As Integer, ByVal Department As String,
    ByVal TemperatureBOL As String, ByVal IsDirectImport As Boolean, ByVal ARCustomerNumber As String) As Boolean
        Dim sb As New System.Text.StringBuilder
        Dim conn As New System.Data.SqlClient.SqlConnection(Me.ConnectionString)
        Dim command As New System.Data.SqlClient.SqlCommand
        Dim transaction As System.Data.SqlClient.SqlTransaction

        Dim CreatedDate As String = DateTime.Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        FormatToSQL(CreatedDate) 'Formats the CreatedDate argument according the database syntax
        FormatToSQL(Name) 'Formats the Name argument according the database syntax
        FormatToSQL(Comments) 'Formats the Comments argument according the database syntax
        FormatToSQL(CreatedBy) 'Formats the CreatedBy argument according the database syntax
        FormatToSQL(PullDateTitle) 'Formats the PullDateTitle argument according the database syntax
        FormatToSQL(PullDateFormat) 'Formats the PullDateFormat argument according the database syntax
        FormatToSQL(AccountNumber) 'Formats the AccountNumber argument according the database syntax
        FormatToSQL(JulianDateTitle) 'Formats the JulianDateTitle argument according the database syntax

        Dim returnedValue As Boolean
        Dim str_HQ As String
        Dim str_AM As String
        Dim str_FSP As String
        Dim str_AL As String
        Dim id_CurrentVariance As Integer
        Dim id_CarrierGroup As String
        Dim id_CurrentCarrierAsString As Integer
        Dim str_StorageZone As String
        Try
            conn.Open()
            transaction = conn.BeginTransaction
            command.Connection = conn
            command.Transaction = transaction
            command.CommandType = System.Data.CommandType.Text
            'It is possible to use BeginExecuteNonQuery, EndExecuteNonQuery instead of example I use ExecuteNonQuery; these methods allow the developer to execute
            'threads which can be asyncronous programing. Then, for avoiding the main thread freezes at the EndExecuteNonQuery, is possible to use the 
            'EndExecuteReader method
            'MSDN documentation: http://msdn.microsoft.com/en-us/library/ds3kz6bc(v=vs.71).aspx
            GroupId = GetNextID("tblCustomerGroups", "GroupId") 'Gets the next GroupId
            If HeadquarterId <> -1 Then 'Customer doesn't have a headquarter assigned
                str_HQ = HeadquarterId.ToString
            Else
                str_HQ = "NULL"
            End If
            If FacilitySalesPersonId <> -1 Then 'Customer doesn't have a headquarter assigned
                str_FSP = FacilitySalesPersonId.ToString
            Else
                str_FSP = "NULL"
            End If
            If AccountManagerId <> -1 Then 'Customer doesn't have a headquarter assigned
                str_AM = AccountManagerId.ToString
            Else
                str_AM = "NULL"
            End If
            If AllocationManagerId <> -1 Then
                str_AL = AllocationManagerId.ToString
            Else
                str_AL = "NULL"
            End If
            If DefaultStorageZone = -1 Then
                str_StorageZone = "NULL"
            Else
                str_StorageZone = DefaultStorageZone.ToString
            End If
            'Inserts the record into the database
            sb.Append("INSERT INTO tblCustomerGroups (CompanyId, GroupId, Name, HeadquarterId, AccountManagerId, FacilitySalesPersonId, CreatedBy, DateCreated, Comments, MinDaysBeforeOrdering, ")
            sb.Append("ApplyOrderRestrictions, DataTransferSystemId, PullDateTitle, PullDateFormat, StoreAllocationEnabled, EDITradingPartnerId, AccountNumber, PullDateType, ProductGettingMode, OrganizationId, ")
            sb.Append("UseOrderIntegrationNumber, UseCustomerGroupAccountNumber, GroupType, ParentCustomerId, BOLRequiredForInvoicing, BOLAcceptanceMode, DefaultSingleBillOfLadingDocument, DefaultMultiBillOfLadingDocument,")
            sb.Append(" AllocationManagerId,FinalProductScanningMode, AllowCreateInvoicesWithoutShipping,ApprovalRequired, IsBonded, DueDateCalculationDays, PullDateCalculationDays, ")
            sb.Append(" JulianDateCalculationDays, JulianDateTitle, DefaultStorageZone, DaysPlannedDateToDueDate, InvoiceType, UPCCharLength, RequiresPalletLabel, MandatorySlot, ThirdPartyServicesType, DSDBehavior, ")
            sb.Append(" RequieredPalletLabel, CompanyPrefix, SupplierVendorCode, DefaultOrderType,ConsolidateDocuments, GroupMethod, SingleOrderIsDraft, PullDateAndPullDateTittleValidation, SingleOrderCreatePurchaseOrderFirst, PackingList, MultiStorePalletLabel,EDIDepartment, TemperatureBOL, IsDirectImport, ARCustomerNumber) VALUES ")
            sb.AppendFormat("({0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10}",
            CompanyId.ToString, _
            GroupId.ToString, _
            Name, _
            str_HQ, _
            str_AM, _
            str_FSP, _
            CreatedBy, _
            CreatedDate, _
            Comments, _
            MinDaysBeforeOrdering.ToString, _
            Math.Abs(CInt(ApplyOrderRestrictions)).ToString)
            If DataTransferSystemId = -1 Then
                sb.Append(",NULL")
            Else
                sb.AppendFormat(",{0}", DataTransferSystemId.ToString)
            End If
            sb.AppendFormat(",{0},{1},{2}", PullDateTitle, PullDateFormat, Math.Abs(CInt(StoreAllocationEnabled)).ToString)
            If EDITradingPartnerId = -1 Then
                sb.Append(",NULL")
            Else
                sb.AppendFormat(",{0}", EDITradingPartnerId.ToString)
            End If
            sb.AppendFormat(",{0},{1},{2}", AccountNumber, PullDateType.ToString, ProductGettingMode.ToString)
            If OrganizationId = -1 Or OrganizationId Is Nothing Then
                sb.Append(",NULL")
            Else
                sb.AppendFormat(",{0}", OrganizationId.ToString)
            End If
            sb.AppendFormat(",{0},{1}", Math.Abs(CInt(UseOrderIntegrationNumber)).ToString, Math.Abs(CInt(UseCustomerGroupAccountNumber)).ToString)
            sb.AppendFormat(",{0}", GroupType.ToString)
            If ParentCustomerId IsNot Nothing Then
                sb.AppendFormat(",{0}", ParentCustomerId.ToString)
            Else
                sb.Append(",NULL")
            End If

            sb.AppendFormat(",{0},{1}", requiredBOLForInvoicing.ToString, BOLAcceptanceMode.ToString.Trim)
            If DefaultSingleBillOfLadingDocument IsNot Nothing Then
                sb.AppendFormat(",{0}", DefaultSingleBillOfLadingDocument.ToString)
            Else
                sb.Append(",NULL")
            End If
            If DefaultMultiBillOfLadingDocument IsNot Nothing Then
                sb.AppendFormat(",{0}", DefaultMultiBillOfLadingDocument.ToString)
            Else
                sb.Append(",NULL")
            End If
            sb.AppendFormat(",{0}, {1}", str_AL, FinalProductScanningMode.ToString)
            If AllowCreateInvoicesWithoutShipping Then
                sb.Append(", 1 ")
            Else
                sb.Append(", 0 ")
            End If
            sb.AppendFormat(",{0},{1},{2}", Math.Abs(CInt(ApprovalRequired)).ToString, Math.Abs(CInt(IsBonded)).ToString, DueDateCalculationDay.ToString)
            sb.AppendFormat(",{0},{1},{2},{3}", PullDateCalculationDay.ToString, JulianDateCalculationDay.ToString, JulianDateTitle.ToString, str_StorageZone)
            sb.AppendFormat(",{0},{1},{2}, {3}", DaysPlannedDateToDueDate.ToString, InvoiceTypeId.ToString, UPCCharLength.ToString, Math.Abs(CInt(RequiresPalletLabel)).ToString)
            If MandatorySlot Then
                sb.Append(", 1 ")
            Else
                sb.Append(", 0 ")
            End If
            sb.AppendFormat(",{0}", ThirdPartyServicesType.ToString)
            If DSDBehavior Then
                sb.Append(", 1 ")
            Else
                sb.Append(", 0 ")
            End If
            sb.AppendFormat(",{0}", IIf(RequieredPalletLabel, "1", "0"))
            sb.AppendFormat(",{0}", IIf(String.IsNullOrEmpty(CompanyPrefix), "NULL", "'" & Replace(CompanyPrefix, "'", "''") & "'"))
            sb.AppendFormat(",{0}", IIf(String.IsNullOrEmpty(SupplierVendorCode), "NULL", "'" & Replace(SupplierVendorCode, "'", "''") & "'"))
            sb.AppendFormat(",{0}", DefaultOrderType.ToString)
            If ConsolidateDocuments Then
                sb.Append(", 1 ")
            Else
                sb.Append(", 0 ")
            End If
            sb.AppendFormat(",{0}", IIf(String.IsNullOrEmpty(GroupMethod), "NULL", "'" & Replace(GroupMethod, "'", "''") & "'"))
            If SingleOrderIsDraft Then
                sb.Append(", 1 ")
            Else
                sb.Append(", 0 ")
            End If
            If PullDateAndPullDateTittleValidation Then
                sb.Append(", 1 ")
            Else
                sb.Append(", 0 ")
            End If
            If PrebooksPOsSimultaneously Then
                sb.Append(", 1 ")
            Else
                sb.Append(", 0 ")
            End If
            If PackingLabel = -1 Then
                sb.Append(", NULL")
            Else
                sb.AppendFormat(", {0}", PackingLabel.ToString)
            End If
            sb.AppendFormat(", {0}", IIf(MultiStorePalletLabel = -1, "NULL", MultiStorePalletLabel.ToString))
            sb.AppendFormat(",{0}", IIf(String.IsNullOrEmpty(Department), "NULL", "'" & Replace(Department, "'", "''") & "'"))
            If String.IsNullOrEmpty(TemperatureBOL) Then
                sb.Append(",NULL")
            Else
                sb.Append(",@TemperatureBOL")
                command.Parameters.AddWithValue("@TemperatureBOL", TemperatureBOL)
            End If
            sb.AppendFormat(",{0}", IIf(IsDirectImport, "1", "0"))
            sb.AppendFormat(",{0}", IIf(String.IsNullOrEmpty(ARCustomerNumber), "NULL", "'" & Replace(ARCustomerNumber, "'", "''") & "'"))
            sb.Append(")")

            command.CommandText = sb.ToString 'Assign the created sql sccript to the command
            command.ExecuteNonQuery() 'Executes the command 
            command.Parameters.Clear()

            'Insert the variance time
            If VarianceTimes IsNot Nothing Then
                id_CurrentVariance = 0
                For Each id_Variance As Integer In VarianceTimes
                    sb.Clear()
                    sb.Append("INSERT INTO tblCustomerGroupsAndProductTypes (GroupId, ProductTypeId, VarianceTime) VALUES ")
                    sb.AppendFormat("({0},{1},{2})", GroupId.ToString, CStr(id_CurrentVariance), CStr(id_Variance))
                    command.CommandText = sb.ToString
                    command.ExecuteNonQuery()
                    id_CurrentVariance = id_CurrentVariance + 1
                Next
            End If

            If CarrierGroupIds IsNot Nothing Then
                For Each id_CarrierGroup In CarrierGroupIds
                    sb.Clear()
                    sb.Append("INSERT INTO tblCustomerGroupsAndCarrierGroups (CustomerGroupId, CarrierGroupId, PreferenceOrder) VALUES")
                    sb.AppendFormat("({0},{1},{2})", GroupId.ToString, CInt(id_CarrierGroup).ToString, CStr(id_CurrentCarrierAsString))
                    command.CommandText = sb.ToString
                    command.ExecuteNonQuery()
                    id_CurrentCarrierAsString = id_CurrentCarrierAsString + 1
                Next
            End If


            'Insert customer group product category contribution
            Dim customerGroupId? As Integer = GroupId
            SaveCustomerGroupProductCategoriesDailyContribution(customerGroupId, Nothing, dtCustomerGroupProductCategoryDailyContribution, command)


            'Update tblHardgoodSpecialUnitsByCustomerGroup
            SaveHardgoodSpecialUnitsByCustomerGroup(GroupId, command)

            'Table tblCustomerGroupsUsers is settled; this table is used for saving the users which will see the information
            'about suppliers by customers. They are saved in this table by customer group
            If Users IsNot Nothing Then
                Dim UserIds As String = DataManagerGeneral.ArrayToString(Users, ",") 'Coverts the users to a string
                sb.Clear()
                sb.AppendFormat("DELETE tblCustomerGroupsUsers WHERE CustomerGroupId = {0}", GroupId.ToString)
                command.CommandText = sb.ToString
                command.ExecuteNonQuery()
                If UserIds <> "" Then 'If there is at least one user for the customer group
                    Dim nextCustomerGroupUserId As Integer
                    For Each nextUserId As String In Users 'Do loop for create the part of the sql sentence which will be inserted into the database
                        nextCustomerGroupUserId = GetNextID("tblCustomerGroupsUsers", "CustomerGroupUserId", command)
                        sb.Clear()
                        sb.Append("INSERT INTO tblCustomerGroupsUsers (CustomerGroupUserId, CustomerGroupId, UserId) ")
                        sb.AppendFormat(" VALUES ({0},{1},{2})", nextCustomerGroupUserId.ToString.Trim, customerGroupId.ToString.Trim, CInt(nextUserId.ToString.Trim).ToString)
                        command.CommandText = sb.ToString
                        command.ExecuteNonQuery()
                    Next
                End If
            End If
            transaction.Commit()
            returnedValue = True
        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            returnedValue = False
        Finally
            conn.Close()
            If transaction IsNot Nothing Then transaction.Dispose()
            command.Dispose()
            conn.Dispose()
        End Try
        Return returnedValue
    End Function

    ''' <summary>
    ''' Inserts a new customer group with a fast command
    ''' </summary>
    ''' <param name="CompanyId">Company to whom the customers group belongs</param>
    ''' <param name="GroupId">Returned customer group id</param>
    ''' <param name="Name">Customer group name</param>
    ''' <param name="HeadquarterId">Headquarter Id</param>
    ''' <param name="AccountManagerId">Account Manager Id</param>
    ''' <param name="FacilitySalesPersonId">Facility's Salesperson Id</param>
    ''' <param name="CreatedBy">Username of the user which is creating the customer group</param>
    ''' <param name="Comments">Comments about the customers group</param>
    ''' <param name="VarianceTimes">Variance time array used to create the customers and product types table</param>
    ''' <param name="MinDaysBeforeOrdering">>Minimum days from TODAY to allow the user to place an order for towork with the facility</param>
    ''' <param name="ApplyOrderRestrictions">Indicates whether or not apply the min days before ordering as business rule</param>
    ''' <param name="DataTransferSystemId">Data Trasfer System Id: 1=O&W;2=JalriNo;3=Product Broker</param>
    ''' <param name="PullDateTitle">Pull Date Title</param>
    ''' <param name="PullDateFormat">Pull Date Format</param>
    ''' <param name="CarrierGroupIds">Carrier Groups Ids</param>
    ''' <param name="StoreAllocationEnabled">Flag that indicates whether Store Allocation for this customer is available</param>
    ''' <param name="EDITradingPartnerId">Trading partner used when exporting/importing documents via EDI</param>
    ''' <param name="AccountNumber">Some customer use account number in order to track and bill thier account in XA/ERP etc.</param>
    ''' <param name="PullDateType">Flower Pull Date type. Customer Group or Facility</param>
    ''' <param name="ProductGettingMode">Product getting mode (4= Import from provider and O&W; 5= Only O&W; 6= Only Suppliers)</param>
    ''' <param name="OrganizationId">Company Id for the combo box list of "organizations".  Theoretically an organization is a company.  BUT</param>
    ''' <returns>The id of the inserted customer group</returns>
    Public Function InsertCustomerGroup(ByVal CompanyId As Integer, ByRef GroupId As Integer, ByVal Name As String,
        ByVal HeadquarterId As Integer, ByVal AccountManagerId As Integer, ByVal FacilitySalesPersonId As Integer,
        ByVal CreatedBy As String, ByVal Comments As String, ByVal VarianceTimes As Integer(),
        ByVal MinDaysBeforeOrdering As Integer, ByVal ApplyOrderRestrictions As Boolean,
        ByVal DataTransferSystemId As Integer, ByVal PullDateTitle As String, ByVal PullDateFormat As String,
        ByVal CarrierGroupIds As String(), ByVal StoreAllocationEnabled As Boolean, ByVal EDITradingPartnerId As Integer,
        ByVal AccountNumber As String, ByVal PullDateType As Integer, ByVal ProductGettingMode As Integer,
        ByVal OrganizationId As Integer?, ByVal UseOrderIntegrationNumber As Boolean,
        ByVal UseCustomerGroupAccountNumber As Boolean, ByVal GroupType As Integer, ByVal ParentCustomerId As Integer?,
        ByVal dtCustomerGroupProductCategoryDailyContribution As DataTable, ByVal BOLRequiredForInvoicing As Boolean,
        ByVal Users As String(), ByVal contextCommand As SqlCommand) As Integer


        Dim strSQLString As String

        Dim createdDate As String = DateTime.Today.ToShortDateString
        createdDate = DateTime.Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        FormatToSQL(createdDate) 'Formats the CreatedDate argument according the database syntax
        FormatToSQL(Name) 'Formats the Name argument according the database syntax
        FormatToSQL(Comments) 'Formats the Comments argument according the database syntax
        FormatToSQL(CreatedBy) 'Formats the CreatedBy argument according the database syntax
        FormatToSQL(PullDateTitle) 'Formats the PullDateTitle argument according the database syntax
        FormatToSQL(PullDateFormat) 'Formats the PullDateFormat argument according the database syntax
        FormatToSQL(AccountNumber)

        Dim success As Boolean
        Dim strHeadquarter As String
        Dim strAccountManager As String
        Dim strFacilitySalesPerson As String

        Dim productTypeId As Integer
        Dim preferenceOrderCarrierGroup As Integer

        Try
            contextCommand.CommandType = System.Data.CommandType.Text
            'It is possible to use BeginExecuteNonQuery, EndExecuteNonQuery instead of example I use ExecuteNonQuery; these methods allow the developer to execute
            'threads which can be asyncronous programing. Then, for avoiding the main thread freezes at the EndExecuteNonQuery, is possible to use the
            'EndExecuteReader method
            'MSDN documentation: http://msdn.microsoft.com/en-us/library/ds3kz6bc(v=vs.71).aspx
            GroupId = GetNextID("tblCustomerGroups", "GroupId") 'Gets the next GroupId
            If HeadquarterId <> -1 Then 'Customer doesn't have a headquarter assigned
                strHeadquarter = HeadquarterId.ToString
            Else
                strHeadquarter = "NULL"
            End If

            If FacilitySalesPersonId <> -1 Then 'Customer doesn't have a headquarter assigned
                strFacilitySalesPerson = FacilitySalesPersonId.ToString
            Else
                strFacilitySalesPerson = "NULL"
            End If
            If AccountManagerId <> -1 Then 'Customer doesn't have a headquarter assigned
                strAccountManager = AccountManagerId.ToString
            Else
                strAccountManager = "NULL"
            End If
            'Inserts the record into the database
            strSQLString = "INSERT INTO tblCustomerGroups (CompanyId, GroupId, Name, HeadquarterId, AccountManagerId, FacilitySalesPersonId, CreatedBy, DateCreated, Comments, MinDaysBeforeOrdering, ApplyOrderRestrictions, DataTransferSystemId, PullDateTitle, PullDateFormat, StoreAllocationEnabled, EDITradingPartnerId, AccountNumber, PullDateType, ProductGettingMode, OrganizationId, UseOrderIntegrationNumber, UseCustomerGroupAccountNumber, GroupType, ParentCustomerId, BOLRequiredForInvoicing) VALUES "
            strSQLString &= "(" & CompanyId.ToString & "," & GroupId.ToString & "," & Name & "," & strHeadquarter & "," & strAccountManager & "," & strFacilitySalesPerson & "," & CreatedBy & "," & createdDate & "," & Comments & "," & _
             MinDaysBeforeOrdering.ToString & "," & Math.Abs(CInt(ApplyOrderRestrictions)).ToString

            If DataTransferSystemId = -1 Then
                strSQLString &= ",NULL"
            Else
                strSQLString &= "," & DataTransferSystemId.ToString
            End If

            strSQLString &= "," & PullDateTitle & "," & PullDateFormat
            strSQLString &= "," & Math.Abs(CInt(StoreAllocationEnabled)).ToString
            If EDITradingPartnerId = -1 Then
                strSQLString &= ",NULL"
            Else
                strSQLString &= "," & EDITradingPartnerId.ToString
            End If

            strSQLString &= "," & AccountNumber

            strSQLString &= "," & PullDateType.ToString() & "," & ProductGettingMode.ToString()
            If OrganizationId = -1 Or OrganizationId Is Nothing Then
                strSQLString &= ",NULL"
            Else
                strSQLString &= "," & OrganizationId.ToString
            End If
            strSQLString &= "," & Math.Abs(CInt(UseOrderIntegrationNumber)).ToString
            strSQLString &= "," & Math.Abs(CInt(UseCustomerGroupAccountNumber)).ToString
            strSQLString &= "," & GroupType.ToString
            If ParentCustomerId IsNot Nothing Then
                strSQLString &= "," & ParentCustomerId.ToString
            Else
                strSQLString &= ", NULL"
            End If
            If BOLRequiredForInvoicing Then
                strSQLString &= ", 1 "
            Else
                strSQLString &= ", 0 "
            End If

            strSQLString &= ")"

            contextCommand.CommandText = strSQLString 'Assign the created sql sccript to the command
            contextCommand.ExecuteNonQuery() 'Executes the command 

            'Insert the variance time
            If VarianceTimes IsNot Nothing Then
                productTypeId = 0
                For Each varianceTime As Integer In VarianceTimes
                    strSQLString = "INSERT INTO tblCustomerGroupsAndProductTypes (GroupId, ProductTypeId, VarianceTime) VALUES "
                    strSQLString &= "(" & GroupId.ToString & "," & productTypeId & "," & varianceTime & ")"
                    contextCommand.CommandText = strSQLString
                    contextCommand.ExecuteNonQuery()
                    productTypeId = productTypeId + 1
                Next
            End If

            If CarrierGroupIds IsNot Nothing Then
                For Each varCarrierGroup As String In CarrierGroupIds
                    strSQLString = "INSERT INTO tblCustomerGroupsAndCarrierGroups (CustomerGroupId, CarrierGroupId, PreferenceOrder) VALUES"
                    strSQLString &= "(" & GroupId.ToString & "," & CInt(varCarrierGroup) & "," & preferenceOrderCarrierGroup & ")"
                    contextCommand.CommandText = strSQLString
                    contextCommand.ExecuteNonQuery()
                    preferenceOrderCarrierGroup += 1
                Next
            End If


            'Insert customer group product category contribution
            Dim customerGroupId? As Integer = GroupId
            SaveCustomerGroupProductCategoriesDailyContribution(customerGroupId, Nothing, dtCustomerGroupProductCategoryDailyContribution, contextCommand)

            'Table tblCustomerGroupsUsers is settled; this table is used for saving the users which will see the information
            'about suppliers by customers. They are saved in this table by customer group
            If Users IsNot Nothing Then
                Dim cleanUserIds As String = DataManagerGeneral.ArrayToString(Users, ",") 'Coverts the users to a string
                strSQLString = "DELETE tblCustomerGroupsUsers WHERE CustomerGroupId = " & GroupId.ToString
                contextCommand.CommandText = strSQLString
                contextCommand.ExecuteNonQuery()
                If cleanUserIds <> "" Then 'If there is at least one user for the customer group
                    Dim nextCustomerGroupUserId As Integer
                    For Each nextUserId As String In Users 'Do loop for create the part of the sql sentence which will be inserted into the database
                        nextCustomerGroupUserId = GetNextID("tblCustomerGroupsUsers", "CustomerGroupUserId", contextCommand)
                        strSQLString = "INSERT INTO tblCustomerGroupsUsers (CustomerGroupUserId, CustomerGroupId, UserId) "
                        strSQLString &= " VALUES (" & nextCustomerGroupUserId.ToString.Trim & "," & customerGroupId.ToString.Trim & "," & CInt(nextUserId.ToString.Trim).ToString & ")"

                        contextCommand.CommandText = strSQLString
                        contextCommand.ExecuteNonQuery()
                    Next
                End If
            End If
            Return GroupId
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Updates the data from a customers group.
    ''' </summary>
    ''' <param name="CompanyId">Company to whom the customers group belongs</param>
    ''' <param name="GroupId">Returned customer group id</param>
    ''' <param name="Name">Customer group name</param>
    ''' <param name="HeadquarterId">Headquarter Id</param>
    ''' <param name="AccountManagerId">Account Manager Id</param>
    ''' <param name="FacilitySalesPersonId">Facility's Salesperson Id</param>
    ''' <param name="CreatedBy">Username of the user which is creating the customer group</param>
    ''' <param name="Comments">Comments about the customers group</param>
    ''' <param name="VarianceTime">Variance time array used to create the customers and product types table</param>
    ''' <param name="MinDaysBeforeOrdering">>Minimum days from TODAY to allow the user to place an order for towork with the facility</param>
    ''' <param name="ApplyOrderRestrictions">Indicates whether or not apply the min days before ordering as business rule</param>
    ''' <param name="DataTransferSystemId">Data Trasfer System Id: 1=O&W;2=JalriNo;3=Product Broker</param>
    ''' <param name="PullDateTitle">Pull Date Title</param>
    ''' <param name="PullDateFormat">Pull Date Format</param>
    ''' <param name="CarrierGroupIds">Carrier Groups Ids</param>
    ''' <param name="StoreAllocationEnabled">Flag that indicates whether Store Allocation for this customer is available</param>
    ''' <param name="EDITradingPartnerId">Trading partner used when exporting/importing documents via EDI</param>
    ''' <param name="AccountNumber">Some customer use account number in order to track and bill thier account in XA/ERP etc.</param>
    ''' <param name="PullDateType">Flower Pull Date type. Customer Group or Facility</param>
    ''' <param name="ProductGettingMode">Product getting mode (4= Import from provider and O&W; 5= Only O&W; 6= Only Suppliers)</param>
    ''' <param name="OrganizationId">Company Id for the combo box list of "organizations".  Theoretically an organization is a company.  BUT</param>
    Public Function UpdateCustomerGroup(ByVal CompanyId As Integer, ByVal GroupId As Integer, ByVal Name As String, _
                                 ByVal HeadquarterId As Integer, ByVal AccountManagerId As Integer, ByVal FacilitySalesPersonId As Integer, _
                                 ByVal CreatedBy As String, ByVal Comments As String, ByVal VarianceTime As Integer(), ByVal MinDaysBeforeOrdering As Integer, _
                                 ByVal ApplyOrderRestrictions As Boolean, ByVal DataTransferSystemId As Integer, ByVal PullDateTitle As String, _
                                 ByVal PullDateFormat As String, ByVal CarrierGroupIds As String(), ByVal CustomerGroupCarrierGroupIds As String(),
                                 ByVal StoreAllocationEnabled As Boolean, ByVal EDITradingPartnerId As Integer, ByVal AccountNumber As String, _
                                 ByVal PullDateType As Integer, ByVal ProductGettingMode As Integer, ByVal OrganizationId As Integer?, _
                                 ByVal UseOrderIntegrationNumber As Boolean, ByVal UseCustomerGroupAccountNumber As Boolean, _
                                 ByVal GroupType As Integer, ByVal ParentCustomerId As Integer?, ByVal dtCustomerGroupProductCategoryDailyContribution As DataTable, _
                                 ByVal BOLRequiredForInvoicing As Boolean, ByVal Users As String(), _
                                 ByVal BOLAcceptanceMode As Integer, ByVal DefaultSingleBillOfLadingDocument As Integer?, _
                                 ByVal DefaultMultiBillOfLadingDocument As Integer?, ByVal AllocationManagerId As Integer, ByVal FinalProductScanningMode As Integer, ByVal AllowCreateInvoicesWithoutShipping As Boolean, ByVal ApprovalRequired As Boolean, ByVal IsBonded As Boolean,
                                 ByVal DueDateCalculationDay As Integer, ByVal PullDateCalculationDay As Integer, ByVal JulianDateCalculationDay As Integer, ByVal JulianDateTitle As String,
                                 ByVal DefaultStorageZone As Integer, ByVal DaysPlannedDateToDueDate As Integer, ByVal InvoiceTypeId As Integer, ByVal UPCCharLength As Integer,
                                 ByVal RequiresPalletLabel As Boolean, ByVal MandatorySlot As Boolean, ByVal ThirdPartyServicesType As Integer, ByVal DSDBehavior As Boolean, _
                                 ByVal RequieredPalletLabel As Boolean, ByVal CompanyPrefix As String, ByVal SupplierVendorCode As String, ByVal DefaultOrderType As Integer, _
                                 ByVal ConsolidateDocuments As Boolean, ByVal GroupMethod As String) As Boolean
        Return UpdateCustomerGroup(CompanyId, GroupId, Name, HeadquarterId, AccountManagerId, FacilitySalesPersonId, CreatedBy, _
                                 Comments, VarianceTime, MinDaysBeforeOrdering, ApplyOrderRestrictions, DataTransferSystemId, PullDateTitle, _
                                 PullDateFormat, CarrierGroupIds, CustomerGroupCarrierGroupIds, StoreAllocationEnabled, EDITradingPartnerId, AccountNumber, _
                                 PullDateType, ProductGettingMode, OrganizationId,
                                 UseOrderIntegrationNumber, UseCustomerGroupAccountNumber, GroupType, ParentCustomerId, dtCustomerGroupProductCategoryDailyContribution, _
                                 BOLRequiredForInvoicing, Users, _
                                 BOLAcceptanceMode, DefaultSingleBillOfLadingDocument, DefaultMultiBillOfLadingDocument, AllocationManagerId, FinalProductScanningMode, AllowCreateInvoicesWithoutShipping, ApprovalRequired, IsBonded,
                                 DueDateCalculationDay, PullDateCalculationDay, JulianDateCalculationDay, JulianDateTitle,
                                 DefaultStorageZone, DaysPlannedDateToDueDate, InvoiceTypeId, UPCCharLength,
                                 RequiresPalletLabel, MandatorySlot, ThirdPartyServicesType, DSDBehavior, RequieredPalletLabel, CompanyPrefix, SupplierVendorCode, DefaultOrderType, ConsolidateDocuments, GroupMethod,
                                False, True, False, -1, -1, -1, "", "", False, "")
    End Function

#End Region

End Class

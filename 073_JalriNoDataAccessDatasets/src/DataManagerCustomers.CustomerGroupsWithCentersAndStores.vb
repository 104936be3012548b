' Writes a customer group and its linked rows to the database, with one SqlTransaction per call.
' Both the insert and the update write the tblCustomerGroups row first. They then write one row
' per center and per center-store pair from the passed DataTables, then one row per VarianceTimes
' element. Nothing is committed until every statement succeeds. An exception inside the Try block
' rolls the work back, and the method returns False instead of throwing. In both methods an id
' argument of -1, or an OrganizationId with no value, is written as NULL, and the last overload
' only forwards to another InsertCustomerGroup overload with fixed trailing values.
Imports System.Data.SqlClient
Imports JalriNo.Common
Imports JalriNo.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Enums
Imports GalviNor.Core.Text

Partial Public Class DataManagerCustomers
    Inherits DataManagerCommon



#Region "Customer Group"


    ''' <summary>
    ''' Inserta un grupo de Clientes
    ''' </summary>
    Public Function InsertCustomerGroup(ByVal CompanyId As Integer, _
    ByRef GroupId As Integer, ByVal Name As String, ByVal HeadquarterId As Integer, ByVal AccountManagerId As Integer, _
     ByVal FacilitySalesPersonId As Integer, ByVal CreatedBy As String, ByVal Comments As String, _
    ByVal dtCenters As DataTable, ByVal dtStores As DataTable, ByVal VarianceTimes() As Integer, _
    ByVal MinDaysBeforeOrdering As Integer, ByVal ApplyOrderRestrictions As Boolean, ByVal DataTransferSystemId As Integer,
    ByVal OrganizationId As Integer?) As Boolean

        ' One command object is reused for every statement, so each step resets CommandText and
        ' clears the parameters left over from the step before. GroupId is set from GetNextID
        ' before the first insert runs. Once that call returns, the caller sees the new id even if
        ' the method later returns False.
        Dim Command As SqlCommand
        Dim sqlTransaction As SqlTransaction
        Dim SQLConnection As SqlConnection

        Dim drStore As DataRow
        Dim SQL As String
        ' Today's date is sent as a typed date parameter, so no text format is involved.
        Dim DateCreated As Date = System.DateTime.Today
        Dim HeadquarterIdStr As String
        Dim FacilitySalesPersonIdStr As String
        Dim AccountManagerIdStr As String
        '
        Dim ProductTypeId As Integer
        Dim VarianceInstance As Integer



        ' The connection is opened inside Try, so a failing Open is caught. In that case
        ' sqlTransaction is still Nothing, which the IsNot Nothing checks in Catch and Finally
        ' allow for.
        SQLConnection = New SqlConnection(ConnectionString)
        Command = New SqlCommand
        Try

            SQLConnection.Open()
            sqlTransaction = SQLConnection.BeginTransaction()

            Command.Connection = SQLConnection
            ' SqlClient refuses to run a command on a connection with a pending local transaction
            ' unless the command's Transaction is set, so every statement below runs inside this
            ' transaction.
            Command.Transaction = sqlTransaction
            Command.CommandType = CommandType.Text

            'GroupId
            GroupId = GetNextID("tblCustomerGroups", "GroupId")

            'Headquarter
            If HeadquarterId <> -1 Then
                ' -1 means no headquarter. The id is spliced into the SQL text as a number, or as
                ' the literal NULL otherwise, and the sales person and account manager follow the
                ' same rule.
                HeadquarterIdStr = HeadquarterId.ToString
            Else
                HeadquarterIdStr = "NULL"
            End If

            'Facility Sales Person
            If FacilitySalesPersonId <> -1 Then
                FacilitySalesPersonIdStr = FacilitySalesPersonId.ToString
            Else
                FacilitySalesPersonIdStr = "NULL"
            End If

            'Account Manager
            If AccountManagerId <> -1 Then
                AccountManagerIdStr = AccountManagerId.ToString
            Else
                AccountManagerIdStr = "NULL"
            End If

            'Customer Group
            SQL = "INSERT INTO tblCustomerGroups " & _
            "(CompanyId, GroupId, Name, HeadquarterId, AccountManagerId, FacilitySalesPersonId, CreatedBy, DateCreated, Comments, MinDaysBeforeOrdering, ApplyOrderRestrictions, DataTransferSystemId,OrganizationId) VALUES "
            ' Integer values are concatenated as text, while the three strings and the date go
            ' through parameters. The boolean becomes 0 or 1: CType(True, Integer) is -1 in Visual
            ' Basic, Math.Abs turns that into 1, and False gives 0.
            SQL += "(" + _
            CompanyId.ToString + "," + _
              GroupId.ToString + "," + _
              "@Name," + _
              HeadquarterIdStr + "," + _
              AccountManagerIdStr + "," + _
              FacilitySalesPersonIdStr + "," + _
              "@CreatedBy," + _
              "@DateCreated," + _
               "@Comments," + _
               MinDaysBeforeOrdering.ToString + "," + _
               Math.Abs((CType(ApplyOrderRestrictions, Integer))).ToString

            ' The closing parenthesis is added only after both optional values, so the 13 listed
            ' columns get exactly 13 values in the same order.
            If DataTransferSystemId = -1 Then
                SQL += ",NULL"
            Else
                SQL += "," + DataTransferSystemId.ToString
            End If

            If Not OrganizationId.HasValue Then
                SQL += ",NULL"
            Else
                ' For a nullable holding a value, ToString yields the plain number, so 42 appends
                ' ",42".
                SQL += "," + OrganizationId.ToString
            End If
            SQL += ")"


            Command.CommandText = SQL
            ' SqlClient treats a parameter whose Value is Nothing as not supplied, so a Nothing
            ' string is mapped to DBNull.Value. An empty string is sent unchanged.
            Command.Parameters.AddWithValue("@Name", If(CObj(Name), DBNull.Value))
            Command.Parameters.AddWithValue("@CreatedBy", If(CObj(CreatedBy), DBNull.Value))
            Command.Parameters.AddWithValue("@DateCreated", DateCreated)
            Command.Parameters.AddWithValue("@Comments", If(CObj(Comments), DBNull.Value))
            Command.ExecuteNonQuery()
            Command.Parameters.Clear()

            'Centers
            For Each drStore In dtCenters.Rows
                ' Each dtCenters row must have a CenterId that converts to String. A DBNull there
                ' throws, and the whole group insert is rolled back. Rows go in table order with
                ' no duplicate check.
                SQL = "INSERT INTO tblCustomerGroupsAndCenters (GroupId, CenterId) VALUES "
                SQL += "(" + _
                    GroupId.ToString + "," + _
                    "@CenterId)"
                Command.CommandText = SQL
                ' Clearing on each pass leaves exactly one @CenterId for each statement.
                Command.Parameters.Clear()
                Command.Parameters.AddWithValue("@CenterId", CType(drStore("CenterId"), String).Trim)
                Command.ExecuteNonQuery()
            Next

            'Customer Warehouse and Stores
            For Each drStore In dtStores.Rows
                ' Each dtStores row supplies both CenterId and StoreId, trimmed before sending, so
                ' " 12 " is stored as "12".
                SQL = "INSERT INTO tblCustomerCentersAndStores (GroupId, CenterId, StoreId) VALUES "
                SQL += "(" + _
                    GroupId.ToString + "," + _
                    "@CenterId," + _
                    "@StoreId)"
                Command.CommandText = SQL
                Command.Parameters.Clear()
                Command.Parameters.AddWithValue("@CenterId", CType(drStore("CenterId"), String).Trim)
                Command.Parameters.AddWithValue("@StoreId", CType(drStore("StoreId"), String).Trim)
                Command.ExecuteNonQuery()
            Next
            ' The product-type inserts take no parameters, so the list is emptied to keep the
            ' store values from riding along.
            Command.Parameters.Clear()

            'Product Types
            If Not VarianceTimes Is Nothing Then
                VarianceInstance = 0
                ' The array position is written as ProductTypeId and the element as
                ' VarianceTime. For example, {3, 7} inserts (GroupId, 0, 3) and (GroupId, 1,
                ' 7).
                For Each ProductTypeId In VarianceTimes
                    SQL = "INSERT INTO tblCustomerGroupsAndProductTypes (GroupId, ProductTypeId, VarianceTime) VALUES "
                    SQL += "(" + _
                        GroupId.ToString + "," + _
                        CStr(VarianceInstance) + "," + _
                        CStr(ProductTypeId) + ")"
                    Command.CommandText = SQL
                    Command.ExecuteNonQuery()

                    VarianceInstance += 1
                Next
            End If

            ' Reached only when every statement above has run; an exception anywhere earlier goes
            ' to Catch and skips the commit.
            sqlTransaction.Commit()
            Return True

        Catch ex As Exception
            ' Rollback undoes the group row and any link rows already written. The exception is
            ' neither rethrown nor logged, so callers learn only that the call failed.
            If sqlTransaction IsNot Nothing Then sqlTransaction.Rollback()
            Return False
        Finally
            ' Runs on success and on failure. The transaction is disposed only if BeginTransaction
            ' was reached.
            SQLConnection.Close()
            If sqlTransaction IsNot Nothing Then sqlTransaction.Dispose()
            Command.Dispose()
            SQLConnection.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Actualiza un grupo de Clientes
    ''' </summary>
    Public Function UpdateCustomerGroup(ByVal CompanyId As Integer, _
    ByVal GroupId As Integer, ByVal Name As String, ByVal HeadquarterId As Integer, ByVal AccountManagerId As Integer, _
    ByVal FacilitySalesPersonId As Integer, ByVal CreatedBy As String, ByVal Comments As String, _
    ByVal dtCenters As DataTable, ByVal dtStores As DataTable, ByVal VarianceTimes() As Integer, _
    ByVal MinDaysBeforeOrdering As Integer, ByVal ApplyOrderRestrictions As Boolean, ByVal DataTransferSystemId As Integer,
    ByVal OrganizationId As Integer?, ByVal ThirdPartyServicesType As Integer, ByVal RequieredPalletLabel As Boolean, ByVal CompanyPrefix As String, ByVal SupplierVendorCode As String, ByVal PalletLabel As Integer) As Boolean

        ' Updates the group row matching both CompanyId and GroupId, then rewrites its center
        ' links and product-type rows, keyed by GroupId alone, in one transaction. The UPDATE's
        ' affected-row count is not read, so a GroupId with no matching row still gets its child
        ' rows written and the method returns True.
        Dim Command As SqlCommand
        Dim sqlTransaction As SqlTransaction
        Dim SQLConnection As SqlConnection

        Dim drStore As DataRow
        Dim SQL As String
        Dim DateCreated As String = System.DateTime.Today.ToShortDateString()
        Dim ProductTypeId As Integer
        Dim VarianceInstance As Integer

        'Formateos
        FormatToSQL(DateCreated)

        SQLConnection = New SqlConnection(ConnectionString)
        Command = New SqlCommand
        Try

            SQLConnection.Open()
            sqlTransaction = SQLConnection.BeginTransaction()

            Command.Connection = SQLConnection
            Command.Transaction = sqlTransaction
            Command.CommandType = CommandType.Text

            'Customer Groups
            SQL = "UPDATE tblCustomerGroups SET "
            ' Name and Comments are parameters. The three person and headquarter ids use the same
            ' -1 to NULL rule as the insert.
            SQL += " Name = @Name"

            If HeadquarterId <> -1 Then
                SQL += ", HeadquarterId = " + HeadquarterId.ToString
            Else
                SQL += ", HeadquarterId = NULL"
            End If

            If AccountManagerId <> -1 Then
                SQL += ", AccountManagerId = " + AccountManagerId.ToString
            Else
                SQL += ", AccountManagerId = NULL"
            End If

            If FacilitySalesPersonId <> -1 Then
                SQL += ", FacilitySalesPersonId = " + FacilitySalesPersonId.ToString
            Else
                SQL += ", FacilitySalesPersonId = NULL"
            End If

            SQL += ", Comments = @Comments"
            SQL += ", MinDaysBeforeOrdering = " + MinDaysBeforeOrdering.ToString
            ' Same 0/1 mapping as the insert. RequieredPalletLabel below reaches the same result
            ' through IIf.
            SQL += ", ApplyOrderRestrictions = " + Math.Abs((CType(ApplyOrderRestrictions, Integer))).ToString

            If DataTransferSystemId = -1 Then
                SQL += ",DataTransferSystemId = NULL"
            Else
                SQL += ",DataTransferSystemId = " + DataTransferSystemId.ToString
            End If

            If Not OrganizationId.HasValue Then
                SQL += ",OrganizationId = NULL"
            Else
                SQL += ",OrganizationId = " + OrganizationId.ToString
            End If
            SQL += ",ThirdPartyServicesType = " + ThirdPartyServicesType.ToString
            SQL += ",RequieredPalletLabel = " + IIf(RequieredPalletLabel, "1", "0")
            ' An empty or Nothing prefix writes the literal NULL. The @CompanyPrefix parameter is
            ' added in both cases, with String.Empty used for Nothing, and SupplierVendorCode
            ' follows the same pattern.
            SQL += ",CompanyPrefix = " + IIf(String.IsNullOrEmpty(CompanyPrefix), "NULL", "@CompanyPrefix")
            Command.Parameters.AddWithValue("@CompanyPrefix", If(CompanyPrefix, String.Empty))
            SQL += ",SupplierVendorCode = " + IIf(String.IsNullOrEmpty(SupplierVendorCode), "NULL", "@SupplierVendorCode")
            Command.Parameters.AddWithValue("@SupplierVendorCode", If(SupplierVendorCode, String.Empty))
            ' The parameters are added before CommandText is assigned. This works because
            ' SqlClient binds parameters by name when the command executes.
            Command.Parameters.AddWithValue("@Name", If(CObj(Name), DBNull.Value))
            Command.Parameters.AddWithValue("@Comments", If(CObj(Comments), DBNull.Value))
            ' IIf evaluates both branches, and PalletLabel.ToString cannot fail. A value of -1
            ' writes NULL into PackingList, and any other value is written as a number; for
            ' example, 3 gives ",PackingList = 3".
            SQL += ",PackingList = " + IIf(PalletLabel = -1, "NULL", PalletLabel.ToString)
            SQL += " WHERE CompanyId = " + CompanyId.ToString
            SQL += " AND GroupId = " + GroupId.ToString
            Command.CommandText = SQL
            Command.ExecuteNonQuery()
            ' Cleared so the DELETE, which has no parameters, and the center inserts start with an
            ' empty list.
            Command.Parameters.Clear()

            'Delete
            SQL = "DELETE FROM tblCustomerGroupsAndCenters "
            ' All center links for this GroupId are removed before the dtCenters rows are
            ' inserted, so afterwards the table holds exactly those rows. An empty dtCenters
            ' leaves the group with no centers.
            SQL += " WHERE GroupId = " + GroupId.ToString
            Command.CommandText = SQL
            Command.ExecuteNonQuery()


            'Centers
            For Each drStore In dtCenters.Rows
                SQL = "INSERT INTO tblCustomerGroupsAndCenters (GroupId, CenterId) VALUES "
                SQL += "(" + _
                    GroupId.ToString + "," + _
                    "@CenterId)"
                Command.CommandText = SQL
                Command.Parameters.Clear()
                ' As in the insert, a DBNull CenterId throws here and rolls back the group update
                ' already executed.
                Command.Parameters.AddWithValue("@CenterId", CType(drStore("CenterId"), String).Trim)
                Command.ExecuteNonQuery()
            Next


            'Customer Warehouse and Stores
            For Each drStore In dtStores.Rows
                SQL = "INSERT INTO tblCustomerCentersAndStores (GroupId, CenterId, StoreId) VALUES "
                SQL += "(" + _
                    GroupId.ToString + "," + _
                    "@CenterId," + _
                    "@StoreId)"
                Command.CommandText = SQL
                Command.Parameters.Clear()
                ' Both columns are trimmed, and a DBNull in either one aborts and rolls back the
                ' whole update.
                Command.Parameters.AddWithValue("@CenterId", CType(drStore("CenterId"), String).Trim)
                Command.Parameters.AddWithValue("@StoreId", CType(drStore("StoreId"), String).Trim)
                Command.ExecuteNonQuery()
            Next
            Command.Parameters.Clear()

            'Delete
            SQL = "DELETE FROM tblCustomerGroupsAndProductTypes "
            ' Existing product-type rows are removed first, so the loop writes one row per
            ' VarianceTimes element, numbered from 0 again. An empty array leaves the group with
            ' none.
            SQL += " WHERE GroupId = " + GroupId.ToString
            Command.CommandText = SQL
            Command.ExecuteNonQuery()

            'Product Types
            VarianceInstance = 0
            ' Unlike the insert, there is no Nothing check. A Nothing array fails the loop and
            ' rolls back the whole update. Positions become ProductTypeId values and the
            ' values go to the VarianceTime column, as in the insert.
            For Each ProductTypeId In VarianceTimes
                SQL = "INSERT INTO tblCustomerGroupsAndProductTypes (GroupId, ProductTypeId, VarianceTime) VALUES "
                SQL += "(" + _
                    GroupId.ToString + "," + _
                    CStr(VarianceInstance) + "," + _
                    CStr(ProductTypeId) + ")"
                Command.CommandText = SQL
                Command.ExecuteNonQuery()

                VarianceInstance += 1
            Next


            ' The commit covers the UPDATE, both DELETEs and every insert together.
            sqlTransaction.Commit()
            Return True

        Catch ex As Exception
            ' Same failure handling as the insert: everything is rolled back and False is returned
            ' without the exception.
            If sqlTransaction IsNot Nothing Then sqlTransaction.Rollback()
            Return False
        Finally
            SQLConnection.Close()
            If sqlTransaction IsNot Nothing Then sqlTransaction.Dispose()
            Command.Dispose()
            SQLConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Inserta un grupo de Clientes
    ''' </summary>
    Public Function InsertCustomerGroup(ByVal CompanyId As Integer, _
    ByRef GroupId As Integer, ByVal Name As String, ByVal HeadquarterId As Integer, ByVal AccountManagerId As Integer, _
    ByVal FacilitySalesPersonId As Integer, ByVal CreatedBy As String, ByVal Comments As String, _
    ByVal VarianceTimes() As Integer, _
    ByVal MinDaysBeforeOrdering As Integer, ByVal ApplyOrderRestrictions As Boolean, ByVal DataTransferSystemId As Integer,
    ByVal PullDateTitle As String, ByVal PullDateFormat As String, ByVal CarrierGroupIds As String(),
    ByVal StoreAllocationEnabled As Boolean, ByVal EDITradingPartnerId As Integer,
    ByVal AccountNumber As String, ByVal PullDateType As Integer, ByVal ProductGettingMode As Integer, ByVal OrganizationId As Integer?,
    ByVal UseOrderIntegrationNumber As Boolean, ByVal UseCustomerGroupAccountNumber As Boolean, ByVal GroupType As Integer,
    ByVal ParentCustomerId As Integer?, ByVal dtCustomerGroupProductCategoryDailyContribution As DataTable, ByVal BOLRequiredForInvoicing As Boolean, ByVal Users As String(),
    ByVal BOLAcceptanceMode As Integer, ByVal DefaultSingleBillOfLadingDocument As Integer?, ByVal DefaultMultiBillOfLadingDocument As Integer?, ByVal AllocationManagerId As Integer, ByVal FinalProductScanningMode As Integer, ByVal AllowCreateInvoicesWithoutShipping As Boolean, ByVal ApprovalRequired As Boolean, ByVal IsBonded As Boolean, ByVal DueDateCalculationDay As Integer, ByVal PullDateCalculationDay As Integer, ByVal JulianDateCalculationDay As Integer, ByVal JulianDateTitle As String, ByVal DefaultStorageZone As Integer, ByVal DaysPlannedDateToDueDate As Integer,
    ByVal InvoiceTypeId As Integer, ByVal UPCCharLength As Integer, ByVal RequiresPalletLabel As Boolean, ByVal MandatorySlot As Boolean, ByVal ThirdPartyServicesType As Integer, ByVal DSDBehavior As Boolean, ByVal RequieredPalletLabel As Boolean, ByVal CompanyPrefix As String, ByVal SupplierVendorCode As String, ByVal DefaultOrderType As Integer, ByVal ConsolidateDocuments As Boolean, ByVal GroupMethod As String) As Boolean
        ' Passes every argument through in the same order to the InsertCustomerGroup overload that
        ' takes ten more parameters, filling those with False, True, False, -1, -1, "", -1, "",
        ' False and "". Its Boolean result is returned unchanged.
        Return Me.InsertCustomerGroup(CompanyId, GroupId, Name, HeadquarterId, AccountManagerId, FacilitySalesPersonId, CreatedBy, Comments, VarianceTimes, MinDaysBeforeOrdering, ApplyOrderRestrictions, DataTransferSystemId, PullDateTitle, PullDateFormat, CarrierGroupIds, StoreAllocationEnabled, EDITradingPartnerId, AccountNumber, PullDateType, ProductGettingMode,
                                      OrganizationId, UseOrderIntegrationNumber, UseCustomerGroupAccountNumber, GroupType, ParentCustomerId, dtCustomerGroupProductCategoryDailyContribution, BOLRequiredForInvoicing, Users,
                                      BOLAcceptanceMode, DefaultSingleBillOfLadingDocument, DefaultMultiBillOfLadingDocument, AllocationManagerId, FinalProductScanningMode, AllowCreateInvoicesWithoutShipping, ApprovalRequired, IsBonded, DueDateCalculationDay, PullDateCalculationDay, JulianDateCalculationDay, JulianDateTitle, DefaultStorageZone, DaysPlannedDateToDueDate, InvoiceTypeId, UPCCharLength, RequiresPalletLabel, MandatorySlot, ThirdPartyServicesType, DSDBehavior, RequieredPalletLabel, CompanyPrefix, SupplierVendorCode, DefaultOrderType, ConsolidateDocuments, GroupMethod, False, True, False, -1, -1, "", -1, "", False, "")
    End Function
#End Region

End Class

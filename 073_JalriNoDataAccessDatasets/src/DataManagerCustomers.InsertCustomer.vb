Imports System.Data.SqlClient
Imports JalriNo.General.DataAccess
Imports GalviNor.Core.Services
Imports GalviNor.Azure.EventGridV4
Imports JalriNo.Enums
Imports GalviNor.Core.Text
Imports JalriNo.Integration.Core
Imports Newtonsoft.Json

Partial Public Class DataManagerCustomers
    Inherits DataManagerCommon
#Region "Customers"

#Region "Customers Methods"

#Region "Customers Methods SelectCustomer"

    ''' <summary>
    ''' Save on tblCustomer and  on tblcustomersUsers
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsertCustomer(ByRef CustomerId As Integer,
                                   ByVal CompanyId As Integer,
                                   ByVal UserId As Integer,
                                   ByVal AccountNumber As String,
                                   ByVal Name As String,
                                   ByVal StoreAlias As String,
                                   ByVal Address As String,
                                   ByVal StateId As Integer,
                                   ByVal City As String,
                                   ByVal ZipCode As String,
                                   ByVal Phone As String,
                                   ByVal Fax As String,
                                   ByVal SalespersonId As Integer,
                                   ByVal PaymentConditionsId As Integer,
                                   ByVal CreditLimit As Single,
                                   ByVal SaleTypeId As Integer,
                                   ByVal StatusId As Integer,
                                   ByVal BillToId As String,
                                   ByVal Comments As String,
                                   ByVal ContactName As String,
                                   ByVal ContactJobTitle As String,
                                   ByVal ContactHomeAddress As String,
                                   ByVal ContactStateId As Integer,
                                   ByVal ContactCity As String,
                                   ByVal ContactZipCode As String,
                                   ByVal ContactPhone As String,
                                   ByVal ContactMobile As String,
                                   ByVal ContactFax As String,
                                   ByVal ContactEmail As String,
                                   ByVal ContactEspouseName As String,
                                   ByVal ContactBirthDate As String,
                                   ByVal ContactEspouseBirthDate As String,
                                   ByVal ContactAnniversary As String,
                                   ByVal ContactComments As String,
                                   ByVal BillAddress As String,
                                   ByVal BillCity As String,
                                   ByVal BillStateId As Integer,
                                   ByVal BillZipCode As String,
                                   ByVal BillName As String,
                                   ByVal ShippingLabelTypeId As Integer,
                                   ByVal UPCLabelTypeId As Integer,
                                   ByVal TransitTime1 As Integer,
                                   ByVal TransitTime2 As Integer,
                                   ByVal ProductionPlantId As Integer,
                                   ByVal ShipmentMethodOfPayment As String,
                                   ByVal OrderTypeId As Integer,
                                   ByVal ConsolidationPointId As Object,
                                   ByVal EDIAllowances As Integer,
                                   ByVal AllowMixPallets As Boolean,
                                   ByVal Users() As String,
                                   ByVal ShippingMode As Integer,
                                   ByVal InvoicingMode As Integer,
                                   ByVal HasVendorManagement As Boolean,
                                   ByVal GlobalEntity As Boolean,
                                   ByVal dtCustomerCodes As DataTable,
                                   ByVal CustomerType As String,
                                   ByVal dtCustomerBoxSize As DataTable,
                                   ByVal AccountReceivableMode As Integer,
                                   ByVal dtCustomerGroupProductCategoryDailyContribution As DataTable,
                                   ByVal ValidationColumns As List(Of String),
                                   ByVal BillingMode As Integer,
                                   ByVal AllowModifyQuantities As Byte,
                                   ByVal UnitsOfMeasure As String,
                                   ByVal ComboInvoicingUnitOfMeasure As String,
                                   ByVal DefaultSingleBillOfLadingDocument As Integer?,
                                   ByVal DefaultMultiBillOfLadingDocument As Integer?,
                                   ByVal StoreCategory As Integer?,
                                   ByVal IsApprovalRequired As Boolean,
                                   ByVal IsStandingOrderApprovalRequired As Boolean,
                                   ByVal IsBonded As Boolean,
                                   ByVal ApplyGST As Boolean,
                                   ByVal IsSpecificConfiguration As Boolean,
                                   ByVal FacilityDefaultId As Integer,
                                   ByVal DefaultCarrierId As Integer,
                                   ByVal DueDateCalculationDays As Integer,
                                   ByVal DestinationIdPackingList As Boolean,
                                   ByVal PullDateTitle As String,
                                   ByVal JulianDateTitle As String,
                                   ByVal PullDateCalculationDays As Integer,
                                   ByVal JulianDateCalculationDays As Integer,
                                   ByVal DefaultStorageZone As Integer,
                                   ByVal IsPropagation As Boolean,
                                   ByVal AllowPrintBatchShippingLabel As Boolean,
                                   ByVal ProductsRestricted As Boolean,
                                   ByVal UPCCharLength As Integer,
                                   ByVal dtContactPhones As DataTable,
                                   ByVal IgnoreDateRestrictions As Boolean,
                                   ByVal Mails As String,
                                   ByVal TransferMethodInvoices As Integer,
                                   ByVal TransferMethodStatements As Integer,
                                   ByVal PrintStatements As Integer,
                                   ByVal HoldAutomatica As Integer,
                                   ByVal CreditApplication As Integer,
                                   ByVal PersonalGuarantee As Integer,
                                   ByVal SalesTax As Single,
                                   ByVal Insured As Integer,
                                   ByVal FinancialCharges As Integer,
                                   ByVal EarlyPaymentDiscount As Single,
                                   ByVal SalesTaxExemptNumber As String,
                                   ByVal SalesTaxExemptYear As String,
                                   ByVal CreditCards As Integer,
                                   ByVal ConveniousFee As Single,
                                   ByVal HaveCreditReferences As Integer,
                                   ByVal CreditReferences As String,
                                   ByVal PercentageFinancialCharges As Single,
                                   ByVal EarlyPayment As Integer,
                                   ByVal MailsStatements As String,
                                   ByVal DataInvoicesVia As String,
                                   ByVal DataStatementsVia As String,
                                   ByVal AllowUPCEdition As String,
                                   ByVal BoxHardgoodsCost As Boolean,
                                   ByVal CostingUnitId As Integer,
                                   Optional ByVal DistributionRoute As Boolean = False,
                                   Optional ByVal FillLineUPC As Boolean = False,
                                   Optional ByVal EDITradingPartner As Integer = -1) As Boolean

        Dim cn As New SqlConnection(strconn)
        Dim cm As New SqlCommand
        Dim tr As SqlTransaction = Nothing
        Dim sql, GlobalId, UserIdStr, DefaultStorageZoneStr, StateName, BillStateName, FacilityDefaultIdStr As String
        Dim CustomerIdByCustomerCode As Integer? = Nothing
        Dim CustomerIdSearch As Integer? = Nothing
        UserIdStr = "NULL"
        DefaultStorageZoneStr = ""
        StateName = ""
        BillStateName = ""
        FacilityDefaultIdStr = ""

        ' A UserId of -1 is written as the SQL keyword NULL. Any other value is written as its
        ' digits, so 42 becomes 42 in the VALUES list.
        If UserId = -1 Then
            UserIdStr = "NULL"
        Else
            UserIdStr = UserId.ToString()
        End If
        ' DefaultStorageZone uses the same -1 rule and maps to NULL. The text is placed unquoted
        ' in the VALUES list at the DefaultStorageZone position.
        If DefaultStorageZone = -1 Then
            DefaultStorageZoneStr = "NULL"
        Else
            DefaultStorageZoneStr = DefaultStorageZone.ToString()
        End If

        ' When GlobalEntity is True, the text NEWID() goes into the statement without quotes. The
        ' server then creates a new GUID for GlobalID. Otherwise the column gets NULL.
        If GlobalEntity Then
            GlobalId = "NEWID()"
        Else
            GlobalId = "NULL"
        End If
        ' The sentinel for FacilityDefaultId is 0, not -1 as for the other ids. A
        ' FacilityDefaultId of -1 is therefore written as -1, not NULL.
        If FacilityDefaultId = 0 Then
            FacilityDefaultIdStr = "NULL"
        Else
            FacilityDefaultIdStr = FacilityDefaultId.ToString().Trim()
        End If
        ' The new id is taken here, before the connection opens, so it is not inside the
        ' transaction begun below. CustomerId is ByRef, so the caller sees this id after success
        ' and -1 after any failure.
        CustomerId = CInt(GetNextID("tblCustomers", "CustomerId"))

        ' These strings are concatenated into the INSERT without added quotes. Each must be in SQL
        ' literal form by the time the text is built, so these calls must stay before the INSERT
        ' is assembled.
        FormatToSQL(AccountNumber)
        FormatToSQL(Name)
        FormatToSQL(StoreAlias)
        FormatToSQL(Address)
        FormatToSQL(City)
        FormatToSQL(ZipCode)
        FormatToSQL(Phone)
        FormatToSQL(Fax)
        FormatToSQL(BillToId)
        FormatToSQL(Comments)
        FormatToSQL(ContactName)
        FormatToSQL(ContactJobTitle)
        FormatToSQL(ContactHomeAddress)
        FormatToSQL(ContactCity)
        FormatToSQL(ContactZipCode)
        FormatToSQL(ContactPhone)
        FormatToSQL(ContactMobile)
        FormatToSQL(ContactFax)
        FormatToSQL(ContactEmail)
        FormatToSQL(ContactEspouseName)
        FormatToSQL(ContactEspouseBirthDate)
        FormatToSQL(ContactBirthDate)
        FormatToSQL(ContactAnniversary)
        FormatToSQL(ContactComments)
        FormatToSQL(BillAddress)
        FormatToSQL(BillCity)
        FormatToSQL(BillZipCode)
        FormatToSQL(BillName)
        FormatToSQL(PullDateTitle)
        FormatToSQL(JulianDateTitle)
        ' CInt converts "12" to 12. It turns Nothing into 0, so a missing point is written as 0,
        ' not NULL. A value it cannot convert, such as "abc" or DBNull, throws, and the catch
        ' swaps the whole Object for the text "NULL". ToString at the VALUES position then gives
        ' either the number or NULL.
        Try
            ConsolidationPointId = CInt(ConsolidationPointId)
        Catch ex As Exception
            ConsolidationPointId = "NULL"
        End Try

        ' Everything from opening the connection to the commit is in one Try. Any exception, from
        ' this method or from the helpers, goes to the single Catch, which rolls back.
        Try
            cn.Open()
            cm.Connection = cn
            ' The transaction is set on cm, and every later statement, helpers included, runs
            ' through cm. That puts the customer row, the user links, codes, boxes, contributions,
            ' columns and phones in one unit of work.
            tr = cn.BeginTransaction()
            cm.Transaction = tr

            cm.CommandType = CommandType.Text
            ' A state id of -1 leaves the name empty. An empty name is later written as NULL in
            ' the State and BillState columns.
            If StateId <> -1 Then
                StateName = GetStateNameById(StateId)
            End If
            If BillStateId <> -1 Then
                BillStateName = GetStateNameById(BillStateId)
            End If

            ' The column list and the VALUES list are matched only by position. A column added or
            ' moved here needs its value at the same place in the VALUES text, or values land in
            ' the wrong columns or the statement fails.
            sql = "INSERT INTO tblCustomers (CompanyId, CustomerId, UserId, AccountNumber, Name, Alias, Address, City"
            sql &= ", StateId, ZipCode, Phone, Fax, ContactName, ContactJobTitle, ContactPhone"
            sql &= ", ContactMobile, ContactFax, ContactEmail, ContactBirthDate, ContactEspouseName"
            sql &= ", ContactEspouseBirthDate, ContactAnniversary, ContactHomeAddress, ContactCity"
            sql &= ", ContactStateId, ContactZipCode, Comments, ContactComments, SalesPersonId, PaymentConditionId"
            sql &= ", CreditLimit, SaleTypeId, StatusId, BillToId, BillAddress, BillCity, BillStateId, BillZipCode, BillName, ShippingLabelTypeId, UpcLabelTypeId"
            sql &= ", TransitTime1, TransitTime2, ProductionPlantId, ShipmentMethodOfPayment, OrderTypeId, ConsolidationPointId, EDIAllowances, AllowMixPallets, ShippingMode "
            sql &= ", InvoicingMode, HasVendorManagement,GlobalID, CustomerType, AccountReceivableMode, MultiStoreBillingMode, AllowModifyQuantities,InvoicingUnitOfMeasure, ComboInvoicingUnitOfMeasure, DefaultSingleBillOfLadingDocument, DefaultMultiBillOfLadingDocument, StoreCategory, State, BillState"
            sql &= ", ApprovalRequired, StandingOrderApprovalRequired, IsBonded, ApplyGST, HaveSpecificConfiguration, FacilityDefaultId, DefaultCarrierId, DueDateCalculationDays, DestinationIdPackingList"
            sql &= ", PullDateTitle, JulianDateTitle, PullDateCalculationDays, JulianDateCalculationDays, DefaultStorageZone,IsPropagation, AllowPrintBatchShippingLabel, ProductsRestricted, UPCCharLength, IgnoreDateRestrictions, Mails "
            sql &= ", TransferMethodInvoices, TransferMethodStatements, PrintStatements, HoldAutomatica, CreditApplication,PersonalGuarantee, SalesTax, Insured, FinancialCharges, EarlyPaymentDiscount, SalesTaxExemptNumber, SalesTaxExemptYear "
            sql &= ", CreditCards, ConveniousFee, HaveCreditReferences, CreditReferences, PercentageFinancialCharges, EarlyPayment, MailsStatements, DataInvoicesVia, DataStatementsVia, AllowUPCEdition, DistributionRoute, FillLineUPC, BoxHardgoodsCost, CostingUnitId, EDITradingPartnerId) VALUES "
            sql &= "(" & CompanyId.ToString() & "," & CustomerId.ToString() & "," & UserIdStr & "," & AccountNumber & "," & Name & "," & StoreAlias & "," & Address & "," & City & ","
            ' StateId -1 becomes NULL. IIf evaluates both branches, which is harmless here because
            ' both are plain strings.
            sql += CStr(IIf(StateId <> -1, StateId.ToString(), "NULL")) + ","
            sql += ZipCode & "," & Phone
            sql += "," & Fax & "," & ContactName & "," & ContactJobTitle & "," & ContactPhone & "," & ContactMobile & "," & ContactFax & "," & ContactEmail & "," & ContactBirthDate
            sql += "," & ContactEspouseName & "," & ContactEspouseBirthDate & "," & ContactAnniversary & "," & ContactHomeAddress & "," & ContactCity & ","
            sql += CStr(IIf(ContactStateId <> -1, ContactStateId.ToString(), "NULL")) + ","
            sql += ContactZipCode
            sql += "," & Comments & "," & ContactComments & "," & SalespersonId.ToString() & "," & PaymentConditionsId.ToString()
            ' Single values are formatted with the invariant culture. A CreditLimit of 1500.5 is
            ' then written as 1500.5 even where the current culture uses a comma, which would
            ' otherwise split it into two values and break the column count.
            sql += "," & CreditLimit.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & SaleTypeId.ToString() & "," & StatusId.ToString() & "," & BillToId
            sql += "," & BillAddress & "," & BillCity & ","
            sql += CStr(IIf(BillStateId <> -1, BillStateId.ToString(), "NULL")) + ","
            sql += BillZipCode & "," & BillName
            sql += "," & ShippingLabelTypeId.ToString() & "," & UPCLabelTypeId.ToString() & "," & TransitTime1.ToString() & "," & TransitTime2.ToString()
            ' This is the only value quoted inline. It is trimmed, its single quotes are doubled
            ' and it is wrapped in quotes, so " O'Neil " becomes 'O''Neil'. A Nothing value throws
            ' here, and the method returns False.
            sql += "," & ProductionPlantId.ToString() + ",'" + ShipmentMethodOfPayment.Trim().Replace("'", "''") + "'," & OrderTypeId.ToString()
            ' In VB, CInt(True) is -1, so Math.Abs turns True into 1 and False into 0 for the
            ' bit-style columns.
            sql += "," & ConsolidationPointId.ToString() & "," & EDIAllowances.ToString() & "," & Math.Abs(CInt(AllowMixPallets))
            sql += "," & ShippingMode.ToString() + "," & InvoicingMode.ToString() + "," & Math.Abs(CInt(HasVendorManagement)) & "," & GlobalId
            ' CustomerType is the only value sent as a parameter, named @CustomerType and added
            ' just before execution. BillingMode fills the MultiStoreBillingMode column, and
            ' UnitsOfMeasure fills InvoicingUnitOfMeasure.
            sql += ", @CustomerType," & AccountReceivableMode.ToString() + "," & BillingMode.ToString() + "," & AllowModifyQuantities.ToString() & "," & FormatSQLString(UnitsOfMeasure) & "," & FormatSQLString(ComboInvoicingUnitOfMeasure)
            ' Each nullable id is written as its digits when it has a value, otherwise as NULL.
            ' State names are trimmed and quoted, so " Texas" becomes 'Texas'. An empty name gives
            ' NULL.
            sql += "," & IIf(DefaultSingleBillOfLadingDocument.HasValue, DefaultSingleBillOfLadingDocument.ToString(), "NULL") + "," & IIf(DefaultMultiBillOfLadingDocument.HasValue, DefaultMultiBillOfLadingDocument.ToString(), "NULL") + "," & IIf(StoreCategory.HasValue, StoreCategory.ToString(), "NULL") + "," & IIf(StateName <> "", "'" & StateName.ToString().Trim() & "'", "NULL") + "," & IIf(BillStateName <> "", "'" & BillStateName.ToString().Trim() & "'", "NULL")
            sql += "," & Math.Abs(CInt(IsApprovalRequired)) & ", " & Math.Abs(CInt(IsStandingOrderApprovalRequired)) & ", " & Math.Abs(CInt(IsBonded)) & ", " & Math.Abs(CInt(ApplyGST)) & ", " & Math.Abs(CInt(IsSpecificConfiguration)) & ", " & FacilityDefaultIdStr
            sql += "," & DefaultCarrierId.ToString() + ", " & DueDateCalculationDays.ToString() + ", " & Math.Abs(CInt(DestinationIdPackingList))
            ' PullDateTitle and JulianDateTitle were put in literal form earlier, so ToString adds
            ' nothing to them. DefaultStorageZoneStr is the number or NULL chosen at the top of
            ' the method.
            sql += "," & PullDateTitle.ToString() & ", " & JulianDateTitle.ToString() & ", " & PullDateCalculationDays.ToString() & ", " & JulianDateCalculationDays.ToString() & ", " & DefaultStorageZoneStr & ", " & FormatSQLString(IsPropagation) & ", " & FormatSQLString(AllowPrintBatchShippingLabel) & ", " & FormatSQLString(ProductsRestricted) & ", " & UPCCharLength.ToString() & ", " & FormatSQLString(IgnoreDateRestrictions) & ", " & FormatSQLString(Mails)
            sql += "," & TransferMethodInvoices.ToString() + ", " & TransferMethodStatements.ToString() + ", " & PrintStatements.ToString() + ", " & HoldAutomatica.ToString() & ", " & CreditApplication.ToString() + ", " & PersonalGuarantee.ToString() + ", " & SalesTax.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & Insured.ToString() & ", " & FinancialCharges.ToString() & ", " & EarlyPaymentDiscount.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " & FormatSQLString(SalesTaxExemptNumber) & ", " & FormatSQLString(SalesTaxExemptYear)
            sql += "," & CreditCards.ToString() + ", " & ConveniousFee.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & HaveCreditReferences.ToString() + ", " & FormatSQLString(CreditReferences) & ", " & PercentageFinancialCharges.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " & EarlyPayment.ToString() + ", " & FormatSQLString(MailsStatements) + ", " & FormatSQLString(DataInvoicesVia) + ", " & FormatSQLString(DataStatementsVia) + ", " & FormatSQLString(AllowUPCEdition) & ", " & FormatSQLString(DistributionRoute)
            ' An EDITradingPartner of -1, which is also the optional parameter's default, stores
            ' NULL in EDITradingPartnerId. The closing parenthesis of the VALUES list is added
            ' here.
            sql += "," & FormatSQLString(FillLineUPC) + ", " & FormatSQLString(BoxHardgoodsCost) + ", " & FormatSQLString(CostingUnitId.ToString()) + ", " + IIf(EDITradingPartner = -1, "NULL", FormatSQLString(EDITradingPartner)) + ")"

            cm.CommandText = sql
            ' The parameter is added after CommandText is set and before execution. Its name must
            ' match the @CustomerType placeholder in the VALUES list.
            cm.Parameters.AddWithValue("@CustomerType", CustomerType.ToString())
            cm.ExecuteNonQuery()
            ' The parameter is cleared right after the insert. Otherwise @CustomerType would stay
            ' on cm and be sent with the DELETE, the INSERT and the helper commands that reuse
            ' this command.
            cm.Parameters.Clear()

            ' When Users is Nothing, user links are not touched at all. Any array, even an empty
            ' one, first clears the links for this customer id.
            If Not Users Is Nothing Then
                Dim UserIdValue As Integer
                ' Only entries that parse as Integer are kept, and UserIdValue just receives the
                ' parse result. For example {"5", "x", "9"} keeps 5 and 9, joined with commas into
                ' the IN list.
                Dim sUsers As String = DataManagerGeneral.ArrayToString(Users.Where(Function(u) Integer.TryParse(u, UserIdValue)).ToArray(), ",")

                ' The customer id was just taken as the next id, so this DELETE removes any link
                ' rows already stored under that id. That leaves only the links inserted below.
                sql = "DELETE tblCustomersAndUsers WHERE CustomerId = " + CustomerId.ToString()
                cm.CommandText = sql
                cm.ExecuteNonQuery()

                ' When no entry survives the Integer filter, the list is empty and no INSERT runs.
                ' The customer is then left with no user links.
                If sUsers <> "" Then
                    sql = "INSERT INTO tblCustomersAndUsers "
                    ' Only ids that exist in tblUsers are linked, so unknown ids are dropped
                    ' without error. The INSERT has no column list, so the SELECT's two values
                    ' fill the table's columns by position, and the alias has no effect.
                    sql += " Select " & CustomerId.ToString() & " As CustumerId, UserId FROM tblUsers WHERE UserId In (" & sUsers & ")"

                    cm.CommandText = sql
                    cm.ExecuteNonQuery()
                    sql = "UPDATE "
                End If
            End If

            ' The helpers below take a nullable id, so the new id is copied into an Integer?.
            ' CustomerIdByCustomerCode is never assigned in this method and is passed on as
            ' Nothing.
            CustomerIdSearch = CustomerId

            'save MultiCustomerCode
            SaveCustomerCodes(CustomerId, dtCustomerCodes, cm)
            ' Each helper receives cm, so it runs on the same open connection and transaction.
            ' Anything one of them throws undoes the customer insert as well.
            SaveCustomerBoxes(CustomerId, dtCustomerBoxSize, cm)
            SaveCustomerGroupProductCategoriesDailyContribution(CustomerIdByCustomerCode, CustomerIdSearch, dtCustomerGroupProductCategoryDailyContribution, cm)

            ' CustomerIdSearch was set just above, so .Value always has a value here.
            SaveCustomerOrderLineRequiredColumns(ValidationColumns, CustomerIdSearch.Value, cm)
            SavePhone(CustomerId, dtContactPhones, cm)
            ' The commit comes only after every helper has finished. A failure at any earlier step
            ' leaves no customer row behind.
            tr.Commit()
            Return True
        Catch ex As Exception
            ' The error is written to the trace listeners and not rethrown. Callers learn of a
            ' failure only from the False result and CustomerId being -1.
            System.Diagnostics.Trace.TraceError(ex.ToString())
            ' The transaction is still Nothing when the failure comes before BeginTransaction, for
            ' example when Open fails. In that case there is nothing to roll back.
            If tr IsNot Nothing Then tr.Rollback()
            CustomerId = -1
            Return False
        Finally
            ' The Finally block runs after both Return statements. The connection, transaction and
            ' command are released on success and on failure alike.
            cn.Close()
            If tr IsNot Nothing Then tr.Dispose()
            cn.Dispose()
            cm.Dispose()
        End Try

    End Function

#End Region

#End Region

#End Region

End Class

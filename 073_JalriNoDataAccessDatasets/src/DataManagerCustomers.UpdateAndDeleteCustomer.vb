Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.Edi.DataAccess
Imports JalriNo.Tools
Imports JalriNo.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Partial Public Class DataManagerCustomers
    Inherits DataManagerCommon


#Region "Customers"

    ''' <summary>
    ''' This function updates the information of a customer.
    ''' </summary>
    ''' <param name="CustomerId">ID of Customer.</param>
    ''' <param name="UserId">ID of User.</param>
    ''' <param name="AccountNumber"></param>
    ''' <param name="Name">Name of customer.</param>
    ''' <param name="StoreAlias">Sort name.</param>
    ''' <param name="Address">Address of customer.</param>
    ''' <param name="StateId">Id of state.</param>
    ''' <param name="City">City name.</param>
    ''' <param name="ZipCode">Zipcode name.</param>
    ''' <param name="Phone">Phone number.</param>
    ''' <param name="Fax">Fax Number.</param>
    ''' <param name="SalespersonId">Id of salesperson</param>
    ''' <param name="PaymentConditionsId">Id of payment conditions.</param>
    ''' <param name="CreditLimit">Credit limit.</param>
    ''' <param name="SaleTypeId">Id of sale type.</param>
    ''' <param name="StatusId">Id of status.</param>
    ''' <param name="BillToId">Id bill to.</param>
    ''' <param name="Comments">Comments</param>
    ''' <param name="ContactName">Name of contact.</param>
    ''' <param name="ContactJobTitle">Contact job title.</param>
    ''' <param name="ContactHomeAddress">Home address fo conatct.</param>
    ''' <param name="ContactStateId">Id of state.</param>
    ''' <param name="ContactCity">City of contact.</param>
    ''' <param name="ContactZipCode">Zip code of contact.</param>
    ''' <param name="ContactPhone">Name of customer.</param>
    ''' <param name="ContactMobile">Mobile phone of contact.</param>
    ''' <param name="ContactFax">Fax number of contact.</param>
    ''' <param name="ContactEmail">Email of contact.</param>
    ''' <param name="ContactEspouseName">Spouse name of contact.</param>
    ''' <param name="ContactBirthDate">Birthdate of contact.</param>
    ''' <param name="ContactEspouseBirthDate">Spouse birthdate of contact.</param>
    ''' <param name="ContactAnniversary">Wedding anniversary date between spouses.</param>
    ''' <param name="ContactComments">Comments about contact.</param>
    ''' <param name="BillAddress">Bill to address.</param>
    ''' <param name="BillCity">Billing city.</param>
    ''' <param name="BillStateId">Id of state.</param>
    ''' <param name="BillZipCode">Zip code of bill address.</param>
    ''' <param name="BillName">Name on bill.</param>
    ''' <param name="ShippingLabelTypeId">Id of shipping label type.</param>
    ''' <param name="UPCLabelTypeId">Id of UPC label type.</param>
    ''' <param name="TransitTime1"></param>
    ''' <param name="TransitTime2"></param>
    ''' <param name="ProductionPlantId">Production plant Id</param>
    ''' <param name="ShipmentMethodOfPayment">Method of payment</param>
    ''' <param name="OrderTypeId">Id of order type.</param>
    ''' <param name="ConsolidationPointId"></param>
    ''' <param name="EDIAllowances"></param>
    ''' <param name="Users">Array of Id's users.</param>
    ''' <param name="ModifiedBy"></param>
    ''' <param name="ShippingMode"></param>
    ''' <param name="InvoicingMode"></param>
    ''' <param name="HasVendorManagement"></param>
    ''' <param name="GlobalEntity"></param>
    ''' <param name="GlobalID"></param>
    ''' <param name="dtCustomerCodes"></param>
    ''' <param name="CustomerType">Indicates how the customer is billed.</param>
    ''' <param name="dtCustomerBoxSize"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Created: 20/08/2015 '11016 - Customer - Edit
    ''' Modified: 20/08/2015    '11016 - Customer - Edit
    ''' </remarks>
    Function UpdateCustomer(ByVal CustomerId As Integer, ByVal UserId As Integer, ByVal AccountNumber As String,
                            ByVal Name As String,
                            ByVal StoreAlias As String, ByVal Address As String,
                            ByVal StateId As Integer, ByVal City As String,
                            ByVal ZipCode As String, ByVal Phone As String, ByVal Fax As String,
                            ByVal SalespersonId As Integer, ByVal PaymentConditionsId As Integer,
                            ByVal CreditLimit As Single, ByVal SaleTypeId As Integer,
                            ByVal StatusId As Integer, ByVal BillToId As String, ByVal Comments As String,
                            ByVal ContactName As String, ByVal ContactJobTitle As String,
                            ByVal ContactHomeAddress As String, ByVal ContactStateId As Integer,
                            ByVal ContactCity As String, ByVal ContactZipCode As String,
                            ByVal ContactPhone As String, ByVal ContactMobile As String,
                            ByVal ContactFax As String, ByVal ContactEmail As String,
                            ByVal ContactEspouseName As String, ByVal ContactBirthDate As String, ByVal ContactEspouseBirthDate As String,
                            ByVal ContactAnniversary As String, ByVal ContactComments As String,
                            ByVal BillAddress As String, ByVal BillCity As String,
                            ByVal BillStateId As Integer, ByVal BillZipCode As String,
                            ByVal BillName As String,
                            ByVal ShippingLabelTypeId As Integer, ByVal UPCLabelTypeId As Integer,
                            ByVal TransitTime1 As Integer, ByVal TransitTime2 As Integer,
                            ByVal ProductionPlantId As Integer, ByVal ShipmentMethodOfPayment As String,
                            ByVal OrderTypeId As Integer, ByVal ConsolidationPointId As Object,
                            ByVal EDIAllowances As Integer, ByVal AllowMixPallets As Boolean, ByVal Users() As String,
                            ByVal ModifiedBy As String,
                            ByVal ShippingMode As Integer, ByVal InvoicingMode As Integer, ByVal HasVendorManagement As Boolean, ByVal GlobalEntity As Boolean, ByVal GlobalID As String,
                            ByVal dtCustomerCodes As DataTable, ByVal CustomerType As String, ByVal dtCustomerBoxSize As DataTable, ByVal AccountReceivableMode As Integer,
                            ByVal dtCustomerGroupProductCategoryDailyContribution As DataTable, ByVal ValidationColumns As List(Of String),
                            ByVal BillingMode As Integer, ByVal AllowModifyQuantities As Byte,
                            ByVal UnitSOfMeasure As String, ByVal ComboUnitsOfMeasure As String,
                            ByVal DefaultSingleBillOfLadingDocument As Integer?, ByVal DefaultMultiBillOfLadingDocument As Integer?,
                            ByVal StoreCategory As Integer?, ByVal IsApprovalRequired As Boolean, ByVal IsStandingOrderApprovalRequired As Boolean,
                            ByVal IsBonded As Boolean, ByVal ApplyGST As Boolean,
                            ByVal IsSpecificConfiguration As Boolean, ByVal FacilityDefaultId As Integer, ByVal DefaultCarrierId As Integer,
                            ByVal DueDateCalculationDays As Integer, ByVal DestinationIdPackingList As Boolean,
                            ByVal PullDateTitle As String, ByVal JulianDateTitle As String,
                            ByVal PullDateCalculationDays As Integer, ByVal JulianDateCalculationDays As Integer,
                            ByVal DefaultStorageZone As Integer, ByVal IsPropagation As Boolean, ByVal AllowPrintBatchShippingLabel As Boolean, ByVal ProductsRestricted As Boolean, ByVal UPCCharLength As Integer, ByVal dtContactPhones As DataTable, ByVal IgnoreDateRestrictions As Boolean,
                            ByVal Mails As String, ByVal TransferMethodInvoices As Integer, ByVal TransferMethodStatements As Integer, ByVal PrintStatements As Integer,
                            ByVal HoldAutomatica As Integer, ByVal CreditApplication As Integer, ByVal PersonalGuarantee As Integer, ByVal SalesTax As Single, ByVal Insured As Integer,
                            ByVal FinancialCharges As Integer, ByVal EarlyPaymentDiscount As Single, ByVal SalesTaxExemptNumber As String, ByVal SalesTaxExemptYear As String,
                            ByVal CreditCards As Integer, ByVal ConveniousFee As Single, ByVal HaveCreditReferences As Integer, ByVal CreditReferences As String, ByVal PercentageFinancialCharges As Single, ByVal EarlyPayment As Integer,
                            ByVal MailsStatements As String, ByVal DataInvoicesVia As String, ByVal DataStatementsVia As String, ByVal AllowUPCEdition As Boolean, ByVal BoxHardgoodsCost As Boolean, ByVal CostingUnitId As Integer,
                            Optional ByVal DistributionRoute As Boolean = False, Optional ByVal FillLineUPC As Boolean = False, Optional ByVal EDITradingPartner As Integer = -1) As Boolean


        Dim Statement As String
        Dim Connection As New SqlClient.SqlConnection(Me.mConnectionString)
        Dim dManagerCustomers As New DBManagerCustomers(Me.mConnectionString)
        Dim dManagerGeneral As New General.DataAccess.DBManagerGeneral(Me.mConnectionString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction = Nothing
        Dim CustomerGroupId, DefaultDistributionCenterId As Integer?
        Dim FoundCustomerGroupId As Integer
        Dim bIfCustomerIsEDITradingPartner As Boolean = False, bEDIStandardValid As Boolean = False
        Dim State As String = "", BillState As String = "", UserName As String = "", DefaultStorageZoneStr As String = "", FacilityDefaultIdStr As String = ""
        ' -1 stands for no user and is written as SQL NULL. Any other id, including 0, is written
        ' as its number.
        If UserId = -1 Then
            UserName = "NULL"
        Else
            UserName = UserId.ToString()
        End If

        ' -1 stores NULL in DefaultStorageZone. Any other value is written as the number.
        If DefaultStorageZone = -1 Then
            DefaultStorageZoneStr = "NULL"
        Else
            DefaultStorageZoneStr = DefaultStorageZone.ToString()
        End If

        ' Here the no-value marker is 0, not -1. For example, FacilityDefaultId 0 gives NULL,
        ' while 7 gives "7".
        If FacilityDefaultId = 0 Then
            FacilityDefaultIdStr = "NULL"
        Else
            FacilityDefaultIdStr = FacilityDefaultId.ToString().Trim()
        End If

        ' A value that cannot convert to Integer, such as DBNull.Value or non-numeric text, lands
        ' in the Catch and becomes the text NULL. In Visual Basic, Nothing converts to 0 and does
        ' not reach the Catch. Either way, ConsolidationPointId.ToString() in the UPDATE below
        ' yields a number or NULL.
        Try
            ConsolidationPointId = CType(ConsolidationPointId, Integer)
        Catch ex As Exception
            ConsolidationPointId = "NULL"
        End Try

        ' The return values are discarded, so these calls can only affect the UPDATE by changing
        ' the variables passed in. The UPDATE then places each of these variables into the text
        ' with no quotes of its own. Strings not listed here (ShipmentMethodOfPayment,
        ' CustomerType, the units of measure, Mails and others) are quoted inline or through
        ' FormatSQLString instead.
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
        FormatToSQL(ModifiedBy)
        FormatToSQL(PullDateTitle)
        FormatToSQL(JulianDateTitle)

        ' All later statements, including those run by the helper methods that receive Command,
        ' share this one connection and transaction. Any failure up to the commit therefore undoes
        ' every change together.
        Try
            Connection.Open()
            Command.Connection = Connection
            Transaction = Connection.BeginTransaction()
            Command.Transaction = Transaction
            Command.CommandType = CommandType.Text

            ' The EDI check runs through Command, so it reads inside the open transaction. Units
            ' of measure are checked only for EDI trading partners, and an empty string skips its
            ' check. A failed check throws before any write and lands in the Catch, which rolls
            ' back and rethrows.
            bIfCustomerIsEDITradingPartner = dManagerCustomers.IsCustomerEDITradingPartner(CustomerId, Command)
            If bIfCustomerIsEDITradingPartner Then
                If UnitSOfMeasure <> "" Then
                    bEDIStandardValid = dManagerGeneral.IsUnitOfMeasureEDIEnable(UnitSOfMeasure, Command)
                    If Not bEDIStandardValid Then
                        Throw New Exception("Customer unit Of measure '" & UnitSOfMeasure & "' is not valid for EDI standard.")
                    End If
                End If

                If ComboUnitsOfMeasure <> "" Then
                    bEDIStandardValid = dManagerGeneral.IsUnitOfMeasureEDIEnable(ComboUnitsOfMeasure, Command)
                    If Not bEDIStandardValid Then
                        Throw New Exception("Customer unit of measure '" & ComboUnitsOfMeasure & "' is not valid for EDI standard.")
                    End If
                End If
            End If

            ' State names are looked up only for real ids. When the id is -1 the name stays "",
            ' and the State and BillState columns are then written as NULL further down.
            If StateId <> -1 Then State = Me.GetStateNameById(StateId)
            If BillStateId <> -1 Then BillState = Me.GetStateNameById(BillStateId)

            ' The UPDATE text is built by concatenation, one column per line. Each nullable id
            ' uses its own marker, -1 or 0 as set above, to write NULL instead of a number.
            Statement = "UPDATE tblCustomers SET "
            Statement &= "UserId = " & UserName
            Statement &= ", AccountNumber = " & AccountNumber
            Statement &= ", Name = " & Name
            Statement &= ", Alias = " & StoreAlias
            Statement &= ", Address = " & Address
            Statement &= ", City = " & City
            ' CStr(IIf(...)) gives either the id text or NULL. For example, StateId 12 gives
            ' "StateId = 12" and -1 gives "StateId = NULL". ContactStateId and BillStateId follow
            ' the same rule.
            Statement &= ", StateId = " & CStr(IIf(StateId <> -1, StateId, "NULL"))
            Statement &= ", ZipCode = " & ZipCode
            Statement &= ", Phone = " & Phone
            Statement &= ", Fax = " & Fax
            Statement &= ", SalesPersonId = " & SalespersonId.ToString()
            Statement &= ", PaymentConditionId = " & PaymentConditionsId.ToString()
            ' InvariantCulture keeps a dot as the decimal separator whatever the thread culture
            ' is. For example, 1500.5 is written as 1500.5, never as 1500,5, which SQL would read
            ' as two values. SalesTax and the other Single fields below use the same rule.
            Statement &= ", CreditLimit = " & CreditLimit.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Statement &= ", SaleTypeId = " & SaleTypeId.ToString()
            Statement &= ", StatusId = " & StatusId.ToString()
            Statement &= ", Comments = " & Comments
            Statement &= ", BillToId = " & BillToId
            Statement &= ", BillAddress = " & BillAddress
            Statement &= ", BillCity = " & BillCity
            Statement &= ", BillStateId = " & CStr(IIf(BillStateId <> -1, BillStateId, "NULL"))
            Statement &= ", BillZipCode = " & BillZipCode
            Statement &= ", BillName = " & BillName
            Statement &= ", ContactName = " & ContactName
            Statement &= ", ContactJobTitle = " & ContactJobTitle
            Statement &= ", ContactHomeAddress = " & ContactHomeAddress
            Statement &= ", ContactCity = " & ContactCity
            Statement &= ", ContactStateId = " & CStr(IIf(ContactStateId <> -1, ContactStateId, "NULL"))
            Statement &= ", ContactZipCode = " & ContactZipCode
            Statement &= ", ContactPhone = " & ContactPhone
            Statement &= ", ContactMobile = " & ContactMobile
            Statement &= ", ContactFax = " & ContactFax
            Statement &= ", ContactEmail = " & ContactEmail
            Statement &= ", ContactComments = " & ContactComments
            Statement &= ", ContactBirthDate = " & ContactBirthDate
            Statement &= ", ContactEspouseName = " & ContactEspouseName
            Statement &= ", ContactEspouseBirthDate = " & ContactEspouseBirthDate
            Statement &= ", ContactAnniversary = " & ContactAnniversary
            Statement &= ", ShippingLabelTypeId = " & ShippingLabelTypeId.ToString()
            Statement &= ", UpcLabelTypeId = " & UPCLabelTypeId.ToString()
            Statement &= ", TransitTime1 = " & TransitTime1.ToString()
            Statement &= ", TransitTime2 = " & TransitTime2.ToString()
            Statement &= ", ProductionPlantId = " & ProductionPlantId.ToString()
            ' This value is trimmed, has each single quote doubled, and is wrapped in quotes right
            ' here. For example, O'Neil becomes 'O''Neil'. A Nothing argument makes Trim throw,
            ' which rolls the whole update back.
            Statement &= ", ShipmentMethodOfPayment = '" & ShipmentMethodOfPayment.Trim.Replace("'", "''") & "'"
            Statement &= ", OrderTypeId = " & OrderTypeId.ToString()
            Statement &= ", ConsolidationPointId = " & ConsolidationPointId.ToString()
            Statement &= ", EDIAllowances = " & EDIAllowances.ToString()
            ' CInt(True) is -1 in Visual Basic, so Math.Abs turns True into 1 and False into 0 for
            ' the bit column. The other Math.Abs(CInt(...)) flags below work the same way.
            Statement &= ", AllowMixPallets = " & Math.Abs(CInt(AllowMixPallets))
            Statement &= ", ShippingMode = " & ShippingMode.ToString()
            ' The modification date comes from the database server's clock, not from the client.
            Statement &= ", DateModified = GETDATE()"
            Statement &= ", ModifiedBy = " & ModifiedBy
            Statement &= ", InvoicingMode = " & InvoicingMode.ToString()
            Statement &= ", HasVendorManagement = " & Math.Abs(CInt(HasVendorManagement))
            Statement &= ", CustomerType = " & FormatSQLString(CustomerType)
            Statement &= ", AccountReceivableMode = " & AccountReceivableMode.ToString()
            Statement &= ", MultiStoreBillingMode = " & BillingMode.ToString()
            Statement &= ", AllowModifyQuantities = " & AllowModifyQuantities.ToString()
            Statement &= ", InvoicingUnitOfMeasure = " & FormatSQLString(UnitSOfMeasure)
            Statement &= ", ComboInvoicingUnitOfMeasure = " & FormatSQLString(ComboUnitsOfMeasure)
            ' IIf evaluates both branches. This is harmless here because ToString on an empty
            ' Integer? returns "" instead of throwing. Only the HasValue test picks between the
            ' number and NULL.
            Statement &= ", DefaultSingleBillOfLadingDocument = " & IIf(DefaultSingleBillOfLadingDocument.HasValue, DefaultSingleBillOfLadingDocument.ToString(), "NULL")
            Statement &= ", DefaultMultiBillOfLadingDocument = " & IIf(DefaultMultiBillOfLadingDocument.HasValue, DefaultMultiBillOfLadingDocument.ToString(), "NULL")
            Statement &= ", StoreCategory = " & IIf(StoreCategory.HasValue, StoreCategory.ToString(), "NULL")
            ' A state name found earlier is trimmed and wrapped in quotes. An empty name stores
            ' NULL.
            Statement &= ", State = " & IIf(State <> "", "'" & State.Trim & "'", "NULL")
            Statement &= ", BillState = " & IIf(BillState <> "", "'" & BillState.ToString().Trim & "'", "NULL")
            Statement &= ", ApprovalRequired = " & Math.Abs(CInt(IsApprovalRequired))
            Statement &= ", StandingOrderApprovalRequired = " & Math.Abs(CInt(IsStandingOrderApprovalRequired))
            Statement &= ", IsBonded = " & Math.Abs(CInt(IsBonded))
            Statement &= ", ApplyGST = " & Math.Abs(CInt(ApplyGST))
            Statement &= ", HaveSpecificConfiguration = " & Math.Abs(CInt(IsSpecificConfiguration))
            Statement &= ", FacilityDefaultId = " & FacilityDefaultIdStr
            Statement &= ", DefaultCarrierId = " & DefaultCarrierId.ToString()
            Statement &= ", DueDateCalculationDays = " & DueDateCalculationDays.ToString()
            Statement &= ", DestinationIdPackingList = " & Math.Abs(CInt(DestinationIdPackingList))
            Statement &= ", PullDateTitle = " & PullDateTitle.ToString()
            Statement &= ", JulianDateTitle = " & JulianDateTitle.ToString()
            Statement &= ", PullDateCalculationDays = " & PullDateCalculationDays.ToString()
            Statement &= ", JulianDateCalculationDays = " & JulianDateCalculationDays.ToString()
            Statement &= ", DefaultStorageZone = " & DefaultStorageZoneStr
            Statement &= ", IsPropagation = " & FormatSQLString(IsPropagation)
            Statement &= ", AllowPrintBatchShippingLabel = " & FormatSQLString(AllowPrintBatchShippingLabel)
            Statement &= ", ProductsRestricted = " & FormatSQLString(ProductsRestricted)
            Statement &= ", UPCCharLength = " & UPCCharLength.ToString()
            Statement &= ", IgnoreDateRestrictions = " & FormatSQLString(IgnoreDateRestrictions)
            Statement &= ", Mails = " & FormatSQLString(Mails)
            Statement &= ", TransferMethodInvoices = " & TransferMethodInvoices.ToString()
            Statement &= ", TransferMethodStatements = " & TransferMethodStatements.ToString()
            Statement &= ", PrintStatements = " & PrintStatements.ToString()
            Statement &= ", HoldAutomatica = " & HoldAutomatica.ToString()
            Statement &= ", CreditApplication = " & CreditApplication.ToString()
            Statement &= ", PersonalGuarantee = " & PersonalGuarantee.ToString()
            Statement &= ", SalesTax = " & SalesTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Statement &= ", Insured = " & Insured.ToString()
            Statement &= ", FinancialCharges = " & FinancialCharges.ToString()
            Statement &= ", EarlyPaymentDiscount = " & EarlyPaymentDiscount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Statement &= ", SalesTaxExemptNumber = " & FormatSQLString(SalesTaxExemptNumber)
            Statement &= ", SalesTaxExemptYear = " & FormatSQLString(SalesTaxExemptYear)
            Statement &= ", CreditCards = " & CreditCards.ToString()
            Statement &= ", ConveniousFee = " & ConveniousFee.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Statement &= ", HaveCreditReferences = " & HaveCreditReferences.ToString()
            Statement &= ", CreditReferences = " & FormatSQLString(CreditReferences)
            Statement &= ", PercentageFinancialCharges = " & PercentageFinancialCharges.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Statement &= ", EarlyPayment = " & EarlyPayment.ToString()
            Statement &= ", MailsStatements = " & FormatSQLString(MailsStatements)
            Statement &= ", DataInvoicesVia = " & FormatSQLString(DataInvoicesVia)
            Statement &= ", DataStatementsVia = " & FormatSQLString(DataStatementsVia)
            Statement &= ", AllowUPCEdition = " & FormatSQLString(AllowUPCEdition)
            Statement &= ", DistributionRoute = " & FormatSQLString(DistributionRoute)
            Statement &= ", FillLineUPC = " & FormatSQLString(FillLineUPC)
            Statement &= ", BoxHardgoodsCost = " & FormatSQLString(BoxHardgoodsCost)
            Statement &= ", CostingUnitId = " & FormatSQLString(CostingUnitId)
            ' -1 stores NULL for the trading partner. Any other id goes through FormatSQLString.
            Statement &= ", EDITradingPartnerId = " & IIf(EDITradingPartner = -1, "NULL", FormatSQLString(EDITradingPartner))
            ' If no customer has this id, the UPDATE changes zero rows without error. The user,
            ' code, box and phone steps below still run for that id.
            Statement &= " WHERE CustomerId = " & CustomerId.ToString()

            Command.CommandText = Statement
            Command.ExecuteNonQuery()

            ' A Nothing Users array leaves the user links as they are. A non-Nothing array
            ' replaces them: the DELETE always runs, and the INSERT runs only when the joined list
            ' is not empty. So an array that joins to "" removes every user link.
            If Not Users Is Nothing Then
                Dim AllUsers As String = DataManagerGeneral.ArrayToString(Users, ",")
                Statement = "DELETE tblCustomersAndUsers WHERE CustomerId = " & CustomerId.ToString()
                Command.CommandText = Statement
                Command.ExecuteNonQuery()
                If AllUsers <> "" Then
                    ' The list may hold only digits, commas and whitespace. For example, "3, 9"
                    ' passes and "3;9" fails. This check runs after the DELETE, but the thrown
                    ' ArgumentException lands in the Catch, which rolls that DELETE back.
                    If Not Regex.IsMatch(AllUsers, "^[0-9,\s]*$") Then
                        Throw New ArgumentException("Invalid user list.", "Users")
                    End If
                    ' The insert selects from tblUsers, so only ids that exist there are linked.
                    ' For example, with users 3 and 9 where 9 does not exist, only (CustomerId, 3)
                    ' is inserted.
                    Statement = "INSERT INTO tblCustomersAndUsers "
                    Statement &= " SELECT " & CustomerId.ToString() & " AS CustomerId, " & "UserId"
                    Statement &= " FROM tblUsers WHERE UserId IN (" & AllUsers & ")"
                    Command.CommandText = Statement
                    Command.ExecuteNonQuery()
                End If
            End If

            ' Each helper gets the same Command, so its writes join this transaction and are
            ' committed or rolled back with the UPDATE.
            Me.SaveCustomerCodes(CustomerId, dtCustomerCodes, Command)
            Me.SaveCustomerBoxes(CustomerId, dtCustomerBoxSize, Command)
            Me.SaveCustomerOrderLineRequiredColumns(ValidationColumns, CustomerId, Command)
            ' The customer's own id is passed as the group argument. DefaultDistributionCenterId
            ' stays Nothing unless the lookup finds a group. For example, a lookup result of 42
            ' passes 42 as the first argument, while -1 passes Nothing.
            CustomerGroupId = CustomerId
            FoundCustomerGroupId = Me.GetCustomerGroupIdByCustomerId(CustomerId, Command)
            If FoundCustomerGroupId <> -1 Then DefaultDistributionCenterId = FoundCustomerGroupId
            Me.SaveCustomerGroupProductCategoriesDailyContribution(DefaultDistributionCenterId, CustomerGroupId, dtCustomerGroupProductCategoryDailyContribution, Command)
            Me.SavePhone(CustomerId, dtContactPhones, Command)
            ' The commit comes only after every helper has returned, and the True result is set
            ' only after the commit.
            Transaction.Commit()
            UpdateCustomer = True

        Catch ex As Exception
            ' Rollback runs only if BeginTransaction succeeded. The caller then gets the same
            ' exception object, but Throw ex restarts its stack trace at this line.
            If Not Transaction Is Nothing Then Transaction.Rollback()
            Throw ex
        Finally
            ' Cleanup runs on both success and failure. The transaction is disposed only if it was
            ' created.
            Connection.Close()
            If Not Transaction Is Nothing Then Transaction.Dispose()
            Connection.Dispose()
            Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Customer codes are replaced, not merged. A Nothing table skips everything and keeps the
    ''' existing codes. Otherwise every code of the customer is deleted, and one row is inserted for
    ''' each table row whose Code is not DBNull. So a row with a cleared code ends up deleted. All
    ''' statements run on the caller's Command and therefore inside the caller's transaction. The
    ''' function declares no return type and returns Nothing.
    ''' </summary>
    Function SaveCustomerCodes(ByVal CustomerId As Integer, ByVal dtCustomerCodes As DataTable, ByRef Command As SqlClient.SqlCommand)
        Dim Statement As String
        If dtCustomerCodes Is Nothing = False Then
            Try
                Statement = "DELETE FROM tblCustomerCodes WHERE CustomerId = " & CustomerId.ToString()
                Command.CommandText = Statement
                Command.ExecuteNonQuery()
                For Each dr As DataRow In dtCustomerCodes.Rows
                    If dr("Code") Is DBNull.Value = False Then
                        Statement = "INSERT INTO tblCustomerCodes (CustomerId,CodeTypeId, Code) VALUES (" & CustomerId.ToString() & "," & dr("CodeTypeId").ToString() & "," & FormatSQLString(dr("Code")) & ")"
                        Command.CommandText = Statement
                        Command.ExecuteNonQuery()
                    End If
                Next
            Catch ex As Exception
                ' Throw with no argument passes the exception on with its stack trace intact. The
                ' caller's Catch then decides whether to roll back.
                Throw
            End Try
        End If
    End Function

    ''' <summary>
    ''' Search all carriers associated to customer.
    ''' </summary>
    ''' <param name="Id">Customer ID.</param>
    ''' <param name="OrderBy"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCustomerCarriers(ByVal Id As Integer, ByVal OrderBy As String) As DataTable

        Dim Statement As String
        ' OrderBy is placed into the text directly, so it is limited to word characters,
        ' whitespace, commas, brackets and dots. For example, "[Name] DESC, CarrierId" passes and
        ' "Name;" throws ArgumentException. A Nothing or empty OrderBy skips both the check and
        ' the ORDER BY clause.
        If Not String.IsNullOrEmpty(OrderBy) AndAlso Not Regex.IsMatch(OrderBy, "^[\w\s,\[\]\.]+$") Then
            Throw New ArgumentException("Invalid sort expression.", "OrderBy")
        End If
        Statement = "SELECT * FROM qryCustomersAndCarriers WHERE CustomerId = " & Id.ToString()
        If Not String.IsNullOrEmpty(OrderBy) Then Statement += " ORDER BY " & OrderBy
        GetCustomerCarriers = Me.GetDataTable(Statement)

    End Function

    ''' <summary>
    ''' This function deletes a customer.
    ''' </summary>
    ''' <param name="Id">ID of customer.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DeleteCustomer(ByVal Id As Integer) As Boolean
        ' The link rows in tblCustomersStorageZones and tblCustomersAndCarriers are deleted before
        ' the customer row, all in one transaction. Deleting an id that does not exist changes
        ' nothing and still returns True.
        Dim Statement As String
        Dim Connection As New SqlClient.SqlConnection(Me.mConnectionString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction = Nothing
        Try
            Connection.Open()
            Transaction = Connection.BeginTransaction()
            Command.Connection = Connection
            Command.Transaction = Transaction
            Command.CommandType = CommandType.Text
            Statement = "DELETE FROM tblCustomersStorageZones WHERE CustomerId = " & Id.ToString()
            Command.CommandText = Statement
            Command.ExecuteNonQuery()
            Statement = "DELETE FROM tblCustomersAndCarriers WHERE CustomerId = " & Id.ToString()
            Command.CommandText = Statement
            Command.ExecuteNonQuery()
            Statement = "DELETE FROM tblCustomers WHERE CustomerId = " & Id.ToString()
            Command.CommandText = Statement
            Command.ExecuteNonQuery()
            Transaction.Commit()
            Return True
        Catch ex As Exception
            If Not Transaction Is Nothing Then Transaction.Rollback()
            Return False
        Finally
            Connection.Close()
            If Not Transaction Is Nothing Then Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' This function is to verify and eliminate the custmer into a order.
    ''' </summary>
    ''' <param name="Id">Customer ID</param>
    ''' <returns>True or False</returns>
    ''' <remarks>Modified 10/12/2014</remarks>
    Function SearchCustomersInOrders(ByVal Id As Integer) As Boolean
        ' The method returns True when tblOrders has at least one row for the customer. For
        ' example, 3 orders give True and 0 give False.
        Dim Statement As String
        Dim Connection As New SqlClient.SqlConnection(Me.mConnectionString)
        Dim Command As New SqlCommand
        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            ' The query runs through GetDataTable, not through Command. COUNT always returns
            ' exactly one row, even when there are no orders, so Rows(0) exists.
            Statement = "select count(CustomerId) from tblOrders where CustomerId  =" & Id.ToString()
            Dim DataTable As DataTable
            DataTable = Me.GetDataTable(Statement)
            ' ItemArray(0) is an Object, so this comparison with 1 is resolved at run time against
            ' the count value.
            If DataTable.Rows(0).ItemArray(0) >= 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Errors propagate unchanged. The Finally block still closes and disposes the
            ' connection and command.
            Throw
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

#End Region

End Class

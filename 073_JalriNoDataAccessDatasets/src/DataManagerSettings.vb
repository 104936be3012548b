Imports System.Data.SqlClient
Imports JalriNo.Tools.SqlHelperLayer
Imports JalriNo.DataAccess
Imports GalviNor.Core.Services
Imports System.Text

''' <summary>
''' Shared methods here read and write the settings tables named [Settings.*], each holding one
''' configuration row keyed by Id 0 (Id 1 for the single-order table), and pass values around as
''' DataRow objects. The Get...DataRow methods build detached template rows whose column names match
''' what the matching Update methods read by name. Most methods open their own SqlConnection from
''' the shared ConnString. The instance methods go through the inherited GetDataTable, GetScalar and
''' GetNextID helpers instead.
''' </summary>
Public Class DataManagerSettings
  Inherits DataManagerCommon

  ''' <summary>
  ''' Backing field for ConnString. Being Shared, it holds one value for the whole process rather
  ''' than one per instance. It stays Nothing until an instance is constructed or ConnString is
  ''' assigned, so the shared methods need one of those to happen before they try to open a
  ''' connection.
  ''' </summary>
  Private Shared ConnectionString As String

  ''' <summary>
  ''' Hands the connection string to the base class with an empty second argument, then also stores
  ''' it in the shared ConnString. Constructing a second instance with a different string therefore
  ''' redirects every shared method in the process to that database.
  ''' </summary>
  Public Sub New(ConnectionString As String)
    MyBase.New(ConnectionString, "")
    ConnString = ConnectionString
  End Sub

  ''' <summary>
  ''' Process-wide accessor over the shared ConnectionString field. The Update/Get methods below
  ''' read it through this property, while UpdateAccountingSettings, UpdateProductSettings,
  ''' SavePrinters and the single-order methods read the field directly; both see the same value.
  ''' </summary>
  Public Shared Property ConnString As String
    Get
      Return ConnectionString
    End Get
    Set(value As String)
      ConnectionString = value
    End Set
  End Property

  ''' <summary>
  ''' No explicit values are given, so the members are numbered by declaration order: Bouquet = 0,
  ''' RoseBouquet = 1, Arrangement = 2, Consumer = 3, Bulk = 4. Inserting a member in the middle
  ''' shifts every later number.
  ''' </summary>
  Public Enum ProductTypes
    Bouquet
    RoseBouquet
    Arrangement
    Consumer
    Bulk
  End Enum
  ''' <summary>
  ''' Numbered by declaration order: DifferentConsecutive = 0, UniqueConsecutive = 1.
  ''' </summary>
  Public Enum PONumberCreationMode
    DifferentConsecutive
    UniqueConsecutive
  End Enum
  ''' <summary>
  ''' Upserts the human-resources row with Id 0 inside one transaction. It first tries an UPDATE;
  ''' only when that touches no row does it build an INSERT. The values are taken from the row with
  ''' ToString and written into the SQL as literals. It returns True after commit, or False after
  ''' rollback when any step throws.
  ''' </summary>
  Public Shared Function UpdateHumanResourcesSettings(dr As DataRow) As Boolean
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    Dim SqlTr As SqlTransaction
    Dim SQL As String = ""
    Dim blnResult As Boolean
    Dim RecordsFound As Integer = 0

    Try
      SqlCn.Open()
      ' The transaction ties the UPDATE and any INSERT together, so a failure in either leaves the
      ' table as it was.
      SqlTr = SqlCn.BeginTransaction
      SqlCo.Connection = SqlCn
      SqlCo.Transaction = SqlTr
      SqlCo.CommandType = CommandType.Text

      'UPDATE SETTINGS
      SQL = "UPDATE [Settings.HumanResources] SET "
      SQL &= " OvertimeApplicationMode = " & dr("OvertimeApplicationMode").ToString
      SQL &= ", RegularTime = " & dr("RegularTime").ToString
      SQL &= ", OvertimeFactor = " & dr("OvertimeFactor").ToString
      ' A DBNull DoubleTime is written as the SQL keyword NULL rather than as empty text. IIf
      ' evaluates both branches, but DBNull.ToString returns an empty string, so the unused branch
      ' does not throw.
      SQL &= ", DoubleTime = " & IIf(dr("DoubleTime") Is DBNull.Value, "NULL", dr("DoubleTime").ToString)
      SQL &= ", DoubleTimeFactor = " & IIf(dr("DoubleTimeFactor") Is DBNull.Value, "NULL", dr("DoubleTimeFactor").ToString)
      SQL &= ", PaymentType = " & dr("PaymentType").ToString
      SQL &= ", PayrollFirstDayOfWeek = " & dr("PayrollFirstDayOfWeek").ToString
      ' Every settings table here keeps a single row. Id 0 is the key that both the UPDATE and the
      ' fallback INSERT target.
      SQL &= " WHERE Id = 0"

      SqlCo.CommandText = SQL
      ' ExecuteNonQuery returns the number of rows the UPDATE affected. A result of 0 means the Id
      ' 0 row does not exist yet.
      RecordsFound = SqlCo.ExecuteNonQuery
      If RecordsFound = 0 Then
        'INSERT SETTING
        SQL = "INSERT INTO [Settings.HumanResources] "
        SQL &= "(Id, OvertimeApplicationMode, RegularTime, OvertimeFactor, DoubleTime, DoubleTimeFactor, PaymentType, PayrollFirstDayOfWeek) "
        SQL &= " VALUES "
        ' The INSERT writes the literal Id 0 so that the next call's UPDATE finds the row.
        SQL &= "(0"
        SQL &= "," & dr("OvertimeApplicationMode").ToString
        SQL &= "," & dr("RegularTime").ToString
        SQL &= "," & dr("OvertimeFactor").ToString
        SQL &= "," & dr("DoubleTime").ToString
        SQL &= "," & dr("DoubleTimeFactor").ToString
        SQL &= "," & dr("PaymentType").ToString
        SQL &= "," & dr("PayrollFirstDayOfWeek").ToString
        SQL &= ")"
      End If

      ' This second ExecuteNonQuery runs whatever SQL now holds. That is the INSERT when the
      ' UPDATE matched nothing; otherwise SQL still holds the same UPDATE text and it runs again
      ' within the transaction.
      SqlCo.CommandText = SQL
      RecordsFound = SqlCo.ExecuteNonQuery

      SqlTr.Commit()
      blnResult = True
    Catch ex As Exception
      ' The rollback undoes whatever the transaction already executed before the failure, and the
      ' method reports False instead of rethrowing.
      SqlTr.Rollback()
      blnResult = False
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlCo.Dispose()
      SqlTr.Dispose()
    End Try
    Return blnResult
  End Function
  ''' <summary>
  ''' Returns the human-resources row with Id 0, or Nothing when the table has no such row. The
  ''' connection is opened before the Try, so a failure to open propagates directly. A Fill failure
  ''' is rethrown after the Finally block has closed and disposed the connection and adapter.
  ''' </summary>
  Public Shared Function GetHumanResourcesSettings() As DataRow
    Dim SqlCn As New SqlClient.SqlConnection(ConnString)
    Dim sqladapter As New SqlClient.SqlDataAdapter
    Dim strSQL As String = ""
    Dim ds As New DataTable
    Dim dr As DataRow

    strSQL = "SELECT * FROM [Settings.HumanResources] WHERE Id = 0"
    SqlCn.Open()
    sqladapter = New SqlClient.SqlDataAdapter(strSQL, SqlCn)
    Try
      ' Fill leaves an already-open connection open, which is why the Finally block closes it
      ' explicitly.
      sqladapter.Fill(ds)

    Catch ex As Exception
      Throw ex
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      sqladapter.Dispose()
    End Try

    ' Callers must test the result for Nothing before indexing it. The returned DataRow stays
    ' attached to the local DataTable, which remains reachable through the row's Table property.
    If ds.Rows.Count > 0 Then
      dr = ds.Rows(0)
    Else
      dr = Nothing
    End If
    Return dr
  End Function

  ''' <summary>
  ''' Builds an empty, detached row whose columns carry the names and types
  ''' UpdateHumanResourcesSettings reads. NewRow does not add the row to the table, and every column
  ''' starts as DBNull until the caller fills it in.
  ''' </summary>
  Public Shared Function GetHumanResourcesSettingsDataRow() As DataRow
    Dim dt As New DataTable

    dt.Columns.Add("OvertimeApplicationMode", System.Type.GetType("System.Int32"))
    dt.Columns.Add("RegularTime", System.Type.GetType("System.Double"))
    dt.Columns.Add("OvertimeFactor", System.Type.GetType("System.Double"))
    dt.Columns.Add("DoubleTime", System.Type.GetType("System.Double"))
    dt.Columns.Add("DoubleTimeFactor", System.Type.GetType("System.Double"))
    dt.Columns.Add("PaymentType", System.Type.GetType("System.Int32"))
    dt.Columns.Add("PayrollFirstDayOfWeek", System.Type.GetType("System.Int32"))

    Return dt.NewRow()

  End Function

  ''' <summary>
  ''' Saves accounting settings by packing the row's values into a JSON document and passing it,
  ''' together with userId, to the stored procedure SaveAccountingSettings. Building the JSON
  ''' happens outside the Try, so a missing mandatory column throws to the caller. A database
  ''' failure is swallowed and reported as False.
  ''' </summary>
  Public Shared Function UpdateAccountingSettings(
                          ByVal dr As DataRow,
                          Optional ByVal userId As Integer? = Nothing) As Boolean

    Dim ret As Boolean = False
    Dim Data As Object
    ' Data is declared As Object and assigned an ExpandoObject, so each property assignment below
    ' is late-bound and adds a key. The serializer emits the keys in assignment order as JSON
    ' property names.
    Data = New System.Dynamic.ExpandoObject()
    ' ToString turns every value into text: a Boolean becomes "True" or "False", an Int32 3
    ' becomes "3", and DBNull becomes "". Nearly every JSON value is therefore a string.
    Data.PurchaseOrdersInvoiceMode = dr("PurchaseOrdersInvoiceMode").ToString()
    Data.CurrencyCode = dr("CurrencyCode").ToString()
    Data.CSFIInvoicing = dr("CSFIInvoicing").ToString()
    Data.DetailedPayment = dr("DetailedPayment").ToString()
    Data.UseInvoiceNumberUniqueKey = dr("UseInvoiceNumberUniqueKey").ToString()
    Data.InvoicesPricingMode = dr("InvoicesPricingMode").ToString()
    Data.SaleOrderRelationShipMode = dr("SaleOrderRelationShipMode").ToString()
    Data.AllowCreateInvoicesWithoutShipping = dr("AllowCreateInvoicesWithoutShipping").ToString()
    Data.WeeklyCostUse = dr("WeeklyCostUse").ToString()
    Data.PrefixInvoice = dr("PrefixInvoice").ToString()
    Data.UnitsinInvoice = dr("UnitsinInvoice").ToString()
    Data.UseOceanBankFooter = dr("UseOceanBankFooter").ToString()
    ' An empty value becomes Nothing, which serializes as JSON null. For example, a DBNull
    ' FacilityLocationNumber is sent as "FacilityLocationNumber":null rather than "".
    Data.FacilityLocationNumber = IIf(String.IsNullOrEmpty(dr("FacilityLocationNumber").ToString), Nothing, dr("FacilityLocationNumber").ToString())
    Data.DistributionFileAccount = IIf(String.IsNullOrEmpty(dr("DistributionFileAccount").ToString), Nothing, dr("DistributionFileAccount").ToString())
    ' These keys are added only when the row's table has the column. A row built without them
    ' still saves, and the JSON then simply lacks those keys.
    If dr.Table.Columns.Contains("GroupAReAgingBy") Then
      Data.GroupAReAgingBy = dr("GroupAReAgingBy").ToString()
    End If
    If dr.Table.Columns.Contains("GroupAReStatementsBy") Then
      Data.GroupAReStatementsBy = dr("GroupAReStatementsBy").ToString()
    End If
    If dr.Table.Columns.Contains("EnableCreditsBiggerThanInvoice") Then
      Data.EnableCreditsBiggerThanInvoice = dr("EnableCreditsBiggerThanInvoice").ToString()
    End If
    If dr.Table.Columns.Contains("EDIPaymentsDifference") Then
      Data.EDIPaymentsDifference = dr("EDIPaymentsDifference").ToString()
    End If
    If dr.Table.Columns.Contains("EnableValidationOrderInvoicing") Then
      Data.EnableValidationOrderInvoicing = dr("EnableValidationOrderInvoicing").ToString()
    End If
    ' Newtonsoft.Json serializes the ExpandoObject as a flat JSON object, for example
    ' {"PurchaseOrdersInvoiceMode":"1","CurrencyCode":"USD",...}.
    Dim vardata As String = Newtonsoft.Json.JsonConvert.SerializeObject(Data)
    Try
      Using connection As New SqlConnection(ConnectionString)
        Using Command As New SqlCommand("[dbo].[SaveAccountingSettings]", connection)
          Command.CommandType = CommandType.StoredProcedure
          ' The connection is opened through the command. Both Using blocks close and dispose it
          ' whether or not the procedure call throws.
          Command.Connection.Open()
          Command.Parameters.AddWithValue("@AccountingSettings", vardata)
          Command.Parameters.AddWithValue("@UserId", userId)
          Command.ExecuteNonQuery()
          ' ret becomes True only after ExecuteNonQuery returns without throwing. The row count it
          ' reports is not checked.
          ret = True
        End Using
      End Using
    Catch
      ' Any exception from opening the connection or running the procedure is discarded. Control
      ' falls through with ret still False.
      Exit Try
    End Try

    Return ret
  End Function

  ''' <summary>
  ''' Returns the accounting row with Id 0, or Nothing when none exists. It follows the same open,
  ''' Fill, close-in-Finally pattern as the other Get...Settings methods.
  ''' </summary>
  Public Shared Function GetAccountingSettings() As DataRow
    Dim SqlCn As New SqlClient.SqlConnection(ConnString)
    Dim sqladapter As New SqlClient.SqlDataAdapter
    Dim strSQL As String = ""
    Dim ds As New DataTable
    Dim dr As DataRow

    strSQL = "SELECT * FROM [Settings.Accounting] WHERE Id = 0"
    SqlCn.Open()
    sqladapter = New SqlClient.SqlDataAdapter(strSQL, SqlCn)
    Try
      sqladapter.Fill(ds)

    Catch ex As Exception
      Throw ex
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      sqladapter.Dispose()
    End Try

    If ds.Rows.Count > 0 Then
      dr = ds.Rows(0)
    Else
      dr = Nothing
    End If
    Return dr
  End Function

  ''' <summary>
  ''' Template row for UpdateAccountingSettings. It includes the optional columns that method checks
  ''' for with Columns.Contains, so a row built here always supplies those keys.
  ''' DistributionFileAccount is typed as Guid, and the update converts it to text with ToString.
  ''' </summary>
  Public Shared Function GetAccountingSettingsDataRow() As DataRow
    Dim dt As New DataTable

    dt.Columns.Add("PurchaseOrdersInvoiceMode", System.Type.GetType("System.String"))
    dt.Columns.Add("CurrencyCode", System.Type.GetType("System.String"))
    dt.Columns.Add("CSFIInvoicing", System.Type.GetType("System.Int32"))
    dt.Columns.Add("DetailedPayment", System.Type.GetType("System.Int32"))
    dt.Columns.Add("UseInvoiceNumberUniqueKey", System.Type.GetType("System.Int32"))
    dt.Columns.Add("InvoicesPricingMode", System.Type.GetType("System.Int32"))
    dt.Columns.Add("SaleOrderRelationShipMode", System.Type.GetType("System.Int32"))
    dt.Columns.Add("AllowCreateInvoicesWithoutShipping", System.Type.GetType("System.Int32"))
    dt.Columns.Add("WeeklyCostUse", System.Type.GetType("System.Int32"))
    dt.Columns.Add("VendorAdjusmentRequeried", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("PrefixInvoice", System.Type.GetType("System.String"))
    dt.Columns.Add("UnitsinInvoice", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("UseOceanBankFooter", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("GroupAReAgingBy", System.Type.GetType("System.Int32"))
    dt.Columns.Add("GroupAReStatementsBy", System.Type.GetType("System.Int32"))
    dt.Columns.Add("EnableCreditsBiggerThanInvoice", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("EDIPaymentsDifference", GetType(Decimal))
    dt.Columns.Add("EnableValidationOrderInvoicing", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("FacilityLocationNumber", System.Type.GetType("System.String"))
    dt.Columns.Add("DistributionFileAccount", System.Type.GetType("System.Guid"))

    Return dt.NewRow()

  End Function

  ''' <summary>
  ''' Reads planning settings spread over three tables in one query. The INNER JOINs on Id mean a
  ''' row comes back only when [Settings.Procurement], [Settings.Production] and [Settings.Planning]
  ''' all have Id 0; if any is missing, the result is Nothing. The selected columns are exactly the
  ''' ten that UpdatePlanningSettings reads.
  ''' </summary>
  Public Shared Function GetPlanningSettings() As DataRow
    Dim SqlCn As New SqlClient.SqlConnection(ConnString)
    Dim sqladapter As New SqlClient.SqlDataAdapter
    Dim SQL As New StringBuilder
    Dim ds As New DataTable
    Dim dr As DataRow

    ' AppendLine puts a line break after each fragment, which SQL Server treats as ordinary
    ' whitespace between clauses.
    SQL.AppendLine("SELECT DaysPlannedDateToDueDate, AllowAutomaticPlannedDates, AllowBomGeneration, DaysFromDueDateToShip, ProductionBaseDate, ")
    SQL.AppendLine("RestrictionBulkCustomer, DefaultMrpIventoryAnalysis, InventoryLevelAssociation, DaysForMaterialPlanningDate, GroupFlowerBom ")
    SQL.AppendLine("FROM [Settings.Procurement]  Procurement ")
    SQL.AppendLine("INNER JOIN [Settings.Production] Production ON Procurement.Id = Production.Id ")
    SQL.AppendLine("INNER JOIN [Settings.Planning] Planning ON Procurement.Id = Planning.Id ")
    SQL.AppendLine("WHERE Procurement.Id = 0")

    SqlCn.Open()
    sqladapter = New SqlClient.SqlDataAdapter(SQL.ToString(), SqlCn)
    Try
      sqladapter.Fill(ds)

    Catch ex As Exception
      Throw ex
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      sqladapter.Dispose()
    End Try

    If ds.Rows.Count > 0 Then
      dr = ds.Rows(0)
    Else
      dr = Nothing
    End If
    Return dr
  End Function

  ''' <summary>
  ''' Writes the planning values back to the three tables with one parameterized batch of three
  ''' UPDATE statements in a single transaction. There is no INSERT fallback, so a missing Id 0 row
  ''' in any table is simply not updated and the method still returns True.
  ''' </summary>
  Public Shared Function UpdatePlanningSettings(dr As DataRow) As Boolean
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    Dim SqlTr As SqlTransaction
    Dim SqlString As New StringBuilder()
    Dim blnResult As Boolean
    Dim RecordsFound As Integer = 0

    Try
      SqlCn.Open()
      SqlTr = SqlCn.BeginTransaction
      SqlCo.Connection = SqlCn
      SqlCo.Transaction = SqlTr
      SqlCo.CommandType = CommandType.Text
      'UPDATE SETTINGS
      SqlString.Append("UPDATE [Settings.Production] SET ")
      SqlString.Append("DaysPlannedDateToDueDate = @DaysPlannedDateToDueDate, ")
      SqlString.Append("AllowAutomaticPlannedDates = @AllowAutomaticPlannedDates, ")
      SqlString.Append("AllowBomGeneration = @AllowBomGeneration, ")
      SqlString.Append("DaysFromDueDateToShip = @DaysFromDueDateToShip, ")
      SqlString.Append("ProductionBaseDate = @ProductionBaseDate, ")
      SqlString.Append("GroupFlowerBom = @GroupFlowerBom ")
      SqlString.Append("WHERE Id = 0; ")
      SqlString.Append("UPDATE [Settings.Procurement] SET ")
      SqlString.Append("RestrictionBulkCustomer = @RestrictionBulkCustomer, ")
      SqlString.Append("DefaultMrpIventoryAnalysis = @DefaultMrpIventoryAnalysis, ")
      SqlString.Append("InventoryLevelAssociation = @InventoryLevelAssociation ")
      SqlString.Append("WHERE Id = 0; ")

      SqlString.Append("UPDATE [Settings.Planning] SET ")
      SqlString.Append("DaysForMaterialPlanningDate = @DaysForMaterialPlanningDate ")
      SqlString.Append("WHERE Id = 0;")

      ' All three UPDATEs share one command text, separated by semicolons, so they run as one
      ' batch with one parameter collection.
      SqlCo.CommandText = SqlString.ToString()

      'Production
      SqlCo.Parameters.AddWithValue("@DaysPlannedDateToDueDate", Convert.ToInt32(dr("DaysPlannedDateToDueDate")))
      ' Convert.ToInt32 maps True to 1. Math.Abs additionally turns a stored -1 into 1, so the
      ' flag is always sent as 0 or 1. A DBNull value makes Convert.ToInt32 throw
      ' InvalidCastException, which leads to rollback and False.
      SqlCo.Parameters.AddWithValue("@AllowAutomaticPlannedDates", Math.Abs(Convert.ToInt32(dr("AllowAutomaticPlannedDates"))))
      SqlCo.Parameters.AddWithValue("@AllowBomGeneration", Math.Abs(Convert.ToInt32(dr("AllowBomGeneration"))))
      SqlCo.Parameters.AddWithValue("@DaysFromDueDateToShip", Convert.ToInt32(dr("DaysFromDueDateToShip")))
      ' ProductionBaseDate is passed as the raw column value; a DBNull.Value parameter is sent to
      ' SQL Server as NULL.
      SqlCo.Parameters.AddWithValue("@ProductionBaseDate", dr("ProductionBaseDate"))
      SqlCo.Parameters.AddWithValue("@GroupFlowerBom", Math.Abs(Convert.ToInt32(dr("GroupFlowerBom"))))

      'Procurement
      SqlCo.Parameters.AddWithValue("@RestrictionBulkCustomer", dr("RestrictionBulkCustomer").ToString())
      ' The procurement values are sent as text, such as "True" or "2", and SQL Server converts
      ' the text to each column's type.
      SqlCo.Parameters.AddWithValue("@DefaultMrpIventoryAnalysis", dr("DefaultMrpIventoryAnalysis").ToString())
      SqlCo.Parameters.AddWithValue("@InventoryLevelAssociation", dr("InventoryLevelAssociation").ToString())

      'Planning
      SqlCo.Parameters.AddWithValue("@DaysForMaterialPlanningDate", dr("DaysForMaterialPlanningDate").ToString())

      ' For a batch, ExecuteNonQuery returns the total number of rows affected by all three
      ' statements together.
      RecordsFound = SqlCo.ExecuteNonQuery

      SqlTr.Commit()
      blnResult = True
    Catch ex As Exception
      SqlTr.Rollback()
      blnResult = False
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlCo.Dispose()
      SqlTr.Dispose()
    End Try
    Return blnResult
  End Function

  ''' <summary>
  ''' Upserts the procurement row with Id 0. A long UPDATE is assembled with every value formatted
  ''' by the inherited FormatSQLString. Only if that UPDATE affects no row is an INSERT built. Both
  ''' statements run in one transaction, with True on commit and False after rollback.
  ''' </summary>
  Public Shared Function UpdateProcurementSettings(dr As DataRow) As Boolean
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    Dim SqlTr As SqlTransaction
    Dim SQL As String = ""
    Dim blnResult As Boolean
    Dim RecordsFound As Integer = 0

    Try
      SqlCn.Open()
      SqlTr = SqlCn.BeginTransaction
      SqlCo.Connection = SqlCn
      SqlCo.Transaction = SqlTr
      SqlCo.CommandType = CommandType.Text

      'UPDATE SETTINGS
      SQL = "UPDATE [Settings.Procurement] SET "
      ' Some values go to FormatSQLString as raw column objects and others as their ToString text.
      ' Both forms end up as literals in the UPDATE text.
      SQL &= " RestrictPOAcceptance = " & DataManagerCommon.FormatSQLString(dr("RestrictPOAcceptance"))
      SQL &= " , PONumberCreationMode = " & DataManagerCommon.FormatSQLString(dr("PONumberCreationMode"))
      SQL &= " , AllowToDefineRelatedFlowerPOLineID = " & DataManagerCommon.FormatSQLString(dr("AllowToDefineRelatedFlowerPOLineID"))
      SQL &= " , AllowToDefineRelatedProductPOLineID = " & DataManagerCommon.FormatSQLString(dr("AllowToDefineRelatedProductPOLineID"))
      SQL &= " , AllowToDefineRelatedHardgoodPOLineID = " & DataManagerCommon.FormatSQLString(dr("AllowToDefineRelatedHardgoodPOLineID"))
      SQL &= " , BlockOutMonday = " & DataManagerCommon.FormatSQLString(dr("BlockOutMonday").ToString)
      SQL &= " , BlockOutTuesday = " & DataManagerCommon.FormatSQLString(dr("BlockOutTuesday").ToString)
      SQL &= " , BlockOutWednesday = " & DataManagerCommon.FormatSQLString(dr("BlockOutWednesday").ToString)
      SQL &= " , BlockOutThursday = " & DataManagerCommon.FormatSQLString(dr("BlockOutThursday").ToString)
      SQL &= " , BlockOutFriday = " & DataManagerCommon.FormatSQLString(dr("BlockOutFriday").ToString)
      SQL &= " , BlockOutSaturday = " & DataManagerCommon.FormatSQLString(dr("BlockOutSaturday").ToString)
      SQL &= " , BlockOutSunday = " & DataManagerCommon.FormatSQLString(dr("BlockOutSunday").ToString)
      SQL &= " , AllowToDefineBlockOutShipDates = " & DataManagerCommon.FormatSQLString(dr("AllowToDefineBlockOutShipDates").ToString)
      ' Nullable columns are checked for DBNull first and then written as the keyword NULL, so a
      ' cleared value in the row clears the stored value.
      If Not dr("RackSpaces") Is DBNull.Value Then
        SQL &= " , RackSpaces = " & DataManagerCommon.FormatSQLString(dr("RackSpaces"))
      Else
        SQL &= " , RackSpaces = NULL"
      End If
      SQL &= " , OrderShipmentPODuedateValidation = " & DataManagerCommon.FormatSQLString(dr("OrderShipmentPODuedateValidation").ToString)
      SQL &= " , OrderShipmentSerialNumberProvider = " & DataManagerCommon.FormatSQLString(dr("OrderShipmentSerialNumberProvider").ToString)
      SQL &= " , OrderShipmentHeaderSecurity = " & DataManagerCommon.FormatSQLString(dr("OrderShipmentHeaderSecurity").ToString)
      SQL &= " , ApproveFarmOrder = " & DataManagerCommon.FormatSQLString(dr("ApproveFarmOrder").ToString)
      SQL &= " , AddProductFromStandingOrder = " & DataManagerCommon.FormatSQLString(dr("AddProductFromStandingOrder").ToString)
      SQL &= " , ApproveFlowerOrder = " & DataManagerCommon.FormatSQLString(dr("ApproveFlowerOrder").ToString)
      If Not dr("POBulkFlowerCostAutomaticSuggestion") Is DBNull.Value Then
        SQL &= " , POBulkFlowerCostAutomaticSuggestion = " & DataManagerCommon.FormatSQLString(dr("POBulkFlowerCostAutomaticSuggestion"))
      Else
        SQL &= " , POBulkFlowerCostAutomaticSuggestion = NULL"
      End If
      SQL &= ", AllowProductSubstitution = " & DataManagerCommon.FormatSQLString(dr("AllowProductSubstitution").ToString)
      SQL &= ", AllowConcatenateAccountAndCustomer = " & DataManagerCommon.FormatSQLString(dr("AllowConcatenateAccountAndCustomer").ToString)
      If Not dr("BlockOutMondayTime") Is DBNull.Value Then
        SQL &= " , BlockOutMondayTime = " & DataManagerCommon.FormatSQLString(dr("BlockOutMondayTime"))
      Else
        SQL &= " , BlockOutMondayTime = NULL"
      End If
      If Not dr("BlockOutTuesdayTime") Is DBNull.Value Then
        SQL &= " , BlockOutTuesdayTime = " & DataManagerCommon.FormatSQLString(dr("BlockOutTuesdayTime"))
      Else
        SQL &= " , BlockOutTuesdayTime = NULL"
      End If
      If Not dr("BlockOutWednesdayTime") Is DBNull.Value Then
        SQL &= " , BlockOutWednesdayTime = " & DataManagerCommon.FormatSQLString(dr("BlockOutWednesdayTime"))
      Else
        SQL &= " , BlockOutWednesdayTime = NULL"
      End If
      If Not dr("BlockOutThursdayTime") Is DBNull.Value Then
        SQL &= " , BlockOutThursdayTime = " & DataManagerCommon.FormatSQLString(dr("BlockOutThursdayTime"))
      Else
        SQL &= " , BlockOutThursdayTime = NULL"
      End If
      If Not dr("BlockOutFridayTime") Is DBNull.Value Then
        SQL &= " , BlockOutFridayTime = " & DataManagerCommon.FormatSQLString(dr("BlockOutFridayTime"))
      Else
        SQL &= " , BlockOutFridayTime = NULL"
      End If
      If Not dr("BlockOutSaturdayTime") Is DBNull.Value Then
        SQL &= " , BlockOutSaturdayTime = " & DataManagerCommon.FormatSQLString(dr("BlockOutSaturdayTime"))
      Else
        SQL &= " , BlockOutSaturdayTime = NULL"
      End If
      If Not dr("BlockOutSundayTime") Is DBNull.Value Then
        SQL &= " , BlockOutSundayTime = " & DataManagerCommon.FormatSQLString(dr("BlockOutSundayTime"))
      Else
        SQL &= " , BlockOutSundayTime = NULL"
      End If

      SQL &= " , PackUnitBulks = " & DataManagerCommon.FormatSQLString(dr("PackUnitBulks").ToString)

      ' Unlike the columns above, a DBNull NumberDecimal leaves the SET clause out entirely, so
      ' the stored NumberDecimal keeps its current value.
      If Not dr("NumberDecimal") Is DBNull.Value Then
        SQL &= " , NumberDecimal = " & DataManagerCommon.FormatSQLString(dr("NumberDecimal").ToString)
      End If
      SQL &= " , SaveShipmentWithoutRoute = " & DataManagerCommon.FormatSQLString(dr("SaveShipmentWithoutRoute").ToString)
      SQL &= " , SODefaultDateType = " & DataManagerCommon.FormatSQLString(dr("SODefaultDateType").ToString)
      SQL &= " , PODefaultDocumentFormatId = " & DataManagerCommon.FormatSQLString(dr("PODefaultDocumentFormatId").ToString)
      SQL &= " , DefaultStorageZoneId = " & DataManagerCommon.FormatSQLString(dr("DefaultStorageZoneId").ToString)
      ' The table column DefaultVendorProductNeed is filled from the row column DefaultVendorId.
      ' The template row from GetProcurementSettingsDataRow has a column named DefaultVendorId.
      SQL &= " , DefaultVendorProductNeed = " & DataManagerCommon.FormatSQLString(dr("DefaultVendorId")).ToString
      SQL &= " , DefaultMrpIventoryAnalysis = " & DataManagerCommon.FormatSQLString(dr("DefaultMrpIventoryAnalysis")).ToString
      SQL &= " , RestrictionBulkCustomer = " & DataManagerCommon.FormatSQLString(dr("RestrictionBulkCustomer").ToString)
      ' The Contains check comes first, so rows built without a TypeSaleFarmLines column are
      ' accepted. The column is written only when the row has it and it is not DBNull; otherwise
      ' the stored value is left unchanged.
      If dr.Table.Columns.Contains("TypeSaleFarmLines") AndAlso Not dr("TypeSaleFarmLines") Is DBNull.Value Then
        SQL &= " , TypeSaleFarmLines = " & DataManagerCommon.FormatSQLString(dr("TypeSaleFarmLines").ToString)
      End If
      SQL &= " ,InventoryLevelAssociation = " & DataManagerCommon.FormatSQLString(dr("InventoryLevelAssociation")).ToString
      SQL &= " ,DefaultPurchaseOrderType = " & DataManagerCommon.FormatSQLString(dr("DefaultPurchaseOrderType")).ToString
      SQL &= " , MandatoryFOBLocation = " & DataManagerCommon.FormatSQLString(dr("MandatoryFOBLocation").ToString)
      SQL &= " , CopyInvoiceFromExistingPO = " & DataManagerCommon.FormatSQLString(dr("CopyInvoiceFromExistingPO").ToString)
      SQL &= " , PORequireCustomer = " & DataManagerCommon.FormatSQLString(dr("PORequireCustomer").ToString)

      ' All SET clauses target the single settings row with Id 0.
      SQL &= " WHERE Id = 0"

      SqlCo.CommandText = SQL
      RecordsFound = SqlCo.ExecuteNonQuery
      ' A count of 0 means the Id 0 row is missing, so the SQL text is replaced with an INSERT
      ' that creates it.
      If RecordsFound = 0 Then
        'INSERT SETTING
        SQL = "INSERT INTO [Settings.Procurement] "
        SQL &= "(Id, PONumberCreationMode, AllowToDefineRelatedFlowerPOLineID, BlockOutMonday, BlockOutTuesday, BlockOutWednesday, BlockOutThursday, BlockOutFriday, BlockOutSaturday, BlockOutSunday, AllowToDefineBlockOutShipDates, RackSpaces, SaveShipmentWithoutRoute, SODefaultDateType, DefaultStorageZoneId, MandatoryFOBLocation, CopyInvoiceFromExistingPO, PORequireCustomer) "
        SQL &= " VALUES "
        SQL &= "(0"
        SQL &= "," & dr("PONumberCreationMode").ToString
        SQL &= "," & dr("AllowToDefineRelatedFlowerPOLineID").ToString
        SQL &= "," & dr("AllowToDefineRelatedProductPOLineID").ToString
        SQL &= "," & dr("AllowToDefineRelatedHardgoodPOLineID").ToString
        SQL &= "," & dr("BlockOutMonday").ToString
        SQL &= "," & dr("BlockOutTuesday").ToString
        SQL &= "," & dr("BlockOutWednesday").ToString
        SQL &= "," & dr("BlockOutThursday").ToString
        SQL &= "," & dr("BlockOutFriday").ToString
        SQL &= "," & dr("BlockOutSaturday").ToString
        SQL &= "," & dr("BlockOutSunday").ToString
        SQL &= "," & dr("AllowToDefineBlockOutShipDates").ToString
        If Not dr("RackSpaces") Is DBNull.Value Then
          SQL &= "," & DataManagerCommon.FormatSQLString(dr("AllowToDefineBlockOutShipDates"))
        Else
          SQL &= ", NULL"
        End If
        SQL &= "," & dr("SaveShipmentWithoutRoute").ToString
        SQL &= "," & dr("SODefaultDateType").ToString
        SQL &= "," & dr("DefaultStorageZoneId").ToString
        SQL &= "," & dr("DefaultPurchaseOrderType").ToString
        SQL &= "," & dr("MandatoryFOBLocation").ToString
        SQL &= "," & dr("CopyInvoiceFromExistingPO").ToString
        SQL &= "," & dr("PORequireCustomer").ToString
        SQL &= ")"
      End If

      ' This runs the INSERT when the row was missing; otherwise SQL still holds the UPDATE text
      ' and it executes a second time within the same transaction.
      SqlCo.CommandText = SQL
      RecordsFound = SqlCo.ExecuteNonQuery

      SqlTr.Commit()
      blnResult = True
    Catch ex As Exception
      SqlTr.Rollback()
      blnResult = False
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlCo.Dispose()
      SqlTr.Dispose()
    End Try
    Return blnResult
  End Function

  ''' <summary>
  ''' Returns the procurement row with Id 0 via SELECT *, or Nothing when none exists. The row
  ''' carries every column of the table, including those UpdateProcurementSettings reads.
  ''' </summary>
  Public Shared Function GetProcurementSettings() As DataRow
    Dim SqlCn As New SqlClient.SqlConnection(ConnString)
    Dim sqladapter As New SqlClient.SqlDataAdapter
    Dim strSQL As String = ""
    Dim ds As New DataTable
    Dim dr As DataRow

    strSQL = "SELECT * FROM [Settings.Procurement] WHERE Id = 0"
    SqlCn.Open()
    sqladapter = New SqlClient.SqlDataAdapter(strSQL, SqlCn)
    Try
      sqladapter.Fill(ds)

    Catch ex As Exception
      Throw ex
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      sqladapter.Dispose()
    End Try

    If ds.Rows.Count > 0 Then
      dr = ds.Rows(0)
    Else
      dr = Nothing
    End If
    Return dr
  End Function

  ''' <summary>
  ''' Template row for UpdatePlanningSettings, with the same ten column names that
  ''' GetPlanningSettings selects.
  ''' </summary>
  Public Shared Function GetPlanningSettingsDataRow() As DataRow
    Dim dt As New DataTable

    dt.Columns.Add("AllowAutomaticPlannedDates", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("ProductionBaseDate", System.Type.GetType("System.String"))
    dt.Columns.Add("DaysPlannedDateToDueDate", System.Type.GetType("System.Int32"))
    dt.Columns.Add("DaysFromDueDateToShip", System.Type.GetType("System.Int32"))
    dt.Columns.Add("RestrictionBulkCustomer", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("DefaultMrpIventoryAnalysis", System.Type.GetType("System.Int32"))
    dt.Columns.Add("InventoryLevelAssociation", System.Type.GetType("System.Int32"))
    dt.Columns.Add("AllowBomGeneration", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("DaysForMaterialPlanningDate", System.Type.GetType("System.Int32"))
    dt.Columns.Add("GroupFlowerBom", System.Type.GetType("System.Boolean"))

    Return dt.NewRow()

  End Function

  ''' <summary>
  ''' Template row for UpdateProcurementSettings. The caller fills it, and any column left unset
  ''' stays DBNull, which the update either writes as NULL or passes to FormatSQLString, depending
  ''' on the column.
  ''' </summary>
  Public Shared Function GetProcurementSettingsDataRow() As DataRow
    Dim dt As New DataTable

    dt.Columns.Add("PONumberCreationMode", System.Type.GetType("System.Int32"))
    dt.Columns.Add("AllowToDefineRelatedFlowerPOLineID", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowToDefineRelatedProductPOLineID", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowToDefineRelatedHardgoodPOLineID", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("BlockOutMonday", System.Type.GetType("System.Int32"))
    dt.Columns.Add("BlockOutTuesday", System.Type.GetType("System.Int32"))
    dt.Columns.Add("BlockOutWednesday", System.Type.GetType("System.Int32"))
    dt.Columns.Add("BlockOutThursday", System.Type.GetType("System.Int32"))
    dt.Columns.Add("BlockOutFriday", System.Type.GetType("System.Int32"))
    dt.Columns.Add("BlockOutSaturday", System.Type.GetType("System.Int32"))
    dt.Columns.Add("BlockOutSunday", System.Type.GetType("System.Int32"))
    dt.Columns.Add("AllowToDefineBlockOutShipDates", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("OrderShipmentPODuedateValidation", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("OrderShipmentSerialNumberProvider", System.Type.GetType("System.String"))
    dt.Columns.Add("OrderShipmentHeaderSecurity", System.Type.GetType("System.Int32"))
    ' RackSpaces is built as an explicit DataColumn with AllowDBNull set, rather than through
    ' Columns.Add. UpdateProcurementSettings turns a DBNull RackSpaces into NULL.
    Dim dataColum As New DataColumn
    dataColum.ColumnName = "RackSpaces"
    dataColum.DataType = System.Type.GetType("System.Int32")
    dataColum.AllowDBNull = True
    dt.Columns.Add(dataColum)

    dt.Columns.Add("ApproveFarmOrder", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AddProductFromStandingOrder", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("ApproveFlowerOrder", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("POBulkFlowerCostAutomaticSuggestion", System.Type.GetType("System.Int32"))
    dt.Columns.Add("AllowProductSubstitution", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowConcatenateAccountAndCustomer", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("BlockOutMondayTime", System.Type.GetType("System.Int32"))
    dt.Columns.Add("BlockOutTuesdayTime", System.Type.GetType("System.Int32"))
    dt.Columns.Add("BlockOutWednesdayTime", System.Type.GetType("System.Int32"))
    dt.Columns.Add("BlockOutThursdayTime", System.Type.GetType("System.Int32"))
    dt.Columns.Add("BlockOutFridayTime", System.Type.GetType("System.Int32"))
    dt.Columns.Add("BlockOutSaturdayTime", System.Type.GetType("System.Int32"))
    dt.Columns.Add("BlockOutSundayTime", System.Type.GetType("System.Int32"))

    dt.Columns.Add("PackUnitBulks", System.Type.GetType("System.String"))

    dt.Columns.Add("NumberDecimal", System.Type.GetType("System.String"))

    dt.Columns.Add("SaveShipmentWithoutRoute", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("SODefaultDateType", System.Type.GetType("System.Int32"))
    dt.Columns.Add("PODefaultDocumentFormatId", System.Type.GetType("System.Int32"))
    dt.Columns.Add("DefaultStorageZoneId", System.Type.GetType("System.Int32"))
    dt.Columns.Add("DefaultVendorId", System.Type.GetType("System.Int32"))
    dt.Columns.Add("DefaultMrpIventoryAnalysis", System.Type.GetType("System.Int32"))
    dt.Columns.Add("RestrictionBulkCustomer", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("TypeSaleFarmLines", System.Type.GetType("System.Int32"))
    dt.Columns.Add("InventoryLevelAssociation", System.Type.GetType("System.Int32"))
    dt.Columns.Add("RestrictPOAcceptance", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("DefaultPurchaseOrderType", System.Type.GetType("System.Int32"))
    dt.Columns.Add("MandatoryFOBLocation", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("CopyInvoiceFromExistingPO", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("PORequireCustomer", System.Type.GetType("System.Boolean"))

    Return dt.NewRow()

  End Function

  ''' <summary>
  ''' Saves product settings as JSON through the stored procedure SaveProductSettings. Flag columns
  ''' are normalized to "0"/"1" text, and DSDReuseUPC goes in as a JSON boolean. Conversion errors
  ''' happen before the Try and reach the caller. Database errors are swallowed and return False.
  ''' </summary>
  Public Shared Function UpdateProductSettings(
                                    ByVal dr As DataRow) As Boolean

    Dim _result As Boolean = False
    Dim vardata As Object = New System.Dynamic.ExpandoObject()
    vardata.CBMaxFlowerTypes = dr("CBMaxFlowerTypes").ToString()
    ' In VB, CInt(True) is -1, so Math.Abs(CInt(True)) = 1 and the key is sent as "1"; False gives
    ' "0". A DBNull value makes CInt throw InvalidCastException here, outside the Try.
    vardata.AllowToDefineRepeatedIntegrationCode = Math.Abs(CInt(dr("AllowToDefineRepeatedIntegrationCode"))).ToString()
    vardata.AllowSelectUndefinedFlowerGrade = Math.Abs(CInt(dr("AllowSelectUndefinedFlowerGrade"))).ToString()
    vardata.DefaultManufactureRequired = Math.Abs(CInt(dr("DefaultManufactureRequired"))).ToString()
    vardata.CatalogProductPermissions = dr("CatalogProductPermissions").ToString()
    vardata.CategoryRequired = Math.Abs(CInt(dr("CategoryRequired"))).ToString()
    ' SearchBy is converted with CInt but not Math.Abs, so a value of 2 is sent as "2".
    vardata.SearchBy = CInt(dr("SearchBy")).ToString()
    ' Convert.ToBoolean keeps this value a Boolean, so it serializes as JSON true or false instead
    ' of a quoted string.
    vardata.DSDReuseUPC = Convert.ToBoolean(dr("DSDReuseUPC"))

    Dim jsonString As String = Newtonsoft.Json.JsonConvert.SerializeObject(vardata)

    Try
      Using connection As New SqlConnection(ConnectionString)
        Using Command As New SqlCommand("[dbo].[SaveProductSettings]", connection)
          Command.CommandType = CommandType.StoredProcedure
          Command.Connection.Open()
          Command.Parameters.AddWithValue("@ProductSettings", jsonString)
          Command.ExecuteNonQuery()
          _result = True
        End Using
      End Using
    Catch
      ' Exit Try discards the exception and leaves _result at False, so callers only see the
      ' Boolean outcome.
      Exit Try
    End Try
    Return _result

  End Function

  ''' <summary>
  ''' Upserts the intercom row with Id 0 in a transaction. Unlike the human-resources and
  ''' procurement methods, the INSERT executes inside the If block, so a successful UPDATE runs only
  ''' once. Values are written as ToString literals.
  ''' </summary>
  Public Shared Function UpdateIntercomSettings(dr As DataRow) As Boolean
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    Dim SqlTr As SqlTransaction
    Dim SQL As String = ""
    Dim blnResult As Boolean
    Dim RecordsFound As Integer = 0

    Try
      SqlCn.Open()
      SqlTr = SqlCn.BeginTransaction
      SqlCo.Connection = SqlCn
      SqlCo.Transaction = SqlTr
      SqlCo.CommandType = CommandType.Text
      'UPDATE SETTINGS
      SQL = "UPDATE [Settings.Intercom] SET "
      SQL &= " TransferPurchaseOrderCost = " & dr("TransferPurchaseOrderCost").ToString
      SQL &= " , TransferPurchaseOrderWithAWB = " & dr("TransferPurchaseOrderWithAWB").ToString
      SQL &= " , CustomerTransferMode= " & dr("CustomerTransferMode").ToString
      SQL &= " , VendorTransferMode = " & dr("VendorTransferMode").ToString
      SQL &= " , DuedateTransferMode = " & dr("DuedateTransferMode").ToString
      SQL &= " , TransferSaleOrderPrice = " & dr("TransferSaleOrderPrice").ToString
      SQL &= " WHERE Id = 0"

      SqlCo.CommandText = SQL
      RecordsFound = SqlCo.ExecuteNonQuery

      ' No row matched Id 0, so one is created with Id 0 and the same six values.
      If RecordsFound = 0 Then
        'INSERT SETTING
        SQL = "INSERT INTO [Settings.Intercom] "
        SQL &= "(Id, TransferPurchaseOrderCost,TransferPurchaseOrderWithAWB,CustomerTransferMode,VendorTransferMode, DuedateTransferMode, TransferSaleOrderPrice) "
        SQL &= " VALUES "
        SQL &= "(0"
        SQL &= "," & dr("TransferPurchaseOrderCost").ToString
        SQL &= "," & dr("TransferPurchaseOrderWithAWB").ToString
        SQL &= "," & dr("CustomerTransferMode").ToString
        SQL &= "," & dr("VendorTransferMode").ToString
        SQL &= "," & dr("DuedateTransferMode").ToString
        SQL &= "," & dr("TransferSaleOrderPrice").ToString
        SQL &= ")"
        SqlCo.CommandText = SQL
        RecordsFound = SqlCo.ExecuteNonQuery
      End If

      SqlTr.Commit()
      blnResult = True
    Catch ex As Exception
      SqlTr.Rollback()
      blnResult = False
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlCo.Dispose()
      SqlTr.Dispose()
    End Try
    Return blnResult
  End Function

  ''' <summary>
  ''' Upserts the two hardgoods uniqueness settings on the Id 0 row in a transaction. The INSERT
  ''' runs only when the UPDATE affects nothing. Returns True on commit and False after rollback.
  ''' </summary>
  Public Shared Function UpdateHardgoodsSettings(dr As DataRow) As Boolean
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    Dim SqlTr As SqlTransaction
    Dim SQL As String = ""
    Dim blnResult As Boolean
    Dim RecordsFound As Integer = 0

    Try
      SqlCn.Open()
      SqlTr = SqlCn.BeginTransaction
      SqlCo.Connection = SqlCn
      SqlCo.Transaction = SqlTr
      SqlCo.CommandType = CommandType.Text

      'UPDATE SETTINGS
      SQL = "UPDATE [Settings.Hardgoods] SET "
      ' The comma separating the two SET clauses is appended at the end of this fragment, so the
      ' next clause carries none.
      SQL &= " UniqueIntegrationCode = " & dr("UniqueIntegrationCode").ToString & ","
      SQL &= " UniqueVendorCode = " & dr("UniqueVendorCode").ToString
      SQL &= " WHERE Id = 0"

      SqlCo.CommandText = SQL
      RecordsFound = SqlCo.ExecuteNonQuery
      If RecordsFound = 0 Then
        'INSERT SETTING
        SQL = "INSERT INTO [Settings.Hardgoods] "
        SQL &= "(Id, UniqueIntegrationCode, UniqueVendorCode) "
        SQL &= " VALUES "
        SQL &= "(0"
        SQL &= "," & dr("UniqueIntegrationCode").ToString
        SQL &= "," & dr("UniqueVendorCode").ToString
        SQL &= ")"
        SqlCo.CommandText = SQL
        RecordsFound = SqlCo.ExecuteNonQuery
      End If

      SqlTr.Commit()
      blnResult = True
    Catch ex As Exception
      SqlTr.Rollback()
      blnResult = False
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlCo.Dispose()
      SqlTr.Dispose()
    End Try
    Return blnResult
  End Function

  ''' <summary>
  ''' Returns every row of tblRecipeTemplates ordered by OptionId. The table comes back empty rather
  ''' than Nothing when there are no templates.
  ''' </summary>
  Public Shared Function GetRecipes() As DataTable
    Dim SqlCn As New SqlClient.SqlConnection(ConnString)
    Dim SqlString As New SqlClient.SqlDataAdapter
    Dim RecipesData As New DataTable
    ' SQL has no As clause, so it is an Object variable holding the query string.
    Dim SQL

    SQL = " SELECT * FROM tblRecipeTemplates ORDER BY OptionId "


    SqlCn.Open()
    SqlString = New SqlClient.SqlDataAdapter(SQL, SqlCn)
    Try
      SqlString.Fill(RecipesData)
    Catch ex As Exception
      Throw ex
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlString.Dispose()
    End Try
    Return RecipesData
  End Function

  Public Shared Function GetRecipesFlowers(ByVal RecipeTemplateId As String) As DataTable
    Dim SqlCn As New SqlClient.SqlConnection(ConnString)
    Dim SqlString As New SqlClient.SqlDataAdapter
    Dim RecipesFlowersData As New DataTable
    Dim SQL

    ' CAST(Bunches AS INT) truncates any fraction, so a stored 2.75 comes back as 2 in the Bunches
    ' column.
    SQL = " SELECT RecipeTemplaFlowerId, RecipeTemplateId, FlowerCode, FlowerGradeId, FlowerColorId, FlowerVarietyId, CAST(Bunches AS INT) AS Bunches FROM tblRecipeTemplateFlowers WHERE " & _
          "RecipeTemplateId = @RecipeTemplateId"


    SqlCn.Open()
    SqlString = New SqlClient.SqlDataAdapter(SQL, SqlCn)
    SqlString.SelectCommand.Parameters.AddWithValue("@RecipeTemplateId", If(RecipeTemplateId, String.Empty))
    Try
      SqlString.Fill(RecipesFlowersData)
    Catch ex As Exception
      Throw ex
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlString.Dispose()
    End Try
    Return RecipesFlowersData
  End Function

  ''' <summary>
  ''' Returns the product settings row with Id 0, or Nothing when none exists. It uses the same
  ''' open, Fill, Finally-close pattern as the other readers.
  ''' </summary>
  Public Shared Function GetProductSettings() As DataRow
    Dim SqlCn As New SqlClient.SqlConnection(ConnString)
    Dim sqladapter As New SqlClient.SqlDataAdapter
    Dim strSQL As String = ""
    Dim ds As New DataTable
    Dim dr As DataRow

    strSQL = "SELECT * FROM [Settings.Products] WHERE Id = 0"
    SqlCn.Open()
    sqladapter = New SqlClient.SqlDataAdapter(strSQL, SqlCn)
    Try
      sqladapter.Fill(ds)

    Catch ex As Exception
      Throw ex
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      sqladapter.Dispose()
    End Try

    If ds.Rows.Count > 0 Then
      dr = ds.Rows(0)
    Else
      dr = Nothing
    End If
    Return dr
  End Function

  ''' <summary>
  ''' Returns the intercom settings row with Id 0, or Nothing, for use with UpdateIntercomSettings.
  ''' </summary>
  Public Shared Function GetIntercomSettings() As DataRow
    Dim SqlCn As New SqlClient.SqlConnection(ConnString)
    Dim sqladapter As New SqlClient.SqlDataAdapter
    Dim strSQL As String = ""
    Dim ds As New DataTable
    Dim dr As DataRow

    strSQL = "SELECT * FROM [Settings.Intercom] WHERE Id = 0"
    SqlCn.Open()
    sqladapter = New SqlClient.SqlDataAdapter(strSQL, SqlCn)
    Try
      sqladapter.Fill(ds)

    Catch ex As Exception
      Throw ex
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      sqladapter.Dispose()
    End Try

    If ds.Rows.Count > 0 Then
      dr = ds.Rows(0)
    Else
      dr = Nothing
    End If
    Return dr
  End Function

  ''' <summary>
  ''' Returns the hardgoods settings row with Id 0, or Nothing, for use with
  ''' UpdateHardgoodsSettings.
  ''' </summary>
  Public Shared Function GetHargoodsSettings() As DataRow
    Dim SqlCn As New SqlClient.SqlConnection(ConnString)
    Dim sqladapter As New SqlClient.SqlDataAdapter
    Dim strSQL As String = ""
    Dim ds As New DataTable
    Dim dr As DataRow

    strSQL = "SELECT * FROM [Settings.Hardgoods] WHERE Id = 0"
    SqlCn.Open()
    sqladapter = New SqlClient.SqlDataAdapter(strSQL, SqlCn)
    Try
      sqladapter.Fill(ds)

    Catch ex As Exception
      Throw ex
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      sqladapter.Dispose()
    End Try

    If ds.Rows.Count > 0 Then
      dr = ds.Rows(0)
    Else
      dr = Nothing
    End If
    Return dr
  End Function

  ''' <summary>
  ''' Template row for UpdateProductSettings. Boolean columns here pass through CInt and Math.Abs in
  ''' the update, becoming "1" or "0".
  ''' </summary>
  Public Shared Function GetProductSettingsDataRow() As DataRow
    Dim dt As New DataTable

    dt.Columns.Add("CBMaxFlowerTypes", System.Type.GetType("System.Int32"))
    dt.Columns.Add("AllowToDefineRepeatedIntegrationCode", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowSelectUndefinedFlowerGrade", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("DefaultManufactureRequired", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("CatalogProductPermissions", System.Type.GetType("System.Int32"))
    dt.Columns.Add("CategoryRequired", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("SearchBy", System.Type.GetType("System.Int32"))
    dt.Columns.Add("DSDReuseUPC", System.Type.GetType("System.Boolean"))

    Return dt.NewRow()

  End Function

  ''' <summary>
  ''' Template row for UpdateIntercomSettings. The update writes each value unquoted as ToString
  ''' text, so these columns are expected to hold text that SQL reads as a value.
  ''' </summary>
  Public Shared Function GetIntercomSettingsDataRow() As DataRow
    Dim dt As New DataTable

    dt.Columns.Add("TransferPurchaseOrderCost", System.Type.GetType("System.String"))
    dt.Columns.Add("TransferPurchaseOrderWithAWB", System.Type.GetType("System.String"))
    dt.Columns.Add("CustomerTransferMode", System.Type.GetType("System.Int32"))
    dt.Columns.Add("VendorTransferMode", System.Type.GetType("System.Int32"))
    dt.Columns.Add("DuedateTransferMode", System.Type.GetType("System.Int32"))
    dt.Columns.Add("TransferSaleOrderPrice", System.Type.GetType("System.String"))

    Return dt.NewRow()

  End Function

  ''' <summary>
  ''' Despite the intercom prefix, the two columns here are the ones UpdateHardgoodsSettings reads.
  ''' </summary>
  Public Shared Function GetIntercomHardgoodsDataRow() As DataRow
    Dim dt As New DataTable

    dt.Columns.Add("UniqueIntegrationCode", System.Type.GetType("System.String"))
    dt.Columns.Add("UniqueVendorCode", System.Type.GetType("System.String"))

    Return dt.NewRow()

  End Function

  ''' <summary>
  ''' Template row for UpdateSalesSettings. Flags are Boolean, and counts and date offsets are Int32
  ''' or String as the update expects.
  ''' </summary>
  Public Shared Function GetSalesSettingsDataRow() As DataRow
    Dim dt As New DataTable

    dt.Columns.Add("GenerateFarmLineOnSaleLineApproval", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("UseEDIVendorAccount", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("NewOrderVisibleColumns", System.Type.GetType("System.String"))
    dt.Columns.Add("AllowToChangePackUnit", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("DefaultAddProduct", System.Type.GetType("System.String"))
    dt.Columns.Add("AllowNullPONumber", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowNullVendorCodeLine", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("ReferenceGrossMargin", System.Type.GetType("System.Int32"))
    dt.Columns.Add("AllowProductSubstitution", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowChangeComboPackUnit", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowAddproductFromProductSold", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowAddProductFromGuesstimates", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("CreateOrderRelease", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("ListAllCarriers", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("OrderCustomerCodeDefaultValue", System.Type.GetType("System.Int32"))
    dt.Columns.Add("MaxDaysBeforeDueDateForVoidingOrders", System.Type.GetType("System.Int32"))
    dt.Columns.Add("NumberOfBoxesInCopyOfOrders", System.Type.GetType("System.Int32"))
    dt.Columns.Add("DueDateDefault", System.Type.GetType("System.String"))
    dt.Columns.Add("DueDateMinDefault", System.Type.GetType("System.String"))
    dt.Columns.Add("DueDateMaxDefault", System.Type.GetType("System.String"))
    dt.Columns.Add("StandingOrderRenovationMonth", System.Type.GetType("System.Int32"))
    dt.Columns.Add("StandingOrderRenovationDay", System.Type.GetType("System.Int32"))
    dt.Columns.Add("StandingOrderAutomaticRenewal", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("StandingOrderOcurrency", System.Type.GetType("System.Int32"))
    dt.Columns.Add("NumberOfWeeksDSD", System.Type.GetType("System.Int32"))
    dt.Columns.Add("DefaultDateFrom", System.Type.GetType("System.Int32"))
    dt.Columns.Add("DefaultDateTo", System.Type.GetType("System.Int32"))
    dt.Columns.Add("CopyPONumber", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("CopyPullDate", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("SendEmailBy", System.Type.GetType("System.String"))
    dt.Columns.Add("ConcatenateCustomerAndAccount", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("PreloadCustomer", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowOrderChangesAfterInvoicing", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowTransferLinesPrices", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("ConcatenateCustomerAndAccountOrderEntry", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowEditFOBPricesSingleStoreThirdParty", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowValitationsForMultiStoreOrders", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("EnableExpiredPrebookAlert", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("EnableDateChangeMinMaxDaysValidation", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("EnablePaymentsAlerts", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("SingleOrderResendTimer", System.Type.GetType("System.Int32"))

    Return dt.NewRow()
  End Function

  ''' <summary>
  ''' Upserts the sales row with Id 0 in a transaction. The UPDATE sets every listed field, mapping
  ''' DBNull or empty values to NULL or 0 case by case. If nothing matched, an INSERT with only five
  ''' columns replaces the text. Returns True on commit and False after rollback.
  ''' </summary>
  Public Shared Function UpdateSalesSettings(dr As DataRow) As Boolean
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    Dim SqlTr As SqlTransaction
    Dim SQL As New Text.StringBuilder()
    Dim blnResult As Boolean
    Dim RecordsFound As Integer = 0
    Try
      SqlCn.Open()
      SqlTr = SqlCn.BeginTransaction
      SqlCo.Connection = SqlCn
      SqlCo.Transaction = SqlTr
      SqlCo.CommandType = CommandType.Text

      SQL.Append("UPDATE [Settings.Sales] Set ")
      ' Math.Abs(CInt(True)) turns VB's -1 into 1, so Boolean flags are stored as 1 or 0.
      SQL.Append(" GenerateFarmLineOnSaleLineApproval = " & Math.Abs(CInt(dr("GenerateFarmLineOnSaleLineApproval"))).ToString())
      ' A DBNull NewOrderVisibleColumns drops this SET clause, so the stored value is kept rather
      ' than cleared.
      If Not dr("NewOrderVisibleColumns") Is DBNull.Value Then
        SQL.Append(", NewOrderVisibleColumns = " & FormatSQLString(dr("NewOrderVisibleColumns")))
      End If
      SQL.Append(", UseEDIVendorAccount = " & Math.Abs(CInt(dr("UseEDIVendorAccount"))).ToString())
      SQL.Append(", AllowToChangePackUnit = " & Math.Abs(CInt(dr("AllowToChangePackUnit"))).ToString())

      SQL.Append(", AllowNullPONumber = " & Math.Abs(CInt(dr("AllowNullPONumber"))).ToString())
      SQL.Append(", DefaultAddProduct = " & FormatSQLString(dr("DefaultAddProduct")))
      SQL.Append(", AllowNullVendorCodeLine = " & FormatSQLString(dr("AllowNullVendorCodeLine")))
      SQL.Append(", ReferenceGrossMargin = " & FormatSQLString(dr("ReferenceGrossMargin")))
      SQL.Append(", AllowProductSubstitution = " & Math.Abs(CInt(dr("AllowProductSubstitution"))).ToString())
      SQL.Append(", AllowChangeComboPackUnit = " & Math.Abs(CInt(dr("AllowChangeComboPackUnit"))).ToString())
      SQL.Append(", AllowAddproductFromProductSold = " & Math.Abs(CInt(dr("AllowAddproductFromProductSold"))).ToString())
      SQL.Append(", AllowAddProductFromGuesstimates = " & Math.Abs(CInt(dr("AllowAddProductFromGuesstimates"))).ToString())
      SQL.Append(", CreateOrderRelease = " & Math.Abs(CInt(dr("CreateOrderRelease"))).ToString())
      SQL.Append(", ListAllCarriers = " & Math.Abs(CInt(dr("ListAllCarriers"))).ToString())

      SQL.Append(", OrderCustomerCodeDefaultValue = " & dr("OrderCustomerCodeDefaultValue").ToString())
      SQL.Append(", MaxDaysBeforeDueDateForVoidingOrders = " & Math.Abs(CInt(dr("MaxDaysBeforeDueDateForVoidingOrders"))).ToString())
      SQL.Append(", NumberOfBoxesInCopyOfOrders = " & Math.Abs(CInt(dr("NumberOfBoxesInCopyOfOrders"))).ToString())
      ' The If operator evaluates only the branch it picks. A DBNull date default has empty
      ' ToString text, so it becomes NULL; any other text is inserted as written.
      SQL.Append(", DueDateDefault = " & If(dr("DueDateDefault").ToString() = "", "NULL", dr("DueDateDefault").ToString()))
      SQL.Append(", DueDateMaxDefault = " & If(dr("DueDateMaxDefault").ToString() = "", "NULL", dr("DueDateMaxDefault").ToString()))
      SQL.Append(", DueDateMinDefault = " & If(dr("DueDateMinDefault").ToString() = "", "NULL", dr("DueDateMinDefault").ToString()))

      ' An empty value gives NULL; otherwise the absolute integer is written, so -3 becomes 3 and
      ' a Boolean True becomes 1.
      SQL.Append(", StandingOrderRenovationMonth = " & If(String.IsNullOrEmpty(dr("StandingOrderRenovationMonth").ToString), "NULL", Math.Abs(CInt(dr("StandingOrderRenovationMonth"))).ToString()))
      SQL.Append(", StandingOrderRenovationDay = " & If(String.IsNullOrEmpty(dr("StandingOrderRenovationDay").ToString), "NULL", Math.Abs(CInt(dr("StandingOrderRenovationDay"))).ToString()))
      SQL.Append(", StandingOrderAutomaticRenewal = " & If(String.IsNullOrEmpty(dr("StandingOrderAutomaticRenewal").ToString), "NULL", Math.Abs(CInt(dr("StandingOrderAutomaticRenewal"))).ToString()))
      SQL.Append(", StandingOrderOcurrency = " & If(String.IsNullOrEmpty(dr("StandingOrderOcurrency").ToString), "NULL", Math.Abs(CInt(dr("StandingOrderOcurrency"))).ToString()))
      SQL.Append(", NumberOfWeeksDSD = " & If(String.IsNullOrEmpty(dr("NumberOfWeeksDSD").ToString), "NULL", Math.Abs(CInt(dr("NumberOfWeeksDSD"))).ToString()))
      ' These two columns fall back to 0 instead of NULL when the row value is empty.
      SQL.Append(", DefaultDateFrom = " & If(String.IsNullOrEmpty(dr("DefaultDateFrom").ToString), "0", Math.Abs(CInt(dr("DefaultDateFrom"))).ToString()))
      SQL.Append(", DefaultDateTo = " & If(String.IsNullOrEmpty(dr("DefaultDateTo").ToString), "0", Math.Abs(CInt(dr("DefaultDateTo"))).ToString()))
      ' Unlike the Math.Abs fields, these write CInt's own result, so a True flag is written as -1
      ' and False as 0.
      SQL.Append(", CopyPONumber = " & If(String.IsNullOrEmpty(dr("CopyPONumber").ToString), "0", CInt(dr("CopyPONumber")).ToString()))
      SQL.Append(", CopyPullDate = " & If(String.IsNullOrEmpty(dr("CopyPullDate").ToString), "0", CInt(dr("CopyPullDate")).ToString()))
      SQL.Append(", SendEmailBy = " & FormatSQLString(dr("SendEmailBy")))
      SQL.Append(", ConcatenateCustomerAndAccount = " & If(String.IsNullOrEmpty(dr("ConcatenateCustomerAndAccount").ToString), "0", CInt(dr("ConcatenateCustomerAndAccount")).ToString()))
      ' There is no empty check here, so a DBNull value makes CInt throw InvalidCastException, and
      ' the method rolls back and returns False.
      SQL.Append(", PreloadCustomer = " & CInt(dr("PreloadCustomer")).ToString)
      SQL.Append(", AllowOrderChangesAfterInvoicing = " & CInt(dr("AllowOrderChangesAfterInvoicing")).ToString)
      SQL.Append(", AllowTransferLinesPrices = " & CInt(dr("AllowTransferLinesPrices")).ToString)
      SQL.Append(", ConcatenateCustomerAndAccountOrderEntry = " & If(String.IsNullOrEmpty(dr("ConcatenateCustomerAndAccountOrderEntry").ToString), "0", CInt(dr("ConcatenateCustomerAndAccountOrderEntry")).ToString()))

      SQL.Append(", AllowEditFOBPricesSingleStoreThirdParty = " & Math.Abs(CInt(dr("AllowEditFOBPricesSingleStoreThirdParty"))).ToString())
      SQL.Append(", AllowValitationsForMultiStoreOrders = " & Math.Abs(CInt(dr("AllowValitationsForMultiStoreOrders"))).ToString())
      SQL.Append(", EnableExpiredPrebookAlert = " & Math.Abs(CInt(dr("EnableExpiredPrebookAlert"))).ToString())
      SQL.Append(", EnableDateChangeMinMaxDaysValidation = " & Math.Abs(CInt(dr("EnableDateChangeMinMaxDaysValidation"))).ToString())
      SQL.Append(", EnablePaymentsAlerts = " & Math.Abs(CInt(dr("EnablePaymentsAlerts"))).ToString())

      SQL.Append(", SingleOrderResendTimer = " & Math.Abs(CInt(dr("SingleOrderResendTimer"))).ToString())

      SQL.Append(" WHERE Id = 0")
      SqlCo.CommandText = SQL.ToString()
      RecordsFound = SqlCo.ExecuteNonQuery
      ' The fallback INSERT lists only Id and four columns. Every other column of the new row gets
      ' whatever the table supplies for unlisted columns.
      If RecordsFound = 0 Then
        ' The same StringBuilder is cleared and reused, so the UPDATE text is gone once the INSERT
        ' is built.
        SQL.Clear()
        'INSERT SETTING
        SQL.Append("INSERT INTO [Settings.Sales] ")
        SQL.Append("(Id, GenerateFarmLineOnSaleLineApproval, AllowToChangePackUnit, DefaultAddProduct, AllowNullVendorCodeLine) ")
        SQL.Append(" VALUES ")
        SQL.Append("(0")
        SQL.Append(", " & Math.Abs(CInt(dr("GenerateFarmLineOnSaleLineApproval"))).ToString())
        SQL.Append(", " & Math.Abs(CInt(dr("AllowToChangePackUnit"))).ToString())
        SQL.Append(", " & FormatSQLString(dr("DefaultAddProduct")))
        SQL.Append(", " & FormatSQLString(dr("AllowNullVendorCodeLine")))
        SQL.Append(")")
      End If
      ' This runs the INSERT when the row was missing; otherwise it runs the unchanged UPDATE text
      ' a second time in the same transaction.
      SqlCo.CommandText = SQL.ToString()
      RecordsFound = SqlCo.ExecuteNonQuery
      SqlTr.Commit()
      blnResult = True
    Catch ex As Exception
      SqlTr.Rollback()
      blnResult = False
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlCo.Dispose()
      SqlTr.Dispose()
    End Try
    Return blnResult
  End Function

  ''' <summary>
  ''' Returns the sales row with Id 0, or Nothing when none exists.
  ''' </summary>
  Public Shared Function GetSalesSettings() As DataRow
    Dim SqlCn As New SqlClient.SqlConnection(ConnString)
    Dim sqladapter As New SqlClient.SqlDataAdapter
    Dim strSQL As String = ""
    Dim ds As New DataTable
    Dim dr As DataRow

    strSQL = "Select * FROM [Settings.Sales] WHERE Id = 0"
    SqlCn.Open()
    sqladapter = New SqlClient.SqlDataAdapter(strSQL, SqlCn)
    Try
      sqladapter.Fill(ds)

    Catch ex As Exception
      Throw ex
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      sqladapter.Dispose()
    End Try

    If ds.Rows.Count > 0 Then
      dr = ds.Rows(0)
    Else
      dr = Nothing
    End If
    Return dr
  End Function

  ''' <summary>
  ''' Updates the production row with Id 0 using a single statement that mixes literals and
  ''' parameters. It uses no transaction and has no INSERT fallback, so a missing row is left
  ''' missing and the method still returns True. Any exception returns False.
  ''' </summary>
  Public Shared Function UpdateProductionSettings(dr As DataRow) As Boolean
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    Dim SqlString As String = ""
    Dim blnResult As Boolean
    Dim RecordsFound As Integer = 0
    Try
      SqlCn.Open()
      SqlCo.Connection = SqlCn
      SqlCo.CommandType = CommandType.Text

      SqlString = "UPDATE [Settings.Production] Set "
      ' The string "-1" marks "no cutoff time" and writes NULL; any other value, such as "08:30",
      ' is bound to @ProductionCutoffTime. The parameter is added in both cases.
      SqlString &= " ProductionCutoffTime = " & IIf(dr("ProductionCutoffTime") <> "-1", "@ProductionCutoffTime", "NULL") & ","
      SqlCo.Parameters.AddWithValue("@ProductionCutoffTime", dr("ProductionCutoffTime").ToString())
      ' -1 is the "not set" marker for these numeric fields: -1 becomes NULL, while 3 is written
      ' as the literal 3.
      SqlString &= " HMPrebookDays = " & IIf(dr("HMPrebookDays") <> -1, dr("HMPrebookDays").ToString, "NULL") & ","
      SqlString &= " FMPrebookDays = " & IIf(dr("FMPrebookDays") <> -1, dr("FMPrebookDays").ToString, "NULL") & ","
      SqlString &= " HMDaysInAdvance = " & IIf(dr("HMDaysInAdvance") <> -1, dr("HMDaysInAdvance").ToString, "NULL") & ","
      SqlString &= " FMDaysInAdvance = " & IIf(dr("FMDaysInAdvance") <> -1, dr("FMDaysInAdvance").ToString, "NULL") & ","
      SqlString &= " SundayProductionTime = " & IIf(dr("SundayProductionTime") <> -1, dr("SundayProductionTime").ToString, "NULL") & ","
      SqlString &= " MondayProductionTime = " & IIf(dr("MondayProductionTime") <> -1, dr("MondayProductionTime").ToString, "NULL") & ","
      SqlString &= " TuesdayProductionTime = " & IIf(dr("TuesdayProductionTime") <> -1, dr("TuesdayProductionTime").ToString, "NULL") & ","
      SqlString &= " WednesdayProductionTime = " & IIf(dr("WednesdayProductionTime") <> -1, dr("WednesdayProductionTime").ToString, "NULL") & ","
      SqlString &= " ThursdayProductionTime = " & IIf(dr("ThursdayProductionTime") <> -1, dr("ThursdayProductionTime").ToString, "NULL") & ","
      SqlString &= " FridayProductionTime = " & IIf(dr("FridayProductionTime") <> -1, dr("FridayProductionTime").ToString, "NULL") & ","
      SqlString &= " SaturdayProductionTime = " & IIf(dr("SaturdayProductionTime") <> -1, dr("SaturdayProductionTime").ToString, "NULL") & ","
      SqlString &= " DaysBeforeFulfillmentDate = " & IIf(dr("DaysBeforeFulfillmentDate") <> -1, dr("DaysBeforeFulfillmentDate").ToString, "NULL") & ","
      ' A DBNull zone is written as NULL; otherwise its number is written as a literal.
      If Not dr("DefaultStorageZone") Is DBNull.Value Then
        SqlString &= " DefaultStorageZone = " & dr("DefaultStorageZone").ToString & ","
      Else
        SqlString &= " DefaultStorageZone = NULL,"
      End If
      ' Math.Abs(CInt(flag)) writes True as 1 and False as 0.
      SqlString &= " ShippingScanningRestricted = " & Math.Abs(CInt(dr("ShippingScanningRestricted"))).ToString & ","
      SqlString &= " PackingScanningRestricted = " & Math.Abs(CInt(dr("PackingScanningRestricted"))).ToString & ","
      SqlString &= " AllowTimeAttendanceControl = " & Math.Abs(CInt(dr("AllowTimeAttendanceControl"))).ToString & ","

      SqlString &= " AllowDeleteBoxesAfterShipping = " & Math.Abs(CInt(dr("AllowDeleteBoxesAfterShipping"))).ToString & ","
      SqlString &= " SelectAllOrderLinesByDefault = " & Math.Abs(CInt(dr("SelectAllOrderLinesByDefault"))).ToString & ","
      If Not dr("WorkOrderDocumentTypeId") Is DBNull.Value Then
        SqlString &= " WorkOrderDocumentTypeId = " & dr("WorkOrderDocumentTypeId").ToString & ","
      Else
        SqlString &= " WorkOrderDocumentTypeId = NULL,"
      End If
      If Not dr("WorkOrderDocumentClass") Is DBNull.Value Then
        ' The parameter is added only in this branch, so @WorkOrderDocumentClass appears in the
        ' command only when the SET clause uses it.
        SqlString &= " WorkOrderDocumentClass = @WorkOrderDocumentClass,"
        SqlCo.Parameters.AddWithValue("@WorkOrderDocumentClass", dr("WorkOrderDocumentClass").ToString)
      Else
        SqlString &= " WorkOrderDocumentClass = NULL,"
      End If
      SqlString &= " WorkOrderScanningBehavior = " & dr("WorkOrderScanningBehavior").ToString & ","
      SqlString &= " WorkOrderLinesDistributionMethod = " & dr("WorkOrderLinesDistributionMethod").ToString & ","
      SqlString &= " WorkOrderMinClosingTime = " & dr("WorkOrderMinClosingTime").ToString & ","
      SqlString &= " WODesignDefaultTask = " & dr("WODesignDefaultTask").ToString & ","
      ' The text values are bound as parameters. The integer fields above are written as literals.
      SqlString &= " WODesignDefaultSummary = @WODesignDefaultSummary,"
      SqlCo.Parameters.AddWithValue("@WODesignDefaultSummary", dr("WODesignDefaultSummary").ToString)

      SqlString &= " BOMBatchOrderGroupMode = @BOMBatchOrderGroupMode,"
      SqlCo.Parameters.AddWithValue("@BOMBatchOrderGroupMode", dr("BOMBatchOrderGroupMode").ToString)
      ' The clauses above each end with ","; from here on each clause starts with " , " instead,
      ' which is why this line carries no trailing comma. Keep that split in mind when inserting a
      ' field.
      SqlString &= " StartWorkOrderScanning = " & Math.Abs(CInt(dr("StartWorkOrderScanning"))).ToString

      ' These planning columns live in [Settings.Production] and are also written by
      ' UpdatePlanningSettings, so whichever method saves last sets them.
      SqlString &= " , DaysPlannedDateToDueDate = " & CInt(dr("DaysPlannedDateToDueDate")).ToString
      SqlString &= " , AllowAutomaticPlannedDates = " & Math.Abs(CInt(dr("AllowAutomaticPlannedDates"))).ToString
      SqlString &= " , AllowBomGeneration = " & Math.Abs(CInt(dr("AllowBomGeneration"))).ToString
      SqlString &= " , DaysFromDueDateToShip = " & CInt(dr("DaysFromDueDateToShip")).ToString
      SqlString &= " , PackingList = " & CInt(dr("PackingList")).ToString
      SqlString &= " , ProductionBaseDate = @ProductionBaseDate"
      SqlCo.Parameters.AddWithValue("@ProductionBaseDate", dr("ProductionBaseDate").ToString)
      SqlString &= " , RestrictBomToSale = " & Math.Abs(CInt(dr("RestrictBomToSale"))).ToString
      ' CInt without Math.Abs writes the value as given, for example 2 stays 2.
      SqlString &= " , PaymentType = " & CInt(dr("PaymentType")).ToString
      SqlString &= " , AllowPOLocation = " & Math.Abs(CInt(dr("AllowPOLocation"))).ToString
      SqlString &= " , ModifiedWODocument = " & Math.Abs(CInt(dr("ModifiedWODocument"))).ToString
      SqlString &= " , DateType = " & dr("DateType").ToString
      SqlString &= " , MantadorySubtask = " & dr("MantadorySubtask").ToString
      SqlString &= " , BoxesRealStatus = " & Math.Abs(CInt(dr("BoxesRealStatus"))).ToString
      SqlString &= " , AllowEditMainTaskWorkOrders = " & dr("AllowEditMainTaskWorkOrders").ToString
      SqlString &= " , ShowInvoiceOnlyOrders = " & Math.Abs(CInt(dr("ShowInvoiceOnlyOrders"))).ToString

      SqlString &= " WHERE Id = 0"
      SqlCo.CommandText = SqlString
      RecordsFound = SqlCo.ExecuteNonQuery
      blnResult = True
    Catch ex As Exception
      ' Because there is one statement and no transaction, a failure leaves the row either fully
      ' updated or untouched, and the method only reports False.
      blnResult = False
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlCo.Dispose()
    End Try
    Return blnResult
  End Function

  ''' <summary>
  ''' Returns the production row with Id 0, or Nothing when none exists.
  ''' </summary>
  Public Shared Function GetProductionSettings() As DataRow
    Dim SqlCn As New SqlClient.SqlConnection(ConnString)
    Dim sqladapter As New SqlClient.SqlDataAdapter
    Dim strSQL As String = ""
    Dim ds As New DataTable
    Dim dr As DataRow

    strSQL = "SELECT * FROM [Settings.Production] WHERE Id = 0"
    SqlCn.Open()
    sqladapter = New SqlClient.SqlDataAdapter(strSQL, SqlCn)
    Try
      sqladapter.Fill(ds)

    Catch ex As Exception
      Throw ex
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      sqladapter.Dispose()
    End Try

    If ds.Rows.Count > 0 Then
      dr = ds.Rows(0)
    Else
      dr = Nothing
    End If
    Return dr
  End Function

  ''' <summary>
  ''' Template row for UpdateProductionSettings. The Int16 and Single fields use -1 as the "not set"
  ''' value that the update turns into NULL, and ProductionCutoffTime uses the string "-1" for the
  ''' same purpose.
  ''' </summary>
  Public Shared Function GetProductionSettingsDataRow() As DataRow
    Dim dt As New DataTable

    dt.Columns.Add("ProductionCutoffTime", System.Type.GetType("System.String"))
    dt.Columns.Add("HMPrebookDays", System.Type.GetType("System.Int16"))
    dt.Columns.Add("FMPrebookDays", System.Type.GetType("System.Int16"))
    dt.Columns.Add("HMDaysInAdvance", System.Type.GetType("System.Int16"))
    dt.Columns.Add("FMDaysInAdvance", System.Type.GetType("System.Int16"))
    dt.Columns.Add("SundayProductionTime", System.Type.GetType("System.Single"))
    dt.Columns.Add("MondayProductionTime", System.Type.GetType("System.Single"))
    dt.Columns.Add("TuesdayProductionTime", System.Type.GetType("System.Single"))
    dt.Columns.Add("WednesdayProductionTime", System.Type.GetType("System.Single"))
    dt.Columns.Add("ThursdayProductionTime", System.Type.GetType("System.Single"))
    dt.Columns.Add("FridayProductionTime", System.Type.GetType("System.Single"))
    dt.Columns.Add("SaturdayProductionTime", System.Type.GetType("System.Single"))
    dt.Columns.Add("DefaultStorageZone", System.Type.GetType("System.Int32"))
    dt.Columns.Add("PackingScanningRestricted", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("ShippingScanningRestricted", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowTimeAttendanceControl", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("WorkOrderDocumentTypeId", System.Type.GetType("System.Int32"))
    dt.Columns.Add("WorkOrderDocumentClass", System.Type.GetType("System.String"))
    dt.Columns.Add("DaysBeforeFulfillmentDate", System.Type.GetType("System.Int32"))
    dt.Columns.Add("WorkOrderScanningBehavior", System.Type.GetType("System.Int32"))
    dt.Columns.Add("WorkOrderLinesDistributionMethod", System.Type.GetType("System.Int32"))
    dt.Columns.Add("WorkOrderMinClosingTime", System.Type.GetType("System.Int32"))
    dt.Columns.Add("WODesignDefaultTask", System.Type.GetType("System.Int32"))
    dt.Columns.Add("WODesignDefaultSummary", System.Type.GetType("System.String"))
    dt.Columns.Add("AllowDeleteBoxesAfterShipping", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("SelectAllOrderLinesByDefault", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("BOMBatchOrderGroupMode", System.Type.GetType("System.Int32"))
    dt.Columns.Add("StartWorkOrderScanning", System.Type.GetType("System.Boolean"))

    dt.Columns.Add("DaysPlannedDateToDueDate", System.Type.GetType("System.Int32"))
    dt.Columns.Add("AllowAutomaticPlannedDates", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowBomGeneration", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("DaysFromDueDateToShip", System.Type.GetType("System.Int32"))
    dt.Columns.Add("PackingList", System.Type.GetType("System.Int32"))
    dt.Columns.Add("ProductionBaseDate", System.Type.GetType("System.String"))
    dt.Columns.Add("RestrictBomToSale", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("PaymentType", System.Type.GetType("System.Int32"))
    dt.Columns.Add("AllowPOLocation", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("ModifiedWODocument", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("DateType", System.Type.GetType("System.Int32"))
    dt.Columns.Add("MantadorySubtask", System.Type.GetType("System.Int32"))
    dt.Columns.Add("BoxesRealStatus", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("AllowEditMainTaskWorkOrders", System.Type.GetType("System.Int32"))
    dt.Columns.Add("ShowInvoiceOnlyOrders", System.Type.GetType("System.Boolean"))
    Return dt.NewRow()

  End Function

  ''' <summary>
  ''' Returns the inventory row with Id 0, or Nothing when none exists.
  ''' </summary>
  Public Shared Function GetInventorySettings() As DataRow
    Dim SqlCn As New SqlClient.SqlConnection(ConnString)
    Dim sqladapter As New SqlClient.SqlDataAdapter
    Dim strSQL As String = ""
    Dim ds As New DataTable
    Dim dr As DataRow

    strSQL = "SELECT * FROM [Settings.Inventory] WHERE Id = 0"
    SqlCn.Open()
    sqladapter = New SqlClient.SqlDataAdapter(strSQL, SqlCn)
    Try
      sqladapter.Fill(ds)

    Catch ex As Exception
      Throw ex
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      sqladapter.Dispose()
    End Try

    If ds.Rows.Count > 0 Then
      dr = ds.Rows(0)
    Else
      dr = Nothing
    End If
    Return dr
  End Function

  ''' <summary>
  ''' Overwrites UnitIdentifierCounter on the production row with Id 0 with the value supplied,
  ''' without reading it first and without a transaction. Errors are rethrown to the caller after
  ''' the Finally block closes the connection.
  ''' </summary>
  Public Shared Function UpdateProductionUnitIdentifierCounter(ByVal UnitIdentifierCounter As Integer) As Boolean
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    Dim SqlString As String = ""
    Try
      SqlCn.Open()
      SqlCo.Connection = SqlCn
      SqlCo.CommandType = CommandType.Text
      SqlString = "UPDATE [Settings.Production] SET "
      SqlString &= " UnitIdentifierCounter = " & UnitIdentifierCounter.ToString
      SqlString &= " WHERE Id = 0"
      SqlCo.CommandText = SqlString
      SqlCo.ExecuteNonQuery()

    Catch ex As Exception
      Throw ex

    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlCo.Dispose()

    End Try

  End Function

  ''' <summary>
  ''' An instance method that goes through the inherited GetScalar on the base class connection
  ''' rather than opening its own. The scalar result is converted to Integer on assignment.
  ''' </summary>
  Public Function GetDateype() As Integer
    Dim stringquery As String = "SELECT DateType FROM [dbo].[Settings.Production] WHERE Id = 0"
    Dim DateType As Integer = GetScalar(stringquery)
    Return DateType
  End Function

  ''' <summary>
  ''' Overwrites BoxIdentifierCounter on the inventory row with Id 0. It does no read-modify step,
  ''' so the caller decides the next value, and any error propagates to the caller.
  ''' </summary>
  Public Shared Sub UpdateInventoryBoxIdentifierCounter(ByVal BoxIdentifierCounter As Integer)
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    Dim SqlString As String = ""

    Try
      SqlCn.Open()
      SqlCo.Connection = SqlCn
      SqlCo.CommandType = CommandType.Text
      SqlString = "UPDATE [Settings.Inventory] SET "
      SqlString &= " BoxIdentifierCounter = " & BoxIdentifierCounter.ToString
      SqlString &= " WHERE Id = 0"
      SqlCo.CommandText = SqlString
      SqlCo.ExecuteNonQuery()

    Catch ex As Exception
      Throw ex

    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlCo.Dispose()

    End Try

  End Sub

  ''' <summary>
  ''' Upserts the inventory row with Id 0 in a transaction. Numeric fields are written as literals,
  ''' flag and text fields as parameters, and nullable limits as null. The INSERT runs only when the
  ''' UPDATE touched no row and covers just five fields. Returns True on commit and False after
  ''' rollback.
  ''' </summary>
  Public Shared Function UpdateInventorySettings(dr As DataRow) As Boolean
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    Dim SqlTr As SqlTransaction
    Dim SQL As String = ""
    Dim blnResult As Boolean
    Dim RecordsFound As Integer = 0

    Try
      SqlCn.Open()
      SqlTr = SqlCn.BeginTransaction
      SqlCo.Connection = SqlCn
      SqlCo.Transaction = SqlTr
      SqlCo.CommandType = CommandType.Text
      'UPDATE SETTINGS
      Dim sb As New StringBuilder
      sb.Append("UPDATE [Settings.Inventory] SET ")
      ' These values are appended as unquoted ToString text, so an Int32 zone id of 4 becomes the
      ' literal 4.
      sb.Append(" DefaultZoneId = ").Append(dr("DefaultZoneId").ToString()).Append(", ")
      sb.Append(" DefaultStatusId = ").Append(dr("DefaultStatusId").ToString()).Append(", ")
      ' Math.Abs(CInt(...)) turns a Boolean True into 1 and any negative number into its positive,
      ' for example -5 becomes 5.
      sb.Append(" ProductionPlanScanningRestricted = ").Append(Math.Abs(CInt(dr("ProductionPlanScanningRestricted"))).ToString()).Append(", ")
      sb.Append(" PostHarvestReceptionZoneId = ").Append(Math.Abs(CInt(dr("PostHarvestReceptionZoneId"))).ToString()).Append(", ")
      sb.Append(" AcceptPOBatch = ").Append(Math.Abs(CInt(dr("AcceptPOBatch"))).ToString()).Append(", ")
      sb.Append(" POLabelPrintingConstraint = ").Append(dr("POLabelPrintingConstraint").ToString()).Append(", ")
      sb.Append(" InventoryItemsCreationMode = ").Append(dr("InventoryItemsCreationMode").ToString()).Append(", ")
      sb.Append(" POInboundMode = ").Append(dr("POInboundMode").ToString()).Append(", ")
      sb.Append(" ReturnInboundMode = ").Append(dr("ReturnInboundMode").ToString()).Append(", ")
      ' Parameter values are sent as the ToString text of the row value, for example "True" for a
      ' Boolean, and SQL Server converts that text to the column type.
      sb.Append(" IntegrationCodeOnInventorylabel = @IntegrationCodeOnInventorylabel, ")
      SqlCo.Parameters.AddWithValue("@IntegrationCodeOnInventorylabel", dr("IntegrationCodeOnInventorylabel").ToString())
      sb.Append(" FlowersInventoryMovementsRequireWorkOrder = @FlowersInventoryMovementsRequireWorkOrder, ")
      SqlCo.Parameters.AddWithValue("@FlowersInventoryMovementsRequireWorkOrder", dr("FlowersInventoryMovementsRequireWorkOrder").ToString())
      sb.Append(" HardgoodInventoryMovementsRequireWorkOrder = @HardgoodInventoryMovementsRequireWorkOrder, ")
      SqlCo.Parameters.AddWithValue("@HardgoodInventoryMovementsRequireWorkOrder", dr("HardgoodInventoryMovementsRequireWorkOrder").ToString())
      sb.Append(" InventoryRotationAlert = ").Append(dr("InventoryRotationAlert").ToString()).Append(", ")
      sb.Append(" AcceptPOAutomatically = @AcceptPOAutomatically, ")
      SqlCo.Parameters.AddWithValue("@AcceptPOAutomatically", dr("AcceptPOAutomatically").ToString())
      sb.Append(" ValidateInvoiceAndPOVendor = @ValidateInvoiceAndPOVendor, ")
      SqlCo.Parameters.AddWithValue("@ValidateInvoiceAndPOVendor", dr("ValidateInvoiceAndPOVendor").ToString())
      sb.Append(" USDAPOReceivingValidationMode = ").Append(dr("USDAPOReceivingValidationMode").ToString()).Append(", ")
      sb.Append(" EnableRFIDScanning = @EnableRFIDScanning,")
      SqlCo.Parameters.AddWithValue("@EnableRFIDScanning", dr("EnableRFIDScanning").ToString())
      sb.Append(" UseDefaultStorageZoneInPoReceiving = @UseDefaultStorageZoneInPoReceiving,")
      SqlCo.Parameters.AddWithValue("@UseDefaultStorageZoneInPoReceiving", dr("UseDefaultStorageZoneInPoReceiving").ToString())
      ' A DBNull limit or factor is written as the keyword null; otherwise its ToString text is
      ' written as a literal.
      sb.Append(" CostcoBoxLimit = ").Append(If(IsDBNull(dr("CostcoBoxLimit")), "null", dr("CostcoBoxLimit").ToString())).Append(", ")
      sb.Append(" CostcoMinorAdjustmentFactor = ").Append(If(IsDBNull(dr("CostcoMinorAdjustmentFactor")), "null", dr("CostcoMinorAdjustmentFactor").ToString())).Append(", ")
      sb.Append(" CostcoMajorAdjustmentFactor = ").Append(If(IsDBNull(dr("CostcoMajorAdjustmentFactor")), "null", dr("CostcoMajorAdjustmentFactor").ToString())).Append(", ")
      ' This is the last SET clause, so it has no trailing comma before WHERE.
      sb.Append(" FlowersInventoryMovementsRequireUserForGroup = @FlowersInventoryMovementsRequireUserForGroup ")
      SqlCo.Parameters.AddWithValue("@FlowersInventoryMovementsRequireUserForGroup", dr("FlowersInventoryMovementsRequireUserForGroup").ToString())
      sb.Append(" WHERE Id = 0")
      SqlCo.CommandText = sb.ToString()
      RecordsFound = SqlCo.ExecuteNonQuery

      ' The INSERT runs inside the If block, so a successful UPDATE executes only once. The new
      ' row receives only Id and five values.
      If RecordsFound = 0 Then
        'INSERT SETTING
        SQL = "INSERT INTO [Settings.Inventory] "
        SQL &= "(Id, DefaultZoneId, DefaultStatusId,ProductionPlanScanningRestricted,PostHarvestReceptionZoneId, AcceptPOBatch) "
        SQL &= " VALUES "
        SQL &= "(0"
        SQL &= "," & dr("DefaultZoneId").ToString
        SQL &= "," & dr("DefaultStatusId").ToString
        SQL &= "," & Math.Abs(CInt(dr("ProductionPlanScanningRestricted"))).ToString
        SQL &= "," & dr("PostHarvestReceptionZoneId").ToString
        SQL &= "," & Math.Abs(CInt(dr("AcceptPOBatch"))).ToString
        SQL &= ")"
        SqlCo.CommandText = SQL
        RecordsFound = SqlCo.ExecuteNonQuery
      End If

      SqlTr.Commit()
      blnResult = True
    Catch ex As Exception
      SqlTr.Rollback()
      blnResult = False
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlCo.Dispose()
      SqlTr.Dispose()
    End Try
    Return blnResult
  End Function

  ''' <summary>
  ''' Upserts the two file settings on the [Settings.JalreRia] row with Id 0, formatting both values
  ''' through the inherited FormatSQLString. The UPDATE and any INSERT share one transaction.
  ''' </summary>
  Public Shared Function UpdateJalreRiaSettings(dr As DataRow) As Boolean
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    Dim SqlTr As SqlTransaction
    Dim SQL As String = ""
    Dim blnResult As Boolean
    Dim RecordsFound As Integer = 0

    Try
      SqlCn.Open()
      SqlTr = SqlCn.BeginTransaction
      SqlCo.Connection = SqlCn
      SqlCo.Transaction = SqlTr
      SqlCo.CommandType = CommandType.Text

      'UPDATE SETTINGS
      SQL = "UPDATE [Settings.JalreRia] SET "
      SQL &= " FilePath = " & DataManagerCommon.FormatSQLString(dr("FilePath")) & ","
      SQL &= " FileNamestandard = " & DataManagerCommon.FormatSQLString(dr("FileNamestandard"))
      SQL &= " WHERE Id = 0"

      SqlCo.CommandText = SQL
      RecordsFound = SqlCo.ExecuteNonQuery
      If RecordsFound = 0 Then
        'INSERT SETTING
        SQL = "INSERT INTO [Settings.JalreRia] "
        SQL &= "(Id, FilePath, FileNamestandard) "
        SQL &= " VALUES "
        SQL &= "(0"
        SQL &= "," & DataManagerCommon.FormatSQLString(dr("FilePath"))
        SQL &= "," & DataManagerCommon.FormatSQLString(dr("FileNamestandard"))
        SQL &= ")"
      End If

      ' This runs the INSERT when no row matched; otherwise the same UPDATE text runs a second
      ' time.
      SqlCo.CommandText = SQL
      RecordsFound = SqlCo.ExecuteNonQuery

      SqlTr.Commit()
      blnResult = True
    Catch ex As Exception
      SqlTr.Rollback()
      blnResult = False
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlCo.Dispose()
      SqlTr.Dispose()
    End Try
    Return blnResult
  End Function

  ''' <summary>
  ''' Returns the [Settings.JalreRia] row with Id 0, or Nothing when none exists.
  ''' </summary>
  Public Shared Function GetJalreRiaSettings() As DataRow
    Dim SqlCn As New SqlClient.SqlConnection(ConnString)
    Dim sqladapter As New SqlClient.SqlDataAdapter
    Dim strSQL As String = ""
    Dim ds As New DataTable
    Dim dr As DataRow

    strSQL = "SELECT * FROM [Settings.JalreRia] WHERE Id = 0"
    SqlCn.Open()
    sqladapter = New SqlClient.SqlDataAdapter(strSQL, SqlCn)
    Try
      sqladapter.Fill(ds)

    Catch ex As Exception
      Throw ex
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      sqladapter.Dispose()
    End Try

    If ds.Rows.Count > 0 Then
      dr = ds.Rows(0)
    Else
      dr = Nothing
    End If
    Return dr
  End Function

  ''' <summary>
  ''' Template row with the two columns UpdateJalreRiaSettings reads.
  ''' </summary>
  Public Shared Function GetJalreRiaSettingsDataRow() As DataRow
    Dim dt As New DataTable

    dt.Columns.Add("FilePath", System.Type.GetType("System.String"))
    dt.Columns.Add("FileNamestandard", System.Type.GetType("System.String"))

    Return dt.NewRow()

  End Function

  ''' <summary>
  ''' An instance method, not Shared, so it needs an object of this class. The row has a single
  ''' Int32 column, OrderShipmentMode.
  ''' </summary>
  Public Function GetShipmentSettingsDataRow() As DataRow
    Dim dt As New DataTable

    dt.Columns.Add("OrderShipmentMode", System.Type.GetType("System.Int32"))

    Return dt.NewRow()

  End Function

  ''' <summary>
  ''' Upserts the shipment row with Id 0 in a transaction. OrderShipmentMode is written as a literal
  ''' and AcceptBOLBeforeShipBoxes as quoted text. Returns True on commit and False after rollback.
  ''' </summary>
  Public Shared Function UpdateShipmentSettings(dr As DataRow) As Boolean
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    Dim SqlTr As SqlTransaction
    Dim SQL As String = ""
    Dim blnResult As Boolean
    Dim RecordsFound As Integer = 0

    Try
      SqlCn.Open()
      SqlTr = SqlCn.BeginTransaction
      SqlCo.Connection = SqlCn
      SqlCo.Transaction = SqlTr
      SqlCo.CommandType = CommandType.Text

      'UPDATE SETTINGS
      SQL = "UPDATE [Settings.Shipment] SET " & " OrderShipmentMode = " & dr("OrderShipmentMode").ToString & ", " +
        "AcceptBOLBeforeShipBoxes ='" & CType(dr("AcceptBOLBeforeShipBoxes"), Boolean).ToString() & "' " +
        "WHERE Id = 0"
      ' CType(...).ToString() yields 'True' or 'False'; SQL Server converts those strings to 1 or
      ' 0 for a bit column. A DBNull flag makes CType throw, which leads to rollback.
      SqlCo.CommandText = SQL
      RecordsFound = SqlCo.ExecuteNonQuery
      If RecordsFound = 0 Then
        ' The INSERT text replaces the UPDATE only when no row matched. The execution below runs
        ' whichever statement SQL holds.
        SQL = "INSERT INTO [Settings.Shipment] (Id, OrderShipmentMode,AcceptBOLBeforeShipBoxes)  VALUES (0," + dr("OrderShipmentMode").ToString & ",'" + CType(dr("AcceptBOLBeforeShipBoxes"), Boolean).ToString() + "')"
      End If
      SqlCo.CommandText = SQL
      RecordsFound = SqlCo.ExecuteNonQuery

      SqlTr.Commit()
      blnResult = True
    Catch ex As Exception
      SqlTr.Rollback()
      blnResult = False
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlCo.Dispose()
      SqlTr.Dispose()
    End Try
    Return blnResult
  End Function

  ''' <summary>
  ''' Returns the shipment row with Id 0, or Nothing when none exists.
  ''' </summary>
  Public Shared Function GetShipmentSettings() As DataRow
    Dim SqlCn As New SqlClient.SqlConnection(ConnString)
    Dim sqladapter As New SqlClient.SqlDataAdapter
    Dim strSQL As String = ""
    Dim ds As New DataTable
    Dim dr As DataRow

    strSQL = "SELECT * FROM [Settings.Shipment] WHERE Id = 0"
    SqlCn.Open()
    sqladapter = New SqlClient.SqlDataAdapter(strSQL, SqlCn)
    Try
      sqladapter.Fill(ds)

    Catch ex As Exception
      Throw ex
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      sqladapter.Dispose()
    End Try

    If ds.Rows.Count > 0 Then
      dr = ds.Rows(0)
    Else
      dr = Nothing
    End If
    Return dr
  End Function

  ''' <summary>
  ''' Removes all shipment lines of one order, and the final-product inventory rows linked to them,
  ''' in one transaction. On failure it rolls back and rethrows, so the caller sees the exception.
  ''' </summary>
  Public Shared Sub DeleteOrderShipment(ByVal Orderid As Integer)
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    Dim SqlTr As SqlTransaction
    Dim strSql As String = String.Empty
    Try
      SqlCn.Open()
      SqlTr = SqlCn.BeginTransaction
      SqlCo.Connection = SqlCn
      SqlCo.Transaction = SqlTr
      SqlCo.CommandType = CommandType.Text

      ' The inventory rows are deleted first because this subquery finds them through
      ' tblOrderShipmentLines. Once those lines are gone, the subquery would match nothing.
      strSql = "DELETE tblOrderShipmentLinesFinalProductInventory where OrderShipmentLineId IN ("
      strSql &= " SELECT OrderShipmentLineId"
      strSql &= " FROM tblOrderShipmentLines "
      strSql &= " INNER JOIN tblOrderLines ON tblOrderShipmentLines.OrderLineId = tblOrderLines.LineId"
      strSql &= " INNER JOIN TblOrders ON tblOrderLines.OrderId = TblOrders.OrderId"
      strSql &= " WHERE TblOrders.OrderId = " & Orderid.ToString & ")"

      SqlCo.CommandText = strSql
      SqlCo.ExecuteNonQuery()

      ' This uses the T-SQL DELETE ... FROM join form: only rows of tblOrderShipmentLines are
      ' removed, with the joins used only to pick the order.
      strSql = "DELETE tblOrderShipmentLines"
      strSql &= " FROM tblOrderShipmentLines "
      strSql &= " INNER JOIN tblOrderLines ON tblOrderShipmentLines.OrderLineId = tblOrderLines.LineId"
      strSql &= " INNER JOIN TblOrders ON tblOrderLines.OrderId = TblOrders.OrderId"
      strSql &= " WHERE TblOrders.OrderId = " & Orderid.ToString

      SqlCo.CommandText = strSql
      SqlCo.ExecuteNonQuery()

      ' Both deletes commit together, so a failure in the second also restores the inventory rows
      ' removed by the first.
      SqlTr.Commit()

    Catch ex As Exception
      SqlTr.Rollback()
      Throw ex
    Finally
      SqlCo.Dispose()
      SqlCn.Close()
      SqlCn.Dispose()
      SqlTr.Dispose()
    End Try
  End Sub

  ''' <summary>
  ''' Finds an order that has shipment lines for the given PO number and returns its id, or Nothing
  ''' when none matches. A Nothing PONumber throws NullReferenceException at Trim.
  ''' </summary>
  Public Shared Function GetOrderIdShipmentByPoNumber(ByVal PONumber As String) As Integer?
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    SqlCn.Open()
    Dim DrShipmentOrderId As SqlDataReader
    Dim strSQL As String
    Dim OrderId As Integer?
    Try
      SqlCo.CommandType = CommandType.Text
      ' TOP 1 without ORDER BY returns one of the matching orders with no defined preference when
      ' several share the PO number.
      strSQL = " SELECT TOP 1 Tv3.OrderId"
      strSQL &= " FROM tblOrderShipmentLines Tv1"
      ' The later INNER JOIN compares Tv2.OrderId, so shipment lines without a matching order line
      ' drop out despite the LEFT OUTER JOIN.
      strSQL &= " LEFT OUTER JOIN tblOrderLines Tv2 ON Tv1.OrderLineId = Tv2.LineId"
      strSQL &= " INNER JOIN TblOrders Tv3 ON Tv2.OrderId = Tv3.OrderId"
      strSQL &= " WHERE Tv3.PONumber = @PONumber"
      SqlCo.CommandText = strSQL
      SqlCo.Parameters.AddWithValue("@PONumber", PONumber.Trim)
      SqlCo.Connection = SqlCn

      DrShipmentOrderId = SqlCo.ExecuteReader
      If DrShipmentOrderId.HasRows Then
        If DrShipmentOrderId.Read() Then
          ' The OrderId column value is converted into the Integer? variable. It stays Nothing
          ' when the reader has no row.
          OrderId = DrShipmentOrderId.Item("OrderId")
        End If
      End If
      DrShipmentOrderId.Close()

    Catch ex As Exception
      Throw ex

    Finally
      DrShipmentOrderId.Close()
      SqlCo.Dispose()
      SqlCn.Close()
      SqlCn.Dispose()
    End Try
    Return OrderId
  End Function

  ''' <summary>
  ''' Returns the customer's own pulling-validation columns. When the customer has none, it falls
  ''' back to the shared defaults stored with a NULL CustomerId; for example, customer 42 with no
  ''' rows gets the CustomerId IS NULL rows.
  ''' </summary>
  Public Function GetCustomersPullingValidationColumns(ByVal CustomerId As Integer) As DataTable
    Dim stringquery As String = "SELECT * FROM tblCustomersPullingValidationColumns WHERE CustomerId = " & CustomerId.ToString
    Dim ValidationColumns As DataTable = GetDataTable(stringquery)

    If ValidationColumns.Rows.Count = 0 Then
      stringquery = "SELECT * FROM tblCustomersPullingValidationColumns WHERE CustomerId IS NULL "
      ValidationColumns = GetDataTable(stringquery)

    End If
    Return ValidationColumns
  End Function

#Region "Printer Settings"

  ''' <summary>
  ''' Lists all printer commands by name and id, in SequenceOrder, through the inherited
  ''' GetDataTable.
  ''' </summary>
  Public Function GetAdministratorPrinterCommands() As DataTable
    Dim stringquery As String = "  SELECT tblPrinterCommands.Name,tblPrinterCommands.PrinterCommandId " & _
                                " FROM tblPrinterCommands " & _
                                "ORDER BY SequenceOrder"
    Return GetDataTable(stringquery)
  End Function

  ''' <summary>
  ''' Looks up printers by exact name. Replace doubles each single quote before the name is placed
  ''' between quotes, so O'Neil is written as 'O''Neil'.
  ''' </summary>
  Public Function GetPrinterModel(Printer As String) As DataTable
    Dim stringquery As String = " SELECT  * " & _
                                "FROM tblprinters"
    stringquery &= " WHERE "
    stringquery &= " Name ='" & Replace(Printer, "'", "''") & "'"
    Return GetDataTable(stringquery)
  End Function

  ''' <summary>
  ''' Returns at most one command script for the given printer model and command, with both ids
  ''' formatted by the inherited FormatSQLString.
  ''' </summary>
  Public Function GetPrinterModelCommandScript(ByVal PrinterModelId As Integer, ByVal PrinterComandId As Integer) As DataTable
    Dim CnJalriNo As New SqlConnection(ConnString)
    Dim stringquery As String
    stringquery = "  SELECT TOP 1 * " & _
            " FROM tblPrinterModelCommands "
    stringquery &= " WHERE PrinterModelId = " & DataManagerCommon.FormatSQLString(PrinterModelId)
    stringquery &= " AND PrinterCommandId = " & DataManagerCommon.FormatSQLString(PrinterComandId)
    Return GetDataTable(stringquery)
  End Function

  ''' <summary>
  ''' Creates, updates or deletes a printer
  ''' </summary>
  ''' <param name="PrinterName">Name of the printer</param>
  ''' <param name="PrinterModelId">Id model of printer</param>
  ''' <returns>Bool</returns>
  Public Function SavePrinters(PrinterName As String, PrinterModelId As Integer, IpAddress As String, Port As Integer) As Object
    ' Saves a printer through one command object whose parameters accumulate across the
    ' statements. A PrinterModelId of -1 deletes the printer by name; otherwise the printer is
    ' updated if a row with that name exists and inserted if not. Any exception returns False.
    Dim stringquery As String = ""
    Dim CommandSQL As New SqlCommand
    Try
      CommandSQL.Connection = New SqlClient.SqlConnection(ConnectionString)
      CommandSQL.Connection.Open()
      CommandSQL.Parameters.AddWithValue("@PrinterName", If(PrinterName, String.Empty))
      ' -1 acts as the delete signal. The name is compared through UPPER, so "Label1" also removes
      ' "LABEL1".
      If PrinterModelId = -1 Then

        stringquery = "DELETE FROM tblprinters WHERE UPPER(Name) = UPPER(@PrinterName)"

        CommandSQL.CommandText = stringquery
        CommandSQL.ExecuteNonQuery()


      Else
        ' The same case-insensitive comparison decides between INSERT and UPDATE.
        stringquery = "SELECT COUNT(0) FROM tblPrinters WHERE UPPER(Name)= UPPER(@PrinterName)"
        CommandSQL.CommandText = stringquery
        ' ExecuteScalar returns the count as an Object, and the comparison with 0 is late-bound.
        If CommandSQL.ExecuteScalar() = 0 Then
          Dim NextId As Integer
          ' The new PrinterId comes from the inherited GetNextID for tblPrinters, not from the
          ' database on insert.
          NextId = GetNextID("tblPrinters", "PrinterId")
          stringquery = " INSERT INTO tblPrinters(PrinterId,Name,PrinterModelId,IpAddress,Port)" &
                    " VALUES(" & NextId.ToString & ",@PrinterName," & PrinterModelId.ToString & ",@IpAddress,"
          CommandSQL.Parameters.AddWithValue("@IpAddress", IpAddress.ToString)
          ' A Port of 0 means "no port" and is stored as NULL; any other value is written as a
          ' literal.
          If Port = 0 Then
            stringquery &= "NULL)"
          Else
            stringquery &= Port.ToString & ")"
          End If
          CommandSQL.CommandText = stringquery
          CommandSQL.ExecuteNonQuery()

        Else
          ' On update, the IP address is trimmed before binding, and PrinterModelId is written as
          ' a literal.
          stringquery = " UPDATE tblPrinters SET PrinterModelId=" & PrinterModelId.ToString & ",IpAddress=@IpAddress,Port="
          CommandSQL.Parameters.AddWithValue("@IpAddress", IpAddress.ToString.Trim)

          If Port = 0 Then
            stringquery &= "NULL"
          Else
            stringquery &= Port.ToString.Trim & ""
          End If

          stringquery &= " WHERE Name=@PrinterName"
          CommandSQL.CommandText = stringquery
          CommandSQL.ExecuteNonQuery()
        End If
      End If
      Return True
    Catch ex As Exception
      ' Any failure, including a Nothing IpAddress reaching ToString, is reported as False, and
      ' the Finally block still closes the connection.
      Return False
    Finally
      CommandSQL.Connection.Close()
    End Try
  End Function

#End Region
  ''' <summary>
  ''' Instance method that reads the quality row with Id 0 through the inherited GetDataTable. It
  ''' returns Nothing when the row is absent.
  ''' </summary>
  Public Function getQualitySettings() As DataRow
    Dim strSQL As String = ""
    Dim ds As New DataTable
    Dim dr As DataRow
    strSQL = "SELECT * FROM [Settings.Quality] WHERE Id = 0"
    ds = GetDataTable(strSQL)
    If ds.Rows.Count > 0 Then
      dr = ds.Rows(0)
    Else
      dr = Nothing
    End If
    Return dr
  End Function
  ''' <summary>
  ''' Upserts the quality row with Id 0 in a transaction. The UPDATE sets five fields; if no row
  ''' matched, an INSERT with four of them replaces the text. Returns True on commit and False after
  ''' rollback.
  ''' </summary>
  Public Function UpdateQualitySettings(Dr As DataRow) As Boolean
    Dim SqlCn As New SqlConnection(ConnString)
    Dim SqlCo As New SqlCommand()
    Dim SqlTr As SqlTransaction
    Dim SQL As New Text.StringBuilder()
    Dim blnResult As Boolean
    Dim RecordsFound As Integer = 0
    Dim AllowInspectionClosedWOVal As Integer = 0
    Try
      SqlCn.Open()
      SqlTr = SqlCn.BeginTransaction
      SqlCo.Connection = SqlCn
      SqlCo.Transaction = SqlTr
      SqlCo.CommandType = CommandType.Text

      ' Only a non-null value that converts to True yields 1; DBNull and False both leave
      ' AllowInspectionClosedWOVal at 0.
      If Not Dr("AllowInspectionClosedWO") Is DBNull.Value AndAlso Convert.ToBoolean(Dr("AllowInspectionClosedWO")) Then
        AllowInspectionClosedWOVal = 1
      End If
      ' AppendFormat drops each value into its {0} placeholder as literal text. A DBNull
      ' MinBoxesToInspect becomes NULL.
      SQL.AppendFormat("UPDATE [Settings.Quality] SET MinBoxesToInspect = {0}, ", If(Dr("MinBoxesToInspect") Is DBNull.Value, "NULL", Dr("MinBoxesToInspect").ToString()))
      SQL.AppendFormat("AllowInspectionClosedWO = {0}, ", AllowInspectionClosedWOVal.ToString())
      SQL.AppendFormat("ClosedWOInspectionHours = {0}, ", Dr("ClosedWOInspectionHours").ToString())
      SQL.AppendFormat("MaxTimeToEditOtherThrowAway = {0}, ", Dr("MaxTimeToEditOtherThrowAway").ToString())
      SQL.AppendFormat("MaxTimeToDeleteOtherThrowAway = {0} ", Dr("MaxTimeToDeleteOtherThrowAway").ToString())
      SQL.Append("WHERE Id = 0")
      SqlCo.CommandText = SQL.ToString()
      RecordsFound = SqlCo.ExecuteNonQuery
      ' The fallback INSERT carries four fields. Convert.ToInt32 on ClosedWOInspectionHours throws
      ' for DBNull, which rolls back the transaction.
      If RecordsFound = 0 Then
        SQL.Clear()
        'INSERT SETTING
        SQL.Append("INSERT INTO [Settings.Quality] (Id, MinBoxesToInspect, AllowInspectionClosedWO, ClosedWOInspectionHours) ")
        SQL.AppendFormat("VALUES (0, {0}, {1}, {2})", If(Dr("MinBoxesToInspect") Is DBNull.Value, "NULL", Dr("MinBoxesToInspect").ToString()), AllowInspectionClosedWOVal.ToString(), Convert.ToInt32(Dr("ClosedWOInspectionHours")))
      End If
      ' This runs the INSERT when no row matched; otherwise the UPDATE text runs a second time.
      SqlCo.CommandText = SQL.ToString()
      RecordsFound = SqlCo.ExecuteNonQuery
      SqlTr.Commit()
      blnResult = True
    Catch ex As Exception
      SqlTr.Rollback()
      blnResult = False
    Finally
      SqlCn.Close()
      SqlCn.Dispose()
      SqlCo.Dispose()
      SqlTr.Dispose()
    End Try
    Return blnResult
  End Function

  ''' <summary>
  ''' Template row with the two flags UpdateSingleOrderSettings reads.
  ''' </summary>
  Public Shared Function GetSingleOrderSettingsDataRow() As DataRow

    Dim dt As New DataTable

    dt.Columns.Add("UseHomologatedDictionary", System.Type.GetType("System.Boolean"))
    dt.Columns.Add("ShowMissingProducts", System.Type.GetType("System.Boolean"))
    Return dt.NewRow()

  End Function

  ''' <summary>
  ''' Updates the two single-order flags on the row with Id 1, the key this table uses instead of Id
  ''' 0. It has no Try and no INSERT fallback: exceptions reach the caller, and the method returns
  ''' True even when no row matched.
  ''' </summary>
  Public Shared Function UpdateSingleOrderSettings(ByVal dr As DataRow) As Boolean
    Dim strSQL As String = "UPDATE [dbo].[Settings.SingleOrder] 
                           SET UseHomologatedDictionary = @UseHomologatedDictionary, 
                               ShowMissingProducts = @ShowMissingProducts 
                           WHERE Id = 1"
    'Id = 1 ya que solo se tendra un registro de configuraciones de la facility ( Inicialmente ). 
    Using conn = New SqlClient.SqlConnection(ConnectionString)
      Using cmd = New SqlClient.SqlCommand(strSQL, conn)
        ' Math.Abs(CInt(True)) gives 1 and False gives 0, so each flag is bound as 0 or 1.
        cmd.Parameters.AddWithValue("@UseHomologatedDictionary", Math.Abs(CInt(dr("UseHomologatedDictionary"))))
        cmd.Parameters.AddWithValue("@ShowMissingProducts", Math.Abs(CInt(dr("ShowMissingProducts"))))
        conn.Open()
        cmd.ExecuteNonQuery()
      End Using
    End Using

    Return True

  End Function
  ''' <summary>
  ''' Gets the single order settings.
  ''' </summary>
  ''' <returns>The single order settings.</returns>
  Public Shared Function GetSingleOrderSettings() As DataRow

    ' Reads the single-order row with Id 1 and returns it, or Nothing when absent. The Using
    ' blocks dispose the adapter and connection on every path.
    Dim dt As New DataTable()
    Dim dr As DataRow = Nothing
    Dim strSQL As String = "SELECT * FROM [Settings.SingleOrder] WHERE Id = 1" 'Id = 1 ya que solo se tendra un registro de configuraciones de la facility ( Inicialmente ).

    Using conn = New SqlClient.SqlConnection(ConnectionString)
      Using sqladapter = New SqlClient.SqlDataAdapter(strSQL, conn)
        Try
          conn.Open()
          sqladapter.Fill(dt)

          If dt.Rows.Count > 0 Then
            dr = dt.Rows(0)
          End If
        Catch ex As Exception
          ' Failures are wrapped in an ApplicationException that keeps the original as
          ' InnerException, so callers catching ApplicationException still reach the SQL error.
          Throw New ApplicationException("Error al ejecutar la consulta.", ex)
        End Try
      End Using
    End Using

    Return dr

  End Function

End Class

Imports System.Data.DbType
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports GalviNor.Core
Imports GalviNor.Azure.EventGridV4
Imports JalriNo.Integration.Core
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports GalviNor.Core.Text

Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon

#Region "Multidimension"

    ''' <summary>
    ''' Builds a free-form SELECT over qryOrderAllProductsFlowersNeeds from caller-supplied column,
    ''' grouping and sort text, so QryColumns and GroupByColumns must agree: every non-aggregated
    ''' column in QryColumns has to appear in GroupByColumns when grouping is used. The result comes
    ''' from GetDataTable, with 900 passed as its second argument.
    ''' </summary>
    Public Function GetOrderFlowerNeeds(QryColumns As String, GroupByColumns As String, CustomerGroups As String, Customers As String, FinalCustomers As String, SearchByDate As String, DateFrom As DateTime, DateTo As DateTime, SortBy As String, SortMode As String) As DataTable
        Dim SQL As String
        Dim DatabaseDateInfo As String

        ' SearchByDate is a String compared with a number, so VB converts it to a number first:
        ' "0" filters on DueDate, any other numeric text filters on FulfillmentDate, and
        ' non-numeric text raises InvalidCastException.
        If SearchByDate = 0 Then
            DatabaseDateInfo = "DueDate"
        Else
            DatabaseDateInfo = "FulfillmentDate"
        End If

        ' Both bounds are written as invariant yyyyMMdd text, so any time part of DateFrom and
        ' DateTo is dropped and the range runs from 00:00 on DateFrom to 23:59 on DateTo. Each id
        ' list is skipped when it is exactly "-1" and is otherwise placed inside IN (...) as
        ' written.
        SQL = " SELECT " & QryColumns & " FROM qryOrderAllProductsFlowersNeeds " & _
              " WHERE " & DatabaseDateInfo & " BETWEEN '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' " & _
              IIf(CustomerGroups <> "-1", " AND GroupId IN (" & CustomerGroups & ") ", "") & _
              IIf(Customers <> "-1", " AND CustomerId IN (" & Customers & ") ", "") & _
              IIf(FinalCustomers <> "-1", " AND FinalCustomerId IN (" & FinalCustomers & ") ", "")

        ' An empty GroupByColumns adds no GROUP BY. A Nothing value throws NullReferenceException
        ' on .Length.
        If GroupByColumns.Length > 0 Then
            SQL = SQL & " GROUP BY " & GroupByColumns
        End If

        ' SortBy must name at least one column, because an empty value leaves a bare ORDER BY that
        ' SQL Server rejects.
        SQL = SQL & " ORDER BY " & SortBy & " " & SortMode
        Return GetDataTable(SQL, 900)
    End Function

    ''' <summary>
    ''' Returns every PurchaseOrderBoxId with no filter, renamed to BoxId.
    ''' </summary>
    Public Function GetFlowerOrderShipmentBoxIds() As DataTable
        Dim SQL As String
        SQL = " SELECT PurchaseOrderBoxId As BoxId FROM tblPurchaseOrderBoxes"
        Return GetDataTable(SQL, 900)
    End Function

    ''' <summary>
    ''' Runs on the caller's Command, so all reads and the update share its connection and any
    ''' transaction on it. Each step overwrites Command.CommandText, so the caller cannot rely on
    ''' its earlier text after this returns.
    ''' </summary>
    Public Sub UpdateFarmLineCost(FarmLineId As Integer, ByRef Command As SqlCommand)
        Dim SqlFarmLine As String
        Dim FarmLineData As DataTable
        Dim RecipeId As Integer
        Dim VendorId As Object
        Dim LastPOId As Integer?
        Dim LineCost As Decimal

        SqlFarmLine = "SELECT *  FROM qryFarmOrderLines WHERE SubLineId = " & FarmLineId.ToString()
        FarmLineData = Me.GetDataTable(SqlFarmLine, Command)

        ' The UPDATE filters by FarmLineId and not by the row, so if the query returns several
        ' rows, the last row with a purchase decides the stored cost.
        For Each FarmLineRow As DataRow In FarmLineData.Rows
            RecipeId = FarmLineRow("RecipeId")
            ' VendorId is read as Object and converted when passed to Integer parameters, so a
            ' DBNull vendor or recipe raises InvalidCastException here, outside any Try.
            VendorId = FarmLineRow("VendorId")

            LastPOId = Me.GetLatestPOIdPurchased(RecipeId, VendorId, Command)

            ' With no earlier purchase at a positive cost, the farm line's Cost is left unchanged.
            If LastPOId.HasValue Then
                ' GetProductOrderLineCost returns 0 when the line has no readable cost, and that 0
                ' is then written to the farm line.
                LineCost = Me.GetProductOrderLineCost(LastPOId, RecipeId, VendorId, Command)
                SqlFarmLine = "UPDATE tblFarmLines SET Cost = " & DataManagerCommon.FormatSQLString(LineCost)
                SqlFarmLine = SqlFarmLine & " WHERE SubLineId = " & FarmLineId.ToString()
                Command.CommandText = SqlFarmLine
                Command.ExecuteNonQuery()
            End If
        Next
    End Sub

    Public Function GetLatestPOIdPurchased(RecipeId As Integer, VendorId As Integer, ByRef Command As SqlCommand) As Integer?

        Try
            ' MAX picks the highest POId among lines for this recipe and vendor with a positive
            ' cost. With no such line, MAX yields NULL.
            Dim SqlPOLine As String = "SELECT MAX(POId) FROM qryProductOrderLines WHERE Recipeid = " & RecipeId.ToString() & " AND VendorId = " & VendorId.ToString() & " AND CostPerUnit > 0"
            Command.CommandText = SqlPOLine
            ' A NULL scalar arrives as DBNull, which CType to Integer rejects with
            ' InvalidCastException. The Catch turns that into Nothing.
            Return CType(Command.ExecuteScalar(), Integer)
        Catch ex As Exception
            ' Every exception, a database error included, becomes an empty Integer?, so callers
            ' see the same result as "never purchased".
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads CostPerUnit of the product order line for this PO, recipe and vendor on the caller's
    ''' Command. When several lines match, ExecuteScalar returns the first row's value.
    ''' </summary>
    Public Function GetProductOrderLineCost(POId As Integer?, RecipeId As Integer, VendorId As Integer, ByRef Command As SqlCommand) As Decimal
        Try
            ' POId must have a value. An empty Integer? prints as "", which leaves "POID ="
            ' incomplete, and the resulting SqlException is rethrown below.
            Dim SqlPOLine As String = "SELECT CostPerUnit From qryProductOrderLines WHERE Recipeid = " & RecipeId.ToString() & " AND VendorId = " & VendorId.ToString() & " AND POID = " & POId.ToString()
            Command.CommandText = SqlPOLine
            Return CType(Command.ExecuteScalar(), Decimal)
        Catch ex As InvalidCastException
            ' A DBNull cost fails the cast and returns Nothing, which for Decimal is 0. No
            ' matching row makes ExecuteScalar return Nothing, which also converts to 0 without an
            ' exception.
            Return Nothing
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses its own connection rather than a caller's Command, so it does not see uncommitted
    ''' changes made in another transaction.
    ''' </summary>
    Public Function GetPOLineIdByFarmLine(SubLineId As Integer) As Integer?
        Dim SQL As String

        Dim Connection As New SqlConnection(DB_CONNECTION_NAME)
        Dim Command As New SqlCommand

        ' Open sits outside the Try, so a connection failure reaches the caller, while every later
        ' failure returns Nothing.
        Connection.Open()

        Try
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            SQL = "  SELECT POLineId FROM tblProductOrderLines WHERE FarmSubLineId = " & SubLineId.ToString()

            Command.CommandText = SQL
            Dim Result As Object = Command.ExecuteScalar()
            ' ExecuteScalar gives Nothing when no line links to the farm sub-line and DBNull when
            ' POLineId is NULL. Both map to an empty Integer?. With several linked lines, the
            ' first row's id is used.
            If Result Is Nothing OrElse IsDBNull(Result) Then Return Nothing
            Return CType(Result, Integer)

        Catch ex As Exception
            Return Nothing
        Finally
            ' Closing and disposing run on every path, including the early Returns inside the Try.
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    'Multidimension
    Function GetMultidimensionOrderInfo(ByVal orderIds As String) As Object

        ' The id list goes through CheckIdList before the query is built, so a malformed list
        ' raises ArgumentException and no query runs.
        Dim sql As String
        sql = ""

        ' One row per flower order line. TotalBunches is Pack*Boxes, TotalStems multiplies that by
        ' Stems, and Amount is Pack*Boxes*Cost, so Cost is per bunch. For example, Boxes 4, Pack
        ' 12, Stems 25 and Cost 0.50 give 48 bunches, 1200 stems and an Amount of 24.00. The left
        ' joins keep lines whose vendor or grade has no match, with NULL names.
        sql = "SELECT tblFlowerOrderLines.FlowerOrderId ,tblFlowerOrderLines.POLineId AS POLineId, " & _
              "YEAR(tblFlowerOrders.DueDate) Year, MONTH(tblFlowerOrders.Duedate) MONTH, " & _
              "tblFlowerOrderLines.CostPerUnit,  (Stems * Pack * Boxes) TotalStems, " & _
              "(Pack * Boxes) TotalBunches,tblVendors.TaxId , tblFlowerGrades.Name GradeName,  " & _
              " dbo.GetFlowerGradeStandardCode('GR','UK',tblFlowerOrderLines.GradeId) AS FlowerGradeStandardCode, " & _
              "dbo.GetFlowerColorStandardCode('GR','UK',ColorId) as FlowerColorStandardCode,  " & _
              "dbo.GetFlowerVarietyStandardCode ('GR','UK',VarietyId) as FlowerVarietyStandardCode, " & _
              "dbo.GetFlowerTypeStandardCode('GR','UK',TypeId) as FlowerTypeStandardCode,   " & _
              "dbo.tblFlowerOrderLines.Boxes * dbo.tblFlowerOrderLines.Pack * " & _
              "dbo.tblFlowerOrderLines.Cost Amount, tblVendors.Name Vendor, tblFlowerOrders.POId, " & _
              "tblFlowerOrderLines.StemsReturned, tblFlowerOrderLines.DateReturned  " & _
              "FROM tblFlowerOrders  " & _
              "INNER JOIN tblFlowerOrderLines ON tblFlowerOrders.FlowerOrderId = tblFlowerOrderLines.FlowerOrderId  " & _
              "LEFT JOIN tblVendors ON tblFlowerOrders.VendorId = tblVendors.VendorId  " & _
              "LEFT JOIN tblCustomers  ON tblFlowerOrderLines.CustomerId = tblCustomers.CustomerId " & _
              "LEFT JOIN tblFlowerGrades ON tblFlowerOrderLines.GradeId = tblFlowerGrades.GradeId " & _
              "WHERE tblFlowerOrders.FlowerOrderId IN " & _
              " (" & CheckIdList(orderIds) & ") " & _
              "ORDER BY tblFlowerOrders.FlowerOrderid ASC"

        ' The DataTable is returned typed as Object, so callers must cast it.
        Return GetDataTable(sql)

    End Function

    Function GetSAGOrderInfo(ByVal orderIds As String) As Object
        Dim sql As String
        sql = ""

        ' Unlike GetMultidimensionOrderInfo, vendors are inner-joined, so lines of orders whose
        ' VendorId has no vendor row are dropped. Voided is 'N' when datevoided is NULL and 'S'
        ' when a date is set. CountryCode is NULL when the vendor's state has no match.
        sql = "SELECT  tblFlowerOrders.FlowerOrderid,tblFlowerOrders.Duedate," & _
              "tblVendors.TaxId, tblVendors.PaymentConditionId, tblFlowerOrderLines.CostPerUnit, " & _
              "tblFlowerOrderLines.CostUnit,  tblFlowerOrderLines.CurrencyCode, " & _
              "tblFlowerOrderLines.StemsReturned, tblFlowerOrderLines.DateReturned, " & _
              "tblFlowerOrderLines.ExchangeRate, " & _
              "CASE WHEN ISNULL(datevoided,0)=0 THEN 'N' ELSE 'S' END Voided, " & _
              "tblVendors.ApplyTax, (Stems * Pack * Boxes) TotalStems, " & _
              "(Pack * Boxes) TotalBunches ,    tblVendors.IsPartner,qryStates.CountryCode, " & _
              "tblFlowerOrderLines.TypeId,tblFlowerOrderLines.GradeId,ColorId,tblFlowerOrderLines.VarietyId,tblFlowerOrderLines.TypeId ,  " & _
              "dbo.GetFlowerGradeStandardCode('GR','UK',tblFlowerOrderLines.GradeId) AS FlowerGradeStandardCode, " & _
              "dbo.GetFlowerColorStandardCode('GR','UK',ColorId) as FlowerColorStandardCode,  " & _
              "dbo.GetFlowerVarietyStandardCode ('GR','UK',VarietyId) as FlowerVarietyStandardCode, " & _
              "dbo.GetFlowerTypeStandardCode('GR','UK',TypeId) as FlowerTypeStandardCode,   " & _
              "dbo.tblFlowerOrderLines.Boxes * dbo.tblFlowerOrderLines.Pack * dbo.tblFlowerOrderLines.Cost Amount, " & _
              "tblFlowerOrders.POId  " & _
              "FROM tblFlowerOrders   " & _
              "INNER JOIN tblFlowerOrderLines ON tblFlowerOrders.FlowerOrderid = tblFlowerOrderLines.FlowerOrderid  " & _
              "INNER JOIN tblVendors  ON tblFlowerOrders.VendorId = tblVendors.VendorId " & _
              "LEFT JOIN qryStates  ON tblVendors.StateId = qryStates.StateId " & _
              "WHERE tblFlowerOrders.FlowerOrderId IN (" & CheckIdList(orderIds) & ") " & _
              "ORDER BY tblFlowerOrders.FlowerOrderid ASC"

        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Selects order lines by the invoice date of their payable lines rather than by order. The
    ''' inner join to qryAccountPayableLines keeps only invoiced lines, and a PO line appears once
    ''' per payable line.
    ''' </summary>
    Function GetSAGOrdersAudited(ByVal DateFrom As String,
                                 ByVal DateTo As String,
                                 Optional ByVal OrderIds As String = "") As DataTable
        Dim sql As String
        ' TotalStems subtracts stems returned on all payable lines of the PO line. For example, 4
        ' boxes × 12 × 25 = 1200 stems, with returns of 30 and 20, gives 1150. The inner joins to
        ' grade, color, type and variety drop lines missing any of them. The date strings only
        ' have quotes doubled, so they must be in a form SQL Server can parse.
        sql = "SELECT tblFlowerOrders.FlowerOrderId, tblFlowerOrders.DueDate, " & _
                "tblVendors.TaxId, tblVendors.PaymentConditionId, OrderLines.CostPerUnit,  " & _
                "OrderLines.CostUnit, OrderLines.CurrencyCode, OrderLines.StemsReturned, " & _
                "OrderLines.DateReturned,   OrderLines.ExchangeRate, " & _
                "CASE WHEN ISNULL(datevoided, 0) = 0 THEN 'N' ELSE 'S' END AS Voided, " & _
                "tblVendors.ApplyTax,   " & _
                "((OrderLines.Stems * OrderLines.Pack * OrderLines.Boxes) - " & _
                "((select isnull(SUM(Q.StemsReturned),0) from  " & _
                "qryAccountPayableLines Q  WHERE Q.PoLIneId=OrderLines.POlineId)))    AS TotalStems, " & _
                "OrderLines.Pack * OrderLines.Boxes AS TotalBunches, " & _
                "tblVendors.IsPartner, qryStates.CountryCode, OrderLines.TypeId,   " & _
                "OrderLines.GradeId, OrderLines.ColorId, OrderLines.VarietyId, OrderLines.TypeId AS Expr1,   " & _
                "dbo.GetFlowerGradeStandardCode('QN', 'COMM', OrderLines.GradeId) AS FlowerGradeStandardCode, " & _
                "dbo.GetFlowerColorStandardCode('QN',   'COMM', OrderLines.ColorId) AS FlowerColorStandardCode, " & _
                "dbo.GetFlowerVarietyStandardCode ('QN', 'COMM', OrderLines.VarietyId)   AS FlowerVarietyStandardCode, " & _
                "dbo.GetFlowerTypeStandardCode('QN', 'COMM', OrderLines.TypeId) AS FlowerTypeStandardCode,   " & _
                "dbo.GetFlowersDictionaryFlowerCode('QN','COMM', OrderLines.TypeId, " & _
                "OrderLines.GradeId, OrderLines.ColorId, OrderLines.VarietyId) AS  FlowerStandardCode, " & _
                "OrderLines.Boxes * OrderLines.Pack * OrderLines.Cost AS Amount, tblFlowerOrders.POId,   " & _
                "OrderLines.TypeId, OrderLines.GradeId , OrderLines.ColorId , OrderLines.VarietyId, " & _
                "RTRIM(tblFlowerColors.Name) as FlowerColor, " & _
                "RTRIM(tblFlowerGrades.Name) as FlowerGrade, " & _
                "RTRIM(tblFlowerTypes.Name) as FlowerType,  " & _
                "RTRIM(tblFlowers.Variety) as Variety, qryAccountPayableLines.InvoiceDate   " & _
                "FROM tblFlowerOrders  " & _
                "INNER JOIN  tblFlowerOrderLines  OrderLines ON tblFlowerOrders.FlowerOrderId = OrderLines.FlowerOrderId " & _
                "INNER JOIN  tblVendors ON tblFlowerOrders.VendorId = tblVendors.VendorId " & _
                "INNER JOIN  qryAccountPayableLines ON OrderLines.POLineId = qryAccountPayableLines.POLineId " & _
                "LEFT OUTER JOIN  qryStates ON tblVendors.StateId = qryStates.StateId    " & _
                "INNER JOIN tblFlowerGrades ON OrderLines.GradeId = tblFlowerGrades.GradeId " & _
                "INNER JOIN tblFlowerColors ON OrderLines.ColorId = tblFlowerColors.ColorId " & _
                "INNER JOIN tblFlowerTypes ON   OrderLines.TypeId = tblFlowerTypes.TypeId  " & _
                "INNER JOIN tblFlowers ON   OrderLines.VarietyId = tblFlowers.FlowerId  " & _
                "WHERE qryAccountPayableLines.InvoiceDate BETWEEN '" & Replace(DateFrom, "'", "''") & " 00:00' AND '" & Replace(DateTo, "'", "''") & " 23:59'"

        ' OrderIds filters on POId, not FlowerOrderId, and an empty string skips the filter.
        If OrderIds <> "" Then
            sql = sql & " AND tblFlowerOrders.POId IN(" & CheckIdList(OrderIds) & ")"
        End If
        sql = sql & " ORDER BY tblFlowerOrders.FlowerOrderId "
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Reads one setting by column name from the SagIntegration settings table. FieldIdentifier is
    ''' placed in the SELECT as written.
    ''' </summary>
    Function GetSagIntegrationIdentifier(ByVal FieldIdentifier As String) As Object
        Dim sql As String
        sql = ""

        sql = "SELECT " & FieldIdentifier & " FROM [dbo].[Settings.SagIntegration]"

        Dim table As DataTable
        table = GetDataTable(sql)
        ' Takes the first column of the first row. An empty settings table makes Rows(0) throw,
        ' and a NULL value becomes "".
        Return table.Rows(0).Item(0).ToString()
    End Function

    Function GetSagSourceValueType(ByVal SourceName As String) As Object
        Dim sql As String
        ' The source name is matched as a quoted literal with quotes doubled.
        sql = String.Format("SELECT SourceValue FROM [dbo].[Settings.SagSourceTypes] WHERE SourceName = '{0}'", Replace(SourceName, "'", "''"))
        Dim value As Object
        value = GetScalar(sql)
        ' A missing row (Nothing) or a NULL value (DBNull) both return String.Empty. Otherwise the
        ' value's text is returned.
        Return If(Not IsNothing(value) And Not IsDBNull(value), value.ToString(), String.Empty)
    End Function

    ''' <summary>
    ''' Returns the employee's SocialSecurity for a user, falling back to the user's Comments, and
    ''' finally to "N/A".
    ''' </summary>
    Function GetEmployeeSocialSecurity(ByVal UserId As String) As Object
        Dim sql As String
        sql = ""
        ' Long.Parse rejects non-numeric input with FormatException before any SQL is built and
        ' normalises the text. For example, " 0042 " becomes "42".
        UserId = Long.Parse(UserId).ToString()

        sql = "SELECT tblEmployees.SocialSecurity FROM tblUsers " & _
                "INNER JOIN tblEmployees ON tblUsers.EmployeeId = tblEmployees.EmployeeId " & _
                "WHERE (tblUsers.UserId = " & UserId & ")"
        Dim table As DataTable
        table = GetDataTable(sql)

        ' A linked employee with a NULL SocialSecurity still counts as a row, so "" is returned
        ' and the Comments fallback is not tried.
        If table.Rows.Count > 0 Then
            Return table.Rows(0).Item(0).ToString().Trim()
        Else

            ' This runs only when the user has no linked employee row. NULL comments are excluded,
            ' so such users reach "N/A".
            sql = "SELECT Comments FROM tblUsers " & _
                  "WHERE Comments IS NOT NULL AND (tblUsers.UserId = " & UserId & ")"

            table = GetDataTable(sql)

            If table.Rows.Count > 0 Then
                Return table.Rows(0).Item(0).ToString().Trim()
            Else
                Return "N/A"
            End If

        End If
    End Function

    ''' <summary>
    ''' Looks up a vendor's TaxId by vendor Code. It returns "" when no vendor matches and the first
    ''' row's TaxId when several do.
    ''' </summary>
    Function GetTaxIdFarm(ByVal CodeFarm) As Object
        Dim sql As String
        sql = ""

        sql = "SELECT TaxId FROM tblvendors " & _
                "WHERE Code = '" + Replace(CodeFarm, "'", "''") + "'"
        Dim table As DataTable
        table = GetDataTable(sql)

        If table.Rows.Count = 0 Then
            Return ""
        Else
            Return table.Rows(0).Item(0).ToString()
        End If
    End Function

    ''' <summary>
    ''' Finds the POId of the hardgood order with the given reference. It returns "" when none
    ''' matches, the first row when several do, and the id as text otherwise.
    ''' </summary>
    Function GetPOIdWFSAG(ByVal ReferenceId) As Object
        Dim sql As String
        sql = ""

        sql = "SELECT POId FROM tblHardgoodorders " & _
                "WHERE reference = '" + Replace(ReferenceId, "'", "''") + "'"
        Dim table As DataTable
        table = GetDataTable(sql)

        If table.Rows.Count = 0 Then
            Return ""
        Else
            Return table.Rows(0).Item(0).ToString()
        End If
    End Function

    ''' <summary>
    ''' Returns all transaction rows recorded for application id 1 and entity type 'PO' with this
    ''' entity id, possibly none.
    ''' </summary>
    Function GetReferenceSAG(ByVal POId) As Object
        Dim sql As String
        sql = ""

        ' EntityId is compared with a quoted string, so SQL Server converts types during the
        ' comparison.
        sql = "SELECT Reference, ReferenceId FROM tblExternalApplicationTransaction " & _
                "WHERE ExternalApplicationId = 1 AND EntityType = 'PO' AND EntityId = '" & POId.ToString() & "'"


        Return GetDataTable(sql)

    End Function

    ''' <summary>
    ''' Inserts one tblExternalApplicationTransaction row in its own transaction, committing on
    ''' success and rolling back and rethrowing on any failure. No value is returned, so the
    ''' Function yields Nothing.
    ''' </summary>
    Function SaveExternalApplicationTransaction(ByRef ExternalTransaction As ExternalApplicationTransactions)
        Dim SQL As String = ""
        Dim Connection As New SqlConnection(DB_CONNECTION_NAME)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction


        Try
            Connection.Open()
            Transaction = Connection.BeginTransaction()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            SQL = "INSERT INTO tblExternalApplicationTransaction " & _
                    "(ExternalApplicationId, EntityType, EntityId, Reference, ReferenceId, TransactionDetails, [User]) VALUES ("

            ' Text fields have single quotes doubled, while the numeric ids are written with
            ' ToString. Values are written in the same order as the column list above.
            SQL = SQL & ExternalTransaction.ExternalApplicationId.ToString() & ", " & _
              "'" & Replace(ExternalTransaction.EntityType, "'", "''") & "', " & _
              ExternalTransaction.EntityId.ToString() & ", " & _
              "'" & Replace(ExternalTransaction.Reference, "'", "''") & "', " & _
              ExternalTransaction.ReferenceId.ToString() & ", " & _
              "'" & Replace(ExternalTransaction.TransactionsDetails, "'", "''") & "', " & _
              "'" & Replace(ExternalTransaction.User, "'", "''") & "')"


            Command.CommandText = SQL
            Command.ExecuteNonQuery()

            Transaction.Commit()
        Catch
            ' Transaction is still Nothing when Open or BeginTransaction failed, and this check
            ' keeps Rollback from being called on it.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw
        Finally
            Connection.Close()
            ' The transaction is disposed only after Commit or Rollback has run, and the
            ' connection is closed before it is disposed.
            If Transaction IsNot Nothing Then Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Stamps TransactionDetails of every row matching Reference and ReferenceId, in its own
    ''' transaction. Matching no rows is not treated as an error.
    ''' </summary>
    Function UpdateExternalApplicationTransaction(ByVal Reference As String, ByVal ReferenceId As Integer)
        Dim SQL As String = ""
        Dim Connection As New SqlConnection(DB_CONNECTION_NAME)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction


        Try
            Connection.Open()
            Transaction = Connection.BeginTransaction()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            ' The stamp is "Update: " plus the local time as MM-dd-yyyy hh:mm, where hh is the
            ' 12-hour hour and no AM/PM marker is written. ReferenceId is compared as a quoted
            ' string.
            SQL = "UPDATE tblExternalApplicationTransaction SET TransactionDetails = '" & "Update: " & Date.Now.ToString("MM-dd-yyyy hh:mm") & "'" & _
                " WHERE Reference = '" & Replace(Reference, "'", "''") & "' AND ReferenceId = '" & ReferenceId.ToString() & "'"


            Command.CommandText = SQL
            Command.ExecuteNonQuery()

            Transaction.Commit()
        Catch
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw
        Finally
            Connection.Close()
            If Transaction IsNot Nothing Then Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reports whether any transaction row exists for this entity type and id, whatever its
    ''' ExternalApplicationId.
    ''' </summary>
    Function GetPOTransactionSync(ByVal POId As Integer, ByVal EntityType As String) As Boolean
        Dim sql As String
        sql = ""

        sql = "SELECT * FROM tblExternalApplicationTransaction " & _
                "WHERE EntityType = '" & Replace(EntityType, "'", "''") & "' AND EntityId = " & POId.ToString()

        Dim table As DataTable
        table = GetDataTable(sql)

        ' Only the row count is used, so one matching row or many both give True.
        If table.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Invoice-date counterpart of GetMultidimensionOrderInfo, adding type code, family and
    ''' readable names. Unlike GetSAGOrdersAudited, TotalStems here does not subtract returned
    ''' stems.
    ''' </summary>
    Function GetMultidimensionOrdersAudited(ByVal DateFrom As String,
                              ByVal DateTo As String,
                              Optional ByVal OrderIds As String = "") As DataTable
        Dim sql As String
        sql = ""

        ' The nested join first joins orders to their lines and then joins that result to
        ' qryAccountPayableLines, so only invoiced lines remain, one row per payable line. The
        ' inner joins through types to tblFlowerFamilies drop lines whose type has no family.
        sql = "SELECT tblFlowerOrderLines.FlowerOrderId, tblFlowerOrderLines.POLineId, " & _
                "YEAR(tblFlowerOrders.DueDate) AS Year, MONTH(tblFlowerOrders.DueDate)  AS MONTH, " & _
                "tblFlowerOrderLines.CostPerUnit, tblFlowerOrderLines.Stems * tblFlowerOrderLines.Pack * " & _
                "tblFlowerOrderLines.Boxes AS TotalStems, tblFlowerTypes.Code AS flowerTypeCode, " & _
                "tblFlowerOrderLines.Pack * tblFlowerOrderLines.Boxes AS TotalBunches, " & _
                "tblVendors.TaxId, tblFlowerGrades.Name AS GradeName, " & _
                " dbo.GetFlowerGradeStandardCode('QN', 'COMM', tblFlowerOrderLines.GradeId) AS FlowerGradeStandardCode, " & _
                "dbo.GetFlowerColorStandardCode('QN', 'COMM',  tblFlowerOrderLines.ColorId) AS FlowerColorStandardCode, " & _
                "dbo.GetFlowerVarietyStandardCode ('QN', 'COMM', tblFlowerOrderLines.VarietyId)  AS FlowerVarietyStandardCode, " & _
                "dbo.GetFlowerTypeStandardCode('QN','COMM', tblFlowerOrderLines.TypeId) AS FlowerTypeStandardCode, " & _
                "dbo.GetFlowersDictionaryFlowerCode('QN','COMM', tblFlowerOrderLines.TypeId, " & _
                "tblFlowerOrderLines.GradeId, tblFlowerOrderLines.ColorId, tblFlowerOrderLines.VarietyId) AS  FlowerStandardCode, " & _
                "tblFlowerFamilies.Code AS FlowerFamilyCode, tblFlowerFamilies.Name as FlowerFamilyName, " & _
                "tblFlowerOrderLines.TypeId, " & _
                "tblFlowerOrderLines.GradeId, " & _
                "tblFlowerOrderLines.ColorId, " & _
                "tblFlowerOrderLines.VarietyId, " & _
                "tblFlowerOrderLines.Boxes * " & _
                "tblFlowerOrderLines.Pack * tblFlowerOrderLines.Cost AS Amount, tblVendors.Name AS Vendor, tblFlowerOrders.POId, " & _
                " tblFlowerOrderLines.StemsReturned, tblFlowerOrderLines.DateReturned, " & _
                "qryAccountPayableLines.InvoiceDate,  " & _
                "tblFlowerOrderLines.TypeId, tblFlowerOrderLines.GradeId , tblFlowerOrderLines.ColorId , tblFlowerOrderLines.VarietyId, " & _
                "RTRIM(tblFlowerColors.Name) as FlowerColor, " & _
                "RTRIM(tblFlowerGrades.Name) as FlowerGrade, " & _
                "RTRIM(tblFlowerTypes.Name) as FlowerType,  " & _
                "RTRIM(tblFlowers.Variety) as Variety " & _
                "FROM qryAccountPayableLines INNER JOIN  tblFlowerOrders INNER JOIN  tblFlowerOrderLines " & _
                "ON tblFlowerOrders.FlowerOrderId = tblFlowerOrderLines.FlowerOrderId " & _
                "ON  qryAccountPayableLines.POLineId = tblFlowerOrderLines.POLineId " & _
                "LEFT OUTER JOIN  tblVendors ON tblFlowerOrders.VendorId = tblVendors.VendorId " & _
                "LEFT OUTER JOIN  tblCustomers ON tblFlowerOrderLines.CustomerId = tblCustomers.CustomerId " & _
                "LEFT OUTER JOIN  tblFlowerGrades ON tblFlowerOrderLines.GradeId = tblFlowerGrades.GradeId  " & _
                "INNER JOIN tblFlowerColors ON tblFlowerOrderLines.ColorId = tblFlowerColors.ColorId " & _
                 "INNER JOIN tblFlowerTypes ON   tblFlowerOrderLines.TypeId = tblFlowerTypes.TypeId  " & _
                "INNER JOIN tblFlowers ON   tblFlowerOrderLines.VarietyId = tblFlowers.FlowerId   " & _
                "INNER JOIN tblFlowerFamilies ON tblFLowerTypes.flowerFamilyId = tblFlowerFamilies.flowerFamilyId " & _
                "WHERE qryAccountPayableLines.InvoiceDate BETWEEN '" & Replace(DateFrom, "'", "''") & " 00:00' AND '" & Replace(DateTo, "'", "''") & " 23:59'"

        ' As in GetSAGOrdersAudited, the optional list filters on POId and passes through
        ' CheckIdList.
        If OrderIds <> "" Then
            sql = sql & " AND tblFlowerOrders.POId IN(" & CheckIdList(OrderIds) & ")"
        End If
        sql = sql & " ORDER BY tblFlowerOrders.FlowerOrderId "
        Return GetDataTable(sql)
    End Function

    'Multidimension
    Function GetTemporalSAGOrderInfo(ByVal orderIds As String) As Object
        Dim sql As String = ""

        ' Same shape as GetSAGOrderInfo, but it keeps only lines with StemsReturned > 0 and
        ' reports TotalStems as the negated return. For example, 30 returned stems give -30.
        ' TotalBunches and Amount still describe the full ordered quantity.
        sql = "SELECT  tblFlowerOrders.FlowerOrderid,tblFlowerOrders.Duedate," & _
              "tblVendors.TaxId, tblVendors.PaymentConditionId, tblFlowerOrderLines.CostPerUnit, " & _
              "tblFlowerOrderLines.CostUnit,  tblFlowerOrderLines.CurrencyCode, " & _
              "tblFlowerOrderLines.StemsReturned, tblFlowerOrderLines.DateReturned, " & _
              "tblFlowerOrderLines.ExchangeRate, " & _
              "CASE WHEN ISNULL(datevoided,0)=0 THEN 'N' ELSE 'S' END Voided, tblVendors.ApplyTax, " & _
              "CAST(-tblFlowerOrderLines.StemsReturned AS INT) AS TotalStems, " & _
              "(Pack * Boxes) TotalBunches ,    tblVendors.IsPartner,qryStates.CountryCode, " & _
              "tblFlowerOrderLines.TypeId,tblFlowerOrderLines.GradeId,ColorId,tblFlowerOrderLines.VarietyId,tblFlowerOrderLines.TypeId ,  " & _
              "dbo.GetFlowerGradeStandardCode('GR','UK',tblFlowerOrderLines.GradeId) AS FlowerGradeStandardCode, " & _
              "dbo.GetFlowerColorStandardCode('GR','UK',ColorId) as FlowerColorStandardCode,  " & _
              "dbo.GetFlowerVarietyStandardCode ('GR','UK',VarietyId) as FlowerVarietyStandardCode, " & _
              "dbo.GetFlowerTypeStandardCode('GR','UK',TypeId) as FlowerTypeStandardCode,   " & _
              "dbo.tblFlowerOrderLines.Boxes * dbo.tblFlowerOrderLines.Pack * dbo.tblFlowerOrderLines.Cost Amount, " & _
              "tblFlowerOrders.POId  " & _
              "FROM tblFlowerOrders   " & _
              "INNER JOIN tblFlowerOrderLines ON tblFlowerOrders.FlowerOrderid = tblFlowerOrderLines.FlowerOrderid  " & _
              "INNER JOIN tblVendors  ON tblFlowerOrders.VendorId = tblVendors.VendorId " & _
              "LEFT JOIN qryStates  ON tblVendors.StateId = qryStates.StateId " & _
              "WHERE tblFlowerOrders.FlowerOrderId IN (" & CheckIdList(orderIds) & ") " & _
              "AND tblFlowerOrderLines.StemsReturned > 0 " & _
              "ORDER BY tblFlowerOrders.FlowerOrderid ASC"

        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Looks up a variety's code in tblJalreRiaFlowersDictionary for a standard code and code type,
    ''' reached through tblCodeTypes and tblStandards.
    ''' </summary>
    Function GetFlowerCodeFromFlowersDictionany(ByVal standardCode As String,
                                 ByVal codeType As String,
                                 ByVal varietyId As Integer) As String
        Dim sql As String
        sql = ""

        sql = " SELECT tblJalreRiaFlowersDictionary.Code " & _
              " FROM tblJalreRiaFlowersDictionary INNER JOIN tblCodeTypes ON " & _
              " tblCodeTypes.CodeTypeId = tblJalreRiaFlowersDictionary.CodeTypeId INNER JOIN " & _
              " tblStandards ON tblStandards.StandardId = tblCodeTypes.StandardId WHERE tblStandards.Code='" & Replace(standardCode, "'", "''") & "' AND tblCodeTypes.Code='" & Replace(codeType, "'", "''") & "' AND tblJalreRiaFlowersDictionary.VarietyId=" & varietyId
        Dim Code As Object = GetScalar(sql)
        ' No match gives String.Empty. A DBNull result would reach ToString and also give "".
        Return If(Code Is Nothing, String.Empty, Code.ToString())

    End Function

    ''' <summary>
    ''' Lists flower POs for one company, filtered by verification status, PO type, vendor and
    ''' country, with a validated sort.
    ''' </summary>
    Public Function GetFlowerOrdersByPOReceiving(ByVal CompanyId As Integer,
                                ByVal VendorId As Integer,
                                ByVal CountryId As Integer,
                                ByVal DueDateFrom As String,
                                ByVal DueDateTo As String,
                                ByVal StatusId As Integer,
                                ByVal POType As POTypes,
                                ByVal SortBy As String,
                                ByVal SortMode As String,
                                Optional ByVal ExcludeRequests As Boolean = False) As DataTable
        Dim sql As String = "SELECT  POId,FlowerOrderId, Vendor,Country,Reference,InvoiceNumber,Carrier,DueDate,TimeRequired,CreatedBy,DateCreated,DateReceived,DateClosed, " & _
                        "POType, CostingSystemAcceptanceDate FROM qryFlowerOrders"

        ' StatusId must be 0 to 3. Any other value adds no WHERE, so the AND clauses that always
        ' follow, the CompanyId one among them, make the statement invalid. Status 2 ignores both
        ' due dates.
        If StatusId = 0 Then
            'Verificado
            sql = sql & " WHERE DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00'"

            ' An empty DueDateTo leaves the due date range open-ended.
            If DueDateTo <> "" Then
                sql = sql & " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & " 23:59'"
            End If

            ' A PO counts here only when it is both received and closed. Status 1 below selects
            ' exactly the opposite case.
            sql = sql & " AND (DateReceived IS NOT NULL AND DateClosed IS NOT NULL) "

        ElseIf StatusId = 1 Then

            'No verificado
            sql = sql & " WHERE DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00'"

            If DueDateTo <> "" Then
                sql = sql & " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & " 23:59'"
            End If

            sql = sql & " AND (DateReceived IS NULL OR DateClosed IS NULL) "

        ElseIf StatusId = 2 Then
            'Todos los estados
            sql = sql & " WHERE (DateReceived IS NULL OR DateClosed IS NULL) "

        ElseIf StatusId = 3 Then

            'Costing System Acceptance
            sql = sql & " WHERE DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00'"

            If DueDateTo <> "" Then
                sql = sql & " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & " 23:59'"
            End If

            ' Status 3 needs only a costing acceptance date, whatever the received and closed
            ' dates are.
            sql = sql & " AND (CostingSystemAcceptanceDate IS NOT NULL) "


        End If

        ' Any POType other than Flowers or Farm adds no type filter, so all types are returned.
        If POType = POTypes.Flowers Then
            sql = sql & " AND POType = 0"
        ElseIf POType = POTypes.Farm Then
            sql = sql & " AND POType = 1"
        End If

        ' A value of -1 means no filter, for both vendor and country.
        If Not VendorId = -1 Then
            sql = sql & " AND VendorId = " & VendorId.ToString()
        End If

        If Not CountryId = -1 Then
            sql = sql & " AND CountryId = " & CountryId.ToString()
        End If

        If ExcludeRequests Then
            sql = sql & " AND IsRequest = 0 "
        End If

        ' The company filter is always applied, which is why every branch above must have opened a
        ' WHERE.
        sql = sql & " AND CompanyId = " & CompanyId.ToString()

        ' CheckSortClause throws before the query runs if the sort text has an unexpected shape.
        sql = sql & " ORDER BY " & CheckSortClause(SortBy, SortMode)

        Return GetDataTable(sql)
    End Function

    Private Shared Function CheckIdList(ByVal Ids As String) As String
        ' Accepts a comma-separated list of integers, each optionally negative and optionally in
        ' single quotes, with spaces around the items. For example, "12, -3,'7'" passes, while ""
        ' or "1;2" raise ArgumentException.
        If Not System.Text.RegularExpressions.Regex.IsMatch(Ids, "^\s*'?-?\d+'?(\s*,\s*'?-?\d+'?)*\s*$") Then
            Throw New ArgumentException("Invalid id list.", "Ids")
        End If
        ' The list is returned unchanged, so the caller places exactly what passed the check into
        ' the IN (...) clause.
        Return Ids
    End Function

    Private Shared Function CheckSortClause(ByVal SortBy As String, ByVal SortMode As String) As String
        ' Each sort item is an identifier that starts with a letter or underscore, may contain
        ' word characters and dots, and may end with ASC or DESC.
        Dim Item As String = "\s*[A-Za-z_][\w\.]*(\s+(ASC|DESC))?\s*"
        ' SortBy must be one or more comma-separated items, and SortMode may only be empty, ASC or
        ' DESC, ignoring case. A Nothing SortMode is tested as "". For example, "DueDate DESC,
        ' POId" passes, while "[Vendor]" or "DueDate;x" fail.
        If Not System.Text.RegularExpressions.Regex.IsMatch(SortBy, "^" & Item & "(," & Item & ")*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) OrElse
           Not System.Text.RegularExpressions.Regex.IsMatch(If(SortMode, ""), "^\s*(ASC|DESC)?\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort order.")
        End If
        ' SortMode is appended after the last item only. An empty mode leaves a trailing space, so
        ' "POId" with "" gives "POId ".
        Return SortBy & " " & SortMode
    End Function

#End Region

End Class
